// Replacement for the Scripting.FileSystemObject object and its TextStream and File, doing the
// work with System.IO. ANSI text is code page 932; Unicode text is UTF-16LE.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace Stubs.ScriptHost
{
    [ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject
    {
        const int ForReading = 1, ForWriting = 2, ForAppending = 8;

        public TextStream OpenTextFile(string path, int iomode = ForReading, bool create = false, object format = null)
        {
            // -1 (TristateTrue) or True asks for Unicode; absent, 0 or False for ANSI.
            bool unicode = format != null && Convert.ToInt32(format) == -1 || format is bool b && b;
            Encoding encoding = unicode ? new UnicodeEncoding(false, true) : Encoding.GetEncoding(932);
            if (!File.Exists(path))
            {
                if (!create)
                {
                    throw new FileNotFoundException("File not found", path);
                }
                File.WriteAllBytes(path, encoding.GetPreamble());
            }
            if (iomode == ForReading)
            {
                return new TextStream(new StreamReader(path, encoding, true));
            }
            if (iomode != ForWriting && iomode != ForAppending)
            {
                throw new ArgumentException("Invalid procedure call or argument");
            }
            // A new or emptied Unicode file starts with the byte order mark.
            bool append = iomode == ForAppending && new FileInfo(path).Length > 0;
            var stream = new FileStream(path, append ? FileMode.Append : FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
            return new TextStream(new StreamWriter(stream, append ? (unicode ? new UnicodeEncoding(false, false) : encoding) : encoding) { AutoFlush = true });
        }

        public bool FileExists(string path)
        {
            return File.Exists(path);
        }

        // The file name may hold wildcards; nothing matching raises an error.
        public void DeleteFile(string path, bool force = false)
        {
            string folder = Path.GetDirectoryName(path);
            string[] files = Directory.Exists(string.IsNullOrEmpty(folder) ? "." : folder)
                ? Directory.GetFiles(string.IsNullOrEmpty(folder) ? "." : folder, Path.GetFileName(path))
                : new string[0];
            if (files.Length == 0)
            {
                throw new FileNotFoundException("File not found", path);
            }
            foreach (string file in files)
            {
                if (force)
                {
                    File.SetAttributes(file, FileAttributes.Normal);
                }
                File.Delete(file);
            }
        }

        public FileItem GetFile(string path)
        {
            if (!File.Exists(path))
            {
                throw new FileNotFoundException("File not found", path);
            }
            return new FileItem(new FileInfo(path));
        }

        public string GetFileName(string path)
        {
            return path.Substring(Math.Max(path.LastIndexOf('\\'), path.LastIndexOf('/')) + 1);
        }
    }

    public class FileItem
    {
        readonly FileInfo info;

        internal FileItem(FileInfo info)
        {
            this.info = info;
        }

        public string Name { get { return info.Name; } }
        // Whole seconds, as a script's Date holds it.
        public DateTime DateLastModified { get { var t = info.LastWriteTime; return t.AddTicks(-(t.Ticks % TimeSpan.TicksPerSecond)); } }
        public long Size { get { return info.Length; } }
        /// <summary>
        /// Gives the extension in capitals with " File" after it, such as "TXT File" for a.txt,
        /// while the real File object gives the type's description as Windows registers it, such as
        /// "Text Document".
        /// </summary>
        public string Type { get { return info.Extension.TrimStart('.').ToUpperInvariant() + " File"; } }
    }

    public class TextStream
    {
        readonly StreamReader reader;
        readonly StreamWriter writer;

        internal TextStream(StreamReader reader) { this.reader = reader; }
        internal TextStream(StreamWriter writer) { this.writer = writer; }

        /// <summary>
        /// On a stream opened for writing, reader is null and this throws NullReferenceException,
        /// where the real TextStream raises a "Bad file mode" error; ReadLine behaves the same way,
        /// and Write and WriteLine do so on a stream opened for reading.
        /// </summary>
        public bool AtEndOfStream { get { return reader.EndOfStream; } }

        public string ReadLine()
        {
            if (reader.EndOfStream)
            {
                throw new EndOfStreamException("Input past end of file");
            }
            return reader.ReadLine();
        }

        public void Write(object value)
        {
            writer.Write(Conversions.ToString(value));
        }

        public void WriteLine(object value = null)
        {
            writer.Write(Conversions.ToString(value) + "\r\n");
        }

        public void Close()
        {
            if (reader != null) reader.Close(); else writer.Close();
        }
    }
}
