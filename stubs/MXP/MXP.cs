// Plain stand-in for the style-sheet application (MXP.exe), which cannot be had here: it records
// the style sheet it is handed as a line of MXP.log beside itself, so a run shows the hand-over.
using System;
using System.IO;

namespace Stubs.MXP
{
    static class MXP
    {
        static void Main(string[] args)
        {
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MXP.log"), string.Join(" ", args) + Environment.NewLine);
        }
    }
}
