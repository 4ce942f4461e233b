/*
 * Shows a settings dialog for an INI-style file whose path, together with three more paths, comes
 * from the command line. On load, the saved section, code and parameter-file settings are read
 * through Get_INI_String_2 and placed in the controls. The import button runs an external script
 * via WScript.Shell, then fills CBSection from the list file the script writes. OK or Enter
 * rewrites the settings file and sets G_ExitCode to "0", while Cancel or Escape leaves it at "1".
 * Form1Closed copies G_ExitCode into the process exit code, and the G_ fields carry the paths and
 * this state between handlers.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace DialogForB2exPlusTool
{
    public partial class Form1 : Form
    {
        string G_FilePath;
        string G_B2FilePath;
        string G_B2SectionListFilePath;
        string G_GetB2SectionProgPath;
        /// <summary>
        /// Set while the import script runs, so a click that arrives during that call is ignored
        /// rather than starting a second run.
        /// </summary>
        bool G_IsBusyGetSection = false;

        const string ConstOK = "0";
        const string ConstError = "1";
        /// <summary>
        /// Starts as the error code, so every way of closing except EndAfterOK reports 1.
        /// </summary>
        string G_ExitCode = ConstError;
        /// <summary>
        /// The "all sections" entry: InitSection always puts it first in CBSection, and it is the
        /// default when no section is stored.
        /// </summary>
        string TotalSection = "全て";

        public Form1()
        {
            // Form events are attached here, while the control handlers are attached by the
            // designer property setters when InitializeComponent assigns the controls.
            this.Load += Form1Loaded;
            this.KeyUp += Form1_KeyUp;
            this.FormClosed += Form1Closed;
            // Mono's Application.Exit raises FormClosing but not FormClosed.
            this.FormClosing += (sender, e) => Form1Closed(sender, null);

            InitializeComponent();
        }

        private void Form1Loaded(object sender, EventArgs e)
        {
            GroupBox1.Text = "MC-Smart";

            var arguments = System.Environment.GetCommandLineArgs();

            // Index 0 of GetCommandLineArgs is the executable, so four user arguments give UBound
            // 4; with only three, UBound is 3 and the dialog exits with the error code.
            if (Microsoft.VisualBasic.Information.UBound(arguments, 1) < 4)
            {
                Microsoft.VisualBasic.Interaction.MsgBox("●●●エラー●●●引数を指定してください。", Microsoft.VisualBasic.MsgBoxStyle.OkOnly);
                System.Windows.Forms.Application.Exit();
            }
            else
            {
                G_FilePath = arguments[1];
                // Uses the COM FileSystemObject through late binding to put just the file name of
                // the settings path into the title.
                this.Text = "GetSection - [" + ((dynamic)Microsoft.VisualBasic.Interaction.CreateObject("Scripting.FileSystemObject", "")).GetFileName(G_FilePath) + "]";

                G_B2FilePath = arguments[2];
                TBB2FilePath.Text = G_B2FilePath;

                G_GetB2SectionProgPath = arguments[3];

                G_B2SectionListFilePath = arguments[4];

                GetSetUpFromFile();
            }

            // Lets Form1_KeyUp see Enter and Escape even when a child control has focus.
            KeyPreview = true;
        }

        private void GetSetUpFromFile()
        {
            InitSection();
            // InitSection runs first so the list holds only TotalSection; the stored section, or
            // TotalSection if none is stored, then becomes the text.
            CBSection.Text = SetDefaultSection(Get_INI_String_2(G_FilePath, "Section", "SectionInfo"));
            // Stays disabled until an import succeeds in BtnGetSectionClicked.
            CBSection.Enabled = false;


            CBCode.Text = Get_INI_String_2(G_FilePath, "Code", "CodeInfo");
            // Get_INI_String_2 returns "" for a missing file, category or key, so ANSI is the
            // fallback.
            if (CBCode.Text == "")
            {
                CBCode.Text = "ANSI";
            }
            CBCode.Enabled = true;
            CBCode.Items.Add("ANSI");
            CBCode.Items.Add("Unicode");

            if (Get_INI_String_2(G_FilePath, "check", "ParameterFileInfo") == "on")
            {
                CBParaFile.Checked = true;
                TBParaFile.Enabled = true;
                BtnParaFile.Enabled = true;
            }
            else
            {
                CBParaFile.Checked = false;
                TBParaFile.Enabled = false;
                BtnParaFile.Enabled = false;
            }

            // Prefilling FileName makes the file dialog open with the saved path.
            TBParaFile.Text = Get_INI_String_2(G_FilePath, "Path", "ParameterFileInfo");
            ParaFileDialog.FileName = TBParaFile.Text;
        }

        private void BtnGetSectionClicked(object sender, EventArgs e)
        {
            if (!G_IsBusyGetSection)
            {
                G_IsBusyGetSection = true; //処理中としてマーク

                string arguments;
                int WindowStyle = 0;
                bool WaitOnReturn = true;
                string ReturnValue;

                // Builds a Wscript command with three double-quoted arguments; RemoveQuotes strips
                // any quotes the paths already carry, so "C:\a.vbs" (quotes included) becomes
                // C:\a.vbs before being quoted once.
                arguments = "Wscript " + "\"" + RemoveQuotes(G_GetB2SectionProgPath) + "\" " + "\"" + RemoveQuotes(G_B2FilePath) + "\" " + "\"" + RemoveQuotes(G_B2SectionListFilePath) + "\"";

                // Window style 0 with WaitOnReturn true runs the script hidden and blocks until it
                // ends; Run then returns the script's exit code, converted to text to compare with
                // ConstOK.
                ReturnValue = Convert.ToString(((dynamic)Microsoft.VisualBasic.Interaction.CreateObject("WScript.Shell", "")).Run(arguments, WindowStyle, WaitOnReturn));


                // Both a zero exit code and an existing list file are required; otherwise the
                // section list and its disabled state are left unchanged.
                if (ReturnValue == ConstOK && Microsoft.VisualBasic.FileIO.FileSystem.FileExists(G_B2SectionListFilePath))
                {
                    GetB2SectionListFromFile();
                    CBSection.Enabled = true;
                }

                G_IsBusyGetSection = false; //処理終了をマーク
            }
        }

        private static string RemoveQuotes(string value)
        {
            // A null path passes through as null.
            return value == null ? null : value.Replace("\"", "");
        }

        private void GetB2SectionListFromFile()
        {
            InitSection();

            // Reads the list as code page 932; each line, empty lines included, becomes one item
            // after TotalSection.
            using (var sr = new StreamReader(G_B2SectionListFilePath, System.Text.Encoding.GetEncoding(932)))
            {
                string TempList;
                while (!sr.EndOfStream)
                {
                    TempList = sr.ReadLine();
                    CBSection.Items.Add(TempList);
                }
            }
        }

        private void CBParaFileChanged(object sender, EventArgs e)
        {
            // Mirrors the enable/disable rule applied at load in GetSetUpFromFile.
            if (CBParaFile.Checked)
            {
                TBParaFile.Enabled = true;
                BtnParaFile.Enabled = true;
            }
            else
            {
                TBParaFile.Enabled = false;
                BtnParaFile.Enabled = false;
            }
        }

        private void BtnParaFileClicked(object sender, EventArgs e)
        {
            // The text box changes only when the user confirms a file.
            if (ParaFileDialog.ShowDialog() == DialogResult.OK)
            {
                TBParaFile.Text = ParaFileDialog.FileName;
            }
        }

        private void BtnOKClicked(object sender, EventArgs e)
        {
            EndAfterOK();
        }
        
        private void BtnCancelClicked(object sender, EventArgs e)
        {
            EndAfterCancel();
        }

        private void Form1_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                EndAfterOK();
            }
            else if(e.KeyCode == Keys.Escape)
            {
                EndAfterCancel();
            }
        }

        private void EndAfterOK()
        {
            //設定を保存する
            var sw = new StreamWriter(G_FilePath, false, System.Text.Encoding.GetEncoding(932));
            sw.WriteLine("[SectionInfo]");
            sw.WriteLine("Section=" + CBSection.Text);
            sw.WriteLine("[CodeInfo]");
            sw.WriteLine("Code=" + CBCode.Text);

            sw.WriteLine("[ParameterFileInfo]");
            if (CBParaFile.Checked)
            {
                sw.WriteLine("check=on");
                sw.WriteLine("Path=" + TBParaFile.Text);
            }
            else
            {
                sw.WriteLine("check=off");
                // The path is written even when the check is off, so it is still there the next
                // time the box is ticked.
                sw.WriteLine("Path=" + TBParaFile.Text);
            }
            sw.Close();

            // Set only after the file is written and closed, so an exception while writing leaves
            // the error code in place.
            G_ExitCode = ConstOK;
            System.Windows.Forms.Application.Exit();
        }

        private void EndAfterCancel()
        {
            G_ExitCode = ConstError;
            System.Windows.Forms.Application.Exit();
        }

        private void Form1Closed(System.Object Sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            // G_ExitCode only ever holds "0" or "1", so the conversion gives exit code 0 or 1.
            System.Environment.ExitCode = Convert.ToInt32(G_ExitCode);
        }

        private string Get_INI_String_2(string FilePath, string KeyWord, string CategoryWord)
        {
            //=========================================================================================
            //Function Get_INI_String_2(FilePath As String, KeyWord As String, CategoryWord As String)
            //指定したＩＮＩファイル(FilePath)から指定したｶﾃｺﾞﾘｰ名(CategoryWord)の指定したｷｰ(KeyWord)を探し、
            //それに対応する文字列を取得する。
            //ｷｰまたはﾊﾟﾗﾒｰﾀが見つからない場合は、空文字を返す。

            //注)いずれのパスもフルパスで指定する事
            //=========================================================================================

            int Category, i;
            string Buffer = "";
            string s;
            int StrLen = 0;
            int SPt = 0;

            if (!(Microsoft.VisualBasic.FileIO.FileSystem.FileExists(FilePath)))
            {
                return "";
            }

            // Category is 0 outside the wanted category and 1 inside it.
            Category = 0;
            using (var sr = new StreamReader(FilePath, System.Text.Encoding.GetEncoding(932)))
            {
                while (!sr.EndOfStream)
                {
                    string One_Line = sr.ReadLine();
                    s = Microsoft.VisualBasic.Strings.Mid(One_Line, 1, 1);
                    // For an empty line Mid returns "", so it is not taken as a comment and falls
                    // through to the checks below without matching.
                    if (s == ";" | s == "#" | s == "'" | s == "$" | s == "%" | s == "&")
                    {
                        //ｺﾒﾝﾄは読み捨てる
                        continue;
                    }

                    //=== 行頭が[で始まっているならカテゴリ行
                    if (Microsoft.VisualBasic.Strings.InStr(One_Line, "[", Microsoft.VisualBasic.CompareMethod.Binary) == 1)
                    {
                        //--- 今、見つけているカテゴリ内にいないならば
                        if (Category == 0)
                        {
                            //--- 今見つけているｶﾃｺﾞﾘ行は探しているｶﾃｺﾞﾘ行かどうか
                            if (Microsoft.VisualBasic.Strings.InStr(One_Line, CategoryWord, Microsoft.VisualBasic.CompareMethod.Binary) == 2)
                            {
                                //--- ｶﾃｺﾞﾘの文字数は同じか?
                                if (Microsoft.VisualBasic.Strings.Len(CategoryWord) == (Microsoft.VisualBasic.Strings.InStr(One_Line, "]", Microsoft.VisualBasic.CompareMethod.Binary) - 2))
                                {
                                    // Reached when CategoryWord starts right after "[" and its
                                    // length equals the position of "]" minus 2; for "[CodeInfo]"
                                    // the "]" is at 10 and 10-2=8 matches "CodeInfo", while
                                    // "[CodeInfoX]" fails.
                                    Category = 1;
                                }
                            }
                        }
                        //--- 今見つけているカテゴリ内にいるならば、次の行はカテゴリ行なので検索終了
                        else
                        {
                            if (Category == 1)
                            {
                                // The next category header after the wanted one ends the search,
                                // so a key missing from that category yields "".
                                break;
                            }
                        }
                        continue;
                    }

                    //--- 今、見つけているカテゴリ内にいるならば
                    if (Category == 1)
                    {
                        //--- 今見つけている行はKeyWordに指定されているかどうか
                        if (Microsoft.VisualBasic.Strings.InStr(One_Line, KeyWord, Microsoft.VisualBasic.CompareMethod.Binary) == 1)
                        {
                            //--- KeyWordに指定されたポインタを探し変数Bufferにそのポインタから右にある
                            //    文字列を取得する。
                            SPt = Microsoft.VisualBasic.Strings.InStr(One_Line, "=", Microsoft.VisualBasic.CompareMethod.Binary);
                            if (SPt != 0)
                            {
                                // Steps back over spaces before "="; afterwards SPt-i is the
                                // position of the last key character. For "Code = ANSI", SPt=6 and
                                // i stops at 2, giving 4 = Len("Code").
                                for (i = 1; 1 <= (SPt - i); i++)
                                {
                                    if ((Microsoft.VisualBasic.Strings.Mid(One_Line, SPt - i, 1) != " "))
                                    {
                                        break;
                                    }
                                }

                                // The length check stops a longer key such as "Code2=" from
                                // matching "Code"; on a mismatch, later lines are still scanned.
                                if (Microsoft.VisualBasic.Strings.Len(KeyWord) == (SPt - i))
                                {
                                    StrLen = Microsoft.VisualBasic.Strings.Len(One_Line);
                                    //==== 指定したｷｰの後にある"="の後の"非ブランク"を探す
                                    for (i = 1; (SPt + i) <= StrLen; i++)
                                    {
                                        // Skips spaces after "="; for "Code = ANSI" i stops at 2,
                                        // on the "A" at position 8.
                                        if ((Microsoft.VisualBasic.Strings.Mid(One_Line, SPt + i, 1) != " "))
                                        {
                                            break;
                                        }
                                    }
                                    // Remaining length of the value: 11-6-2+1 = 4, so Mid returns
                                    // "ANSI"; when only spaces follow "=", this comes to 0.
                                    StrLen = StrLen - SPt - i + 1;
                                    if (StrLen <= 0)
                                    {
                                        // The first line whose key matches ends the search even
                                        // when its value is empty, so later duplicates are never
                                        // read.
                                        break;
                                    }
                                    Buffer = Microsoft.VisualBasic.Strings.Mid(One_Line, SPt + i, StrLen);
                                    break;
                                }
                            }
                        }
                    }
                }
            }

            // Stays "" when the file, category, key or value is missing.
            return Buffer;
        }

        private void InitSection()
        {
            CBSection.Items.Clear();
            CBSection.Items.Add(TotalSection);
            // The text is filled only when empty, so a section already shown survives the list
            // being rebuilt after an import.
            if (CBSection.Text == "")
            {
                CBSection.Text = TotalSection;
            }
        }

        private string SetDefaultSection(string SectionName)
        {
            // A null or empty stored section falls back to TotalSection.
            if (string.IsNullOrEmpty(SectionName))
            {
                return TotalSection;
            }
            else
            {
                return SectionName;
            }
        }
    }
}
