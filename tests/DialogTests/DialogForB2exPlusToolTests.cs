/*
 * Drives DialogForB2exPlusTool.exe end to end through Gui: each test starts it under Mono with a
 * settings file, a document path, a helper script and a list file in its own temp folder, then
 * presses keys or clicks at points given in form design units. After the process ends, a test
 * checks its exit code and the settings file read back as code page 932 text. The cases cover
 * saving with Enter or OK, leaving with Escape or Cancel, too few arguments, filling the section
 * list from the helper's output, the parameter-file checkbox and the rules for reading the
 * settings file.
 */
using System.IO;
using Xunit;

namespace DialogTests
{
    public class DialogForB2exPlusToolTests
    {
        const string Exe = "DialogForB2exPlusTool.exe";
        /// <summary>
        /// Width of the form in design units; Click scales every point by the shown width over
        /// this, so with a window 1026 pixels wide, OK at (320, 326) is clicked at (640, 652).
        /// </summary>
        const int DesignWidth = 513;
        /// <summary>
        /// xUnit makes a new instance for each test, so every test gets its own empty folder, with
        /// no settings file until the test writes one.
        /// </summary>
        readonly string dir = Gui.TempDir();

        string Settings { get { return Path.Combine(dir, "set.dat"); } }
        string ListFile { get { return Path.Combine(dir, "list.txt"); } }

        // The settings file's lines, joined by \n whatever the line end.
        string Saved()
        {
            // File.ReadAllLines drops both \r\n and \n, so a file saved either way compares equal;
            // the added \n closes the last line, and an empty file gives just \n.
            return string.Join("\n", File.ReadAllLines(Settings, Gui.Sjis)) + "\n";
        }

        Gui Start(string helperBody = "exit 0\n")
        {
            return new Gui(Exe, Settings, Path.Combine(dir, "doc.smd"), Gui.Script(dir, helperBody), ListFile);
        }

        [Fact]
        public void OpensWithTheSavedSettingsAndEnterSavesThem()
        {
            File.WriteAllText(Settings, "[SectionInfo]\r\nSection=第2部\r\n[CodeInfo]\r\nCode=Unicode\r\n[ParameterFileInfo]\r\ncheck=on\r\nPath=/p/para.ini\r\n", Gui.Sjis);
            using (var gui = Start())
            {
                // Window matches by substring, so here the title must also name set.dat, the
                // settings file that was read.
                string w = gui.Window("GetSection - [set.dat]");
                gui.Key(w, "Return");
                Assert.Equal(0, gui.Exit());
            }
            // Enter writes back every value as it was read, with categories and keys in the same
            // order.
            Assert.Equal("[SectionInfo]\nSection=第2部\n[CodeInfo]\nCode=Unicode\n[ParameterFileInfo]\ncheck=on\nPath=/p/para.ini\n", Saved());
        }

        [Fact]
        public void WithoutSettingsTheDefaultsAreSaved()
        {
            using (var gui = Start())
            {
                string w = gui.Window("GetSection");
                gui.Click(w, 320, 326, DesignWidth); // OK
                Assert.Equal(0, gui.Exit());
            }
            // With no settings file, each value takes its default: all sections, ANSI, checkbox
            // off and an empty path.
            Assert.Equal("[SectionInfo]\nSection=全て\n[CodeInfo]\nCode=ANSI\n[ParameterFileInfo]\ncheck=off\nPath=\n", Saved());
        }

        [Fact]
        public void EscapeAndCancelEndWithOneAndWriteNothing()
        {
            using (var gui = Start())
            {
                gui.Key(gui.Window("GetSection"), "Escape");
                Assert.Equal(1, gui.Exit());
            }
            using (var gui = Start())
            {
                gui.Click(gui.Window("GetSection"), 449, 326, DesignWidth); // キャンセル
                Assert.Equal(1, gui.Exit());
            }
            // Neither run may create the settings file, so a file here would show that leaving
            // saved something.
            Assert.False(File.Exists(Settings));
        }

        [Fact]
        public void FewerArgumentsShowTheErrorAndEndWithOne()
        {
            // Only two arguments, where Start passes four; the window to wait for is then titled
            // with the program's name, and Enter dismisses it.
            using (var gui = new Gui(Exe, Settings, "doc.smd"))
            {
                gui.Key(gui.Window("DialogForB2exPlusTool"), "Return");
                Assert.Equal(1, gui.Exit());
            }
        }

        // 取込 runs the helper through Wscript; the list's lines follow 全て, so a second Down picks the
        // first. Returns the settings saved after picking it.
        string ImportAndPickTheFirst(string helperBody)
        {
            using (var gui = Start(helperBody))
            {
                string w = gui.Window("GetSection");
                gui.Click(w, 437, 88, DesignWidth); // 取込
                gui.Click(w, 200, 89, DesignWidth); // セクション
                gui.Key(w, "Down"); // the first Down selects 全て
                gui.Key(w, "Down");
                gui.Key(w, "Return");
                Assert.Equal(0, gui.Exit());
            }
            return Saved();
        }

        [Fact]
        public void ImportFillsTheSectionList()
        {
            // The helper writes two CRLF lines in code page 932 to the path in its second
            // argument; picking the first entry after 全て must save 序章.
            Assert.Contains("Section=序章\n", ImportAndPickTheFirst("printf '序章\\r\\n本編\\r\\n' | iconv -f utf-8 -t cp932 > \"$2\"\n"));
        }

        [Fact]
        public void ImportOfAnEmptyListLeavesAllSections()
        {
            // An empty list adds no entries after 全て, so the second Down has nowhere further to
            // move and 全て stays picked.
            Assert.Contains("Section=全て\n", ImportAndPickTheFirst(": > \"$2\"\n"));
        }

        // The checkbox enables the path box and 参照, which opens the file dialog.
        [Fact]
        public void ParameterFileCheckboxEnablesBrowse()
        {
            File.WriteAllText(Settings, "[ParameterFileInfo]\r\ncheck=off\r\nPath=/p/para.ini\r\n", Gui.Sjis);
            using (var gui = Start())
            {
                string w = gui.Window("GetSection");
                // The settings file says check=off, so this click turns the checkbox on, and the
                // saved Path stays the one that was read.
                gui.Click(w, 53, 243, DesignWidth); // パラメータ出力設定ファイル使用
                gui.Key(w, "Return");
                Assert.Equal(0, gui.Exit());
            }
            Assert.Contains("check=on\nPath=/p/para.ini\n", Saved());
            using (var gui = Start())
            {
                string w = gui.Window("GetSection");
                gui.Click(w, 437, 266, DesignWidth); // 参照
                // Only waits for the file dialog to appear; Window throws after about 20 s if it
                // does not, and leaving the using block kills the program with the dialog still
                // open, so no exit code is checked.
                gui.Window("ファイル選択");
            }
        }

        // Get_INI_String_2: comment lines are skipped, blanks around "=" are dropped, the next
        // category ends the search, and a key outside its category is not found.
        [Fact]
        public void SettingsFileReadingRules()
        {
            // Trace: the ;Section line is skipped and "Section  =  本文" gives 本文; Code=Unicode sits
            // under [Other], so CodeInfo has no Code and ANSI stays; #check is skipped and checkX
            // does not match, so check stays off; "Path= /a b " gives "/a b ", with the blank
            // before the value dropped and the one after it kept.
            File.WriteAllText(Settings,
                "[SectionInfo]\r\n;Section=注記\r\nSection  =  本文\r\n" +
                "[CodeInfo]\r\n[Other]\r\nCode=Unicode\r\n" +
                "[ParameterFileInfo]\r\n#check=on\r\ncheckX=on\r\nPath= /a b \r\n", Gui.Sjis);
            using (var gui = Start())
            {
                gui.Key(gui.Window("GetSection"), "Return");
                Assert.Equal(0, gui.Exit());
            }
            Assert.Equal("[SectionInfo]\nSection=本文\n[CodeInfo]\nCode=ANSI\n[ParameterFileInfo]\ncheck=off\nPath=/a b \n", Saved());
        }
    }
}
