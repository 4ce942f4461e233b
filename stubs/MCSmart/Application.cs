// Plain stand-in for the layout application (ProgId MCSmart.Application). It is not rebuilt: it
// keeps each document as an XML file of the classes in Document.cs, so the tools can open, read,
// change and save documents. Scripts are not run: ExecuteMyScript only keeps what it was given.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Stubs.MCSmart
{
    [ProgId("MCSmart.Application")]
    public class Application
    {
        public double ProductVersion { get { return 9.0; } }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public Documents Documents { get; } = new Documents();
        public CompError CompError { get; } = new CompError();

        // True when the script can be read; the active document keeps what was run.
        public bool ExecuteMyScript(string path)
        {
            if (!File.Exists(path) || Documents.Count == 0)
            {
                CompError.Add(1, "script or document missing: " + path);
                return false;
            }
            Documents.Active.Scripts.Add(File.ReadAllText(path));
            return true;
        }

        public void Quit()
        {
            Documents.CloseAll();
        }
    }

    public class CompError
    {
        readonly List<KeyValuePair<int, string>> errors = new List<KeyValuePair<int, string>>();

        public int Count { get { return errors.Count; } }
        public int GetErrNo(int i) { return errors[i].Key; }
        public string GetErrString(int i) { return errors[i].Value; }
        internal void Add(int no, string text) { errors.Add(new KeyValuePair<int, string>(no, text)); }
    }

    public class Documents
    {
        readonly List<Document> open = new List<Document>();

        public int Count { get { return open.Count; } }
        internal Document Active { get { return open.Last(); } }

        // From 0, or by the document's path or name; the indexer is also Item.
        public Document this[object key]
        {
            get
            {
                if (key is string name)
                {
                    string full = Path.GetFullPath(name);
                    return open.FirstOrDefault(d => d.FullName == full || d.Name == name);
                }
                return open[Convert.ToInt32(key)];
            }
        }


        // Nothing when the file is no document of this stand-in.
        public Document Open(string path)
        {
            Document doc = Document.Load(path);
            if (doc != null)
            {
                open.Add(doc);
            }
            return doc;
        }

        public void Close(object key)
        {
            open.Remove(this[key]);
        }

        public void CloseAll()
        {
            open.Clear();
        }
    }
}
