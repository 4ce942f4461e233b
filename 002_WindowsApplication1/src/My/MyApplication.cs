namespace WindowsApplication1.My
{
    using Microsoft.VisualBasic.ApplicationServices;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;

    /// <summary>Provides a set of instance methods and properties that simplify the creation of single instance, visual basic applications.</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0"), EditorBrowsable(EditorBrowsableState.Never)]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    {
        [STAThread]
        [System.Diagnostics.DebuggerHidden()]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static void Main(string[] Args)
        {
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(UseCompatibleTextRendering);
            MyProject.Application.Run(Args);
        }

        /// <summary>
        /// Initializes a new my application instance.
        /// </summary>
        /// <remarks>This constructor sets the Visual Basic .NET application framework
        /// properties, IsSingleInstance, EnableVisualStyles, and SaveMySettingsOnExit.
        /// To change those properties, click the View Designer link in the Project Designer, and
        /// go to the Settings Page.</remarks>
        [System.Diagnostics.DebuggerStepThrough()]
        public MyApplication() : 
                base(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        {
            this.IsSingleInstance = false;
            this.EnableVisualStyles = true;
            this.SaveMySettingsOnExit = true;
            this.ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses;
        }

        /// <summary>Called to set up your application.</summary>
        [System.Diagnostics.DebuggerStepThrough()]
        protected override void OnCreateMainForm()
        {
            this.MainForm = My.MyProject.Forms.Form1;
        }
    }
}
