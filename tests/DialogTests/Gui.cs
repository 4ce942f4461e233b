// Starts a program of bin/ under Mono as a user would, finds its window and drives it with xdotool.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace DialogTests
{
    public sealed class Gui : IDisposable
    {
        public static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        public static readonly Encoding Sjis = Encoding.GetEncoding(932);
        readonly Process process;

        public Gui(string exe, params string[] args)
        {
            var psi = new ProcessStartInfo("mono", string.Join(" ", new[] { Path.Combine(Bin, exe) }.Concat(args).Select(a => "'" + a + "'"))) { UseShellExecute = false };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            process = Process.Start(psi);
        }

        public static string Tool(string args)
        {
            var p = Process.Start(new ProcessStartInfo("xdotool", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output.Trim();
        }

        // The id of the first visible window whose name holds the text, waiting up to 20 s.
        // (xdotool's own --name pattern misses non-ASCII names when run from here.)
        public string Window(string name)
        {
            for (int i = 0; i < 100; i++)
            {
                string id = Tool("search --onlyvisible --name .").Split('\n').FirstOrDefault(w => w != "" && Tool("getwindowname " + w).Contains(name));
                if (id != null) { Thread.Sleep(1500); return id; }
                Thread.Sleep(200);
            }
            throw new TimeoutException("no window " + name);
        }

        public void Key(string window, string key)
        {
            Tool("key --window " + window + " " + key);
            Thread.Sleep(300);
        }

        // Clicks at a point given in the form's design units, scaled to the window as shown.
        public void Click(string window, int x, int y, int designWidth)
        {
            string geometry = Tool("getwindowgeometry " + window);
            int width = int.Parse(geometry.Split(new[] { "Geometry: " }, StringSplitOptions.None)[1].Split('x')[0]);
            double scale = (double)width / designWidth;
            Tool("mousemove --window " + window + " " + (int)(x * scale) + " " + (int)(y * scale) + " click 1");
            Thread.Sleep(700);
        }

        public int Exit()
        {
            if (!process.WaitForExit(20000)) throw new TimeoutException("the program did not end");
            return process.ExitCode;
        }

        public bool HasExited { get { return process.HasExited; } }

        public void Dispose()
        {
            if (!process.HasExited) process.Kill();
        }

        public static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "tooltest-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string Script(string dir, string body)
        {
            string path = Path.Combine(dir, "helper.sh");
            File.WriteAllText(path, body);
            return path;
        }
    }
}
