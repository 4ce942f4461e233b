/*
 * Gives lazy access to a single Form1 per MyForms object. On each read it builds a new form when
 * none exists or the current one is disposed. Per thread, it tracks which form types are being
 * built, so a constructor that reads its own accessor fails fast instead of recursing. Setting the
 * property to null disposes the form and clears it.
 */
namespace WindowsApplication1.My
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;

    [MyGroupCollection("System.Windows.Forms.Form", "Create__Instance__", "Dispose__Instance__", "My.MyProject.Forms")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal sealed class MyForms
    {
        public Form1 m_Form1;
        /// <summary>
        /// ThreadStatic gives each thread its own set, which stays null until that thread first
        /// creates a form.
        /// </summary>
        [ThreadStatic]
        private static Hashtable m_FormBeingCreated;

        public Form1 Form1
        {
            get
            {
                // Returns the stored form unchanged unless it is null or disposed.
                m_Form1 = Create__Instance__<Form1>( m_Form1);
                return m_Form1;
            }
            set
            {
                // Assigning the current value, including null when nothing exists yet, does
                // nothing.
                if ((object) value == (object) m_Form1)
                {
                    return;
                }
                if ((object) value != null)
                {
                    // Any other non-null form is rejected, so only null can replace the instance.
                    throw new System.ArgumentException("Property can only be set to Nothing");
                }
                // Reached only when the stored form is non-null, so the Dispose call inside has an
                // object to work on.
                Dispose__Instance__<Form1>(ref m_Form1);
            }
        }

        [System.Diagnostics.DebuggerHidden()]
        private static T Create__Instance__<T>(T Instance) where T : Form, new()
        {
            // Always returns true, so inside the filter it only records the exception; the
            // filter's result depends on whether InnerException exists.
            bool SetProjectError(Exception exception)
            {
                ProjectData.SetProjectError(exception);
                return true;
            }

            if ((object) Instance == null || Instance.IsDisposed)
            {
                if (m_FormBeingCreated != null)
                {
                    // The type is still in the set only while its own constructor is running, so
                    // finding it here means re-entry.
                    if (m_FormBeingCreated.ContainsKey(typeof(T)))
                    {
                        throw new System.InvalidOperationException(Microsoft.VisualBasic.CompilerServices.Utils.GetResourceString("WinForms_RecursiveFormCreate"));
                    }
                }
                else
                {
                    m_FormBeingCreated = new System.Collections.Hashtable();
                }
                m_FormBeingCreated.Add(typeof(T), null);
                try
                {
                    try
                    {
                        // A TargetInvocationException with an inner exception is rethrown as
                        // InvalidOperationException that wraps the inner one; other exceptions
                        // pass through unchanged.
                        return new T();
                    }
                    catch (System.Reflection.TargetInvocationException ex) when (SetProjectError(ex) && ex.InnerException != null)
                    {
                        string s = Microsoft.VisualBasic.CompilerServices.Utils.GetResourceString("WinForms_SeeInnerException", new string[] { ex.InnerException.Message });
                        throw new System.InvalidOperationException(s, ex.InnerException);
                    }
                }
                finally
                {
                    // Runs even on failure, so a constructor that threw does not block later
                    // creation attempts.
                    m_FormBeingCreated.Remove(typeof(T));
                }
            }
            return Instance;
        }

        [System.Diagnostics.DebuggerHidden()]
        private void Dispose__Instance__<T>(ref T instance) where T : Form
        {
            instance.Dispose();
            instance = null;
        }

        [System.Diagnostics.DebuggerHidden()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public MyForms()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override bool Equals(object o)
        {
            return base.Equals(RuntimeHelpers.GetObjectValue(o));
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        internal Type GetType()
        {
            // Hides object.GetType with an internal method that returns typeof(MyForms).
            return typeof(MyForms);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override string ToString()
        {
            return base.ToString();
        }
    }
}
