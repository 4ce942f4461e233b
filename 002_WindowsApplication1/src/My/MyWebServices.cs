/*
 * Holds no service instances of its own and keeps only the members every object has. Its two
 * generic helpers match the names given in the group attribute: one creates an instance only when
 * none exists, and the other resets a reference to its default value.
 */
namespace WindowsApplication1.My
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// The last argument is an empty string, whereas the forms collection passes an accessor path
    /// there.
    /// </summary>
    [MyGroupCollection("System.Web.Services.Protocols.SoapHttpClientProtocol", "Create__Instance__", "Dispose__Instance__", "")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal sealed class MyWebServices
    {
        [System.Diagnostics.DebuggerHidden(), EditorBrowsable(EditorBrowsableState.Never)]
        public override bool Equals(object o)
        {
            return base.Equals(RuntimeHelpers.GetObjectValue(o));
        }

        [EditorBrowsable(EditorBrowsableState.Never), System.Diagnostics.DebuggerHidden()]
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        [EditorBrowsable(EditorBrowsableState.Never), System.Diagnostics.DebuggerHidden()]
        internal Type GetType()
        {
            return typeof(MyWebServices);
        }

        [EditorBrowsable(EditorBrowsableState.Never), System.Diagnostics.DebuggerHidden()]
        public override string ToString()
        {
            return base.ToString();
        }

        [System.Diagnostics.DebuggerHidden()]
        private static T Create__Instance__<T>(T instance) where T : new()
        {
            if ((object) instance == null)
            {
                // Creates a new T only for null; an existing instance is returned unchanged.
                return new T();
            }
            return instance;
        }

        [System.Diagnostics.DebuggerHidden()]
        private void Dispose__Instance__<T>(ref T instance)
        {
            // Only clears the reference; it calls no Dispose on the object.
            instance = default(T);
        }

        [System.Diagnostics.DebuggerHidden(), EditorBrowsable(EditorBrowsableState.Never)]
        public MyWebServices()
        {
        }
    }
}
