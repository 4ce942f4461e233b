// Replacement for the WScript.Shell object: Run starts a program from a Windows command line,
// RegRead reads a value through Microsoft.Win32.Registry.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace Stubs.ScriptHost
{
    [ProgId("WScript.Shell")]
    public class WshShell
    {
        /// <summary>
        /// windowStyle is ignored here, so every program starts in its default window, while the
        /// real Run shows, hides, minimizes or maximizes the window by this value.
        /// </summary>
        public int Run(string command, int windowStyle = 1, bool waitOnReturn = false)
        {
            // Environment variables written as %NAME% in the command are not expanded here, unlike
            // the real Run, which expands them before starting the program.
            var args = SplitCommandLine(command);
            string program = Locate(args[0]);
            args.RemoveAt(0);
            string file = program;
            if (program.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
            {
                // A .NET program runs under the runtime that runs this one.
                args.Insert(0, program);
                file = Process.GetCurrentProcess().MainModule.FileName;
            }
            var psi = new ProcessStartInfo(file, string.Join(" ", args.Select(Quote))) { UseShellExecute = false };
            using (var p = Process.Start(psi))
            {
                if (!waitOnReturn)
                {
                    return 0;
                }
                p.WaitForExit();
                return p.ExitCode;
            }
        }

        public object RegRead(string name)
        {
            int cut = name.LastIndexOf('\\');
            string keyPath = name.Substring(0, cut);
            string valueName = name.Substring(cut + 1);
            int first = keyPath.IndexOf('\\');
            string rootName = (first < 0 ? keyPath : keyPath.Substring(0, first)).ToUpperInvariant();
            RegistryKey root;
            switch (rootName)
            {
                case "HKLM": case "HKEY_LOCAL_MACHINE": root = Registry.LocalMachine; break;
                case "HKCU": case "HKEY_CURRENT_USER": root = Registry.CurrentUser; break;
                case "HKCR": case "HKEY_CLASSES_ROOT": root = Registry.ClassesRoot; break;
                case "HKU": case "HKEY_USERS": root = Registry.Users; break;
                // HKEY_CURRENT_CONFIG, which the real RegRead accepts, falls to this error here.
                default: throw new ArgumentException("Invalid root in registry key \"" + name + "\".");
            }
            using (var key = first < 0 ? root : root.OpenSubKey(keyPath.Substring(first + 1)))
            {
                object value = key == null ? null : key.GetValue(valueName);
                if (value == null)
                {
                    throw new FileNotFoundException("Unable to open registry key \"" + name + "\" for reading.");
                }
                return value;
            }
        }

        // Windows rules: the program name ends at the next blank, or at its closing quote; in the
        // arguments 2n backslashes before a quote give n and toggle quoting, 2n+1 give n and a quote.
        internal static List<string> SplitCommandLine(string command)
        {
            var result = new List<string>();
            int i = 0;
            while (i < command.Length && char.IsWhiteSpace(command[i])) i++;
            var word = new StringBuilder();
            bool quoted = false;
            for (; i < command.Length && (quoted || !char.IsWhiteSpace(command[i])); i++)
            {
                if (command[i] == '"') quoted = !quoted; else word.Append(command[i]);
            }
            result.Add(word.ToString());
            while (true)
            {
                while (i < command.Length && char.IsWhiteSpace(command[i])) i++;
                if (i >= command.Length) return result;
                word.Clear();
                quoted = false;
                while (i < command.Length && (quoted || !char.IsWhiteSpace(command[i])))
                {
                    if (command[i] == '\\')
                    {
                        int slashes = 0;
                        while (i < command.Length && command[i] == '\\') { slashes++; i++; }
                        bool beforeQuote = i < command.Length && command[i] == '"';
                        word.Append('\\', beforeQuote ? slashes / 2 : slashes);
                        if (beforeQuote && slashes % 2 == 1) { word.Append('"'); i++; }
                    }
                    else if (command[i] == '"')
                    {
                        if (quoted && i + 1 < command.Length && command[i + 1] == '"') { word.Append('"'); i++; }
                        else quoted = !quoted;
                        i++;
                    }
                    else
                    {
                        word.Append(command[i++]);
                    }
                }
                result.Add(word.ToString());
            }
        }

        // A bare name is looked for in the calling program's folder, then on PATH, as it is or with .exe.
        static string Locate(string program)
        {
            program = program.Replace('\\', '/');
            var folders = new List<string>();
            if (program.Contains("/"))
            {
                folders.Add("");
            }
            else
            {
                folders.Add(AppDomain.CurrentDomain.BaseDirectory);
                folders.AddRange((Environment.GetEnvironmentVariable("PATH") ?? "").Split(Path.PathSeparator).Where(f => f != ""));
            }
            foreach (string folder in folders)
            {
                foreach (string name in new[] { program, program + ".exe" })
                {
                    string full = folder == "" ? name : Path.Combine(folder, name);
                    if (File.Exists(full)) return full;
                }
            }
            throw new FileNotFoundException("The system cannot find the file specified: " + program);
        }

        // Mono splits ProcessStartInfo.Arguments as a shell would: single quotes keep each argument whole.
        internal static string Quote(string arg)
        {
            return "'" + arg.Replace("'", "'\\''") + "'";
        }
    }
}
