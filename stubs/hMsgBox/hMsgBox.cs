// Replacement for hMsgBox.exe, the progress-message program 004 starts at each step: shows the
// message of /m: in a window titled by /t: until the process is ended. "&sp:" stands for a
// space and "\n" for a line break.
using System;
using System.Windows.Forms;

namespace Stubs.HMsgBox
{
    static class HMsgBox
    {
        [STAThread]
        static void Main(string[] args)
        {
            string title = "", message = "";
            foreach (var arg in args)
            {
                var text = arg.Length > 3 ? arg.Substring(3).Replace("&sp:", " ").Replace("\\n", Environment.NewLine) : "";
                if (arg.StartsWith("/t:")) title = text;
                else if (arg.StartsWith("/m:")) message = text;
            }
            var form = new Form { Text = title, Width = 400, Height = 150 };
            form.Controls.Add(new Label { Text = message, Dock = DockStyle.Fill });
            Application.Run(form);
        }
    }
}
