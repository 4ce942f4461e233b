/*
 * Runs WindowsApplication1.exe through the Gui helper and checks two cases: with a full set of
 * arguments it shows its window and takes in a log file, and with too few it shows an error and
 * ends.
 */
using System.IO;
using System.Threading;
using Xunit;

namespace DialogTests
{
    public class WindowsApplication1Tests
    {
        // The window shows with the fourth argument as title, then takes in and deletes each log file.
        [Fact]
        public void ShowsTheWindowAndTakesInTheLogFile()
        {
            string log = Path.Combine(Gui.TempDir(), "log.txt");
            using (var gui = new Gui("WindowsApplication1.exe", log, "x", "y", "Build log"))
            {
                gui.Window("Build log");
                File.WriteAllText(log, "line 1\r\n");
                // Polls up to 50 times at 200 ms each, about ten seconds in all, so a slow read of
                // the file still counts before the assertion.
                for (int i = 0; i < 50 && File.Exists(log); i++) Thread.Sleep(200);
                Assert.False(File.Exists(log));
                Assert.False(gui.HasExited);
            }
        }

        [Fact]
        public void FewerArgumentsShowTheErrorAndEnd()
        {
            // Only one argument is passed, so the window that Gui.Window finds is titled with the
            // program name rather than a caller-given title.
            using (var gui = new Gui("WindowsApplication1.exe", "log.txt"))
            {
                gui.Key(gui.Window("WindowsApplication1"), "Return");
                gui.Exit();
            }
        }
    }
}
