// Stand-in for Windows Script Host's Wscript program: `Wscript "<script>" args…` runs the given
// helper script (a shell script on this machine) with the same arguments and returns its exit code.
using System;
using System.Diagnostics;
using System.Linq;

namespace Stubs.ScriptHost
{
    static class Wscript
    {
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: Wscript <script> [arguments]");
                return 1;
            }
            var psi = new ProcessStartInfo("/bin/sh", string.Join(" ", args.Select(WshShell.Quote))) { UseShellExecute = false };
            using (var p = Process.Start(psi))
            {
                p.WaitForExit();
                return p.ExitCode;
            }
        }
    }
}
