/*
 * Shows a text log that other processes hand over as a file, in a window that stays open until the
 * program itself exits. Once the window is on screen, it reads the log path and window title from
 * the command line. Every half second it checks for the file. When the file is there, it reads the
 * file with retries, appends the text to the box, scrolls to the end and deletes the file. The
 * closing handler refuses every close request except one coming from Application.Exit.
 */
namespace WindowsApplication1
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;

    /// <Summary>
    /// ログを表示する簡易エディタ
    /// </Summary>
    [DesignerGenerated()]
    public class Form1 : Form
    {
        private System.ComponentModel.IContainer components;
        [AccessedThroughProperty("RichTextBoxLog")]
        private RichTextBox _RichTextBoxLog;

        public Form1()
        {
            this.Shown += this.FormShown;
            this.FormClosing += this.Form1_FormClosing;
            this.InitializeComponent();
        }
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && this.components != null)
                {
                    this.components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.RichTextBoxLog = new System.Windows.Forms.RichTextBox();
            this.SuspendLayout();
            // 
            // RichTextBoxLog
            // 
            this.RichTextBoxLog.BackColor = System.Drawing.SystemColors.InfoText;
            this.RichTextBoxLog.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RichTextBoxLog.ForeColor = System.Drawing.SystemColors.Info;
            this.RichTextBoxLog.Location = new System.Drawing.Point(0, 0);
            this.RichTextBoxLog.Margin = new System.Windows.Forms.Padding(0);
            this.RichTextBoxLog.Name = "RichTextBoxLog";
            this.RichTextBoxLog.Size = new System.Drawing.Size(624, 443);
            this.RichTextBoxLog.TabIndex = 0;
            this.RichTextBoxLog.Text = "";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(624, 443);
            this.Controls.Add(this.RichTextBoxLog);
            this.Location = new System.Drawing.Point(200, 300);
            this.Name = "Form1";
            this.ResumeLayout(false);
        }

        internal virtual RichTextBox RichTextBoxLog
        {
            get
            {
                return _RichTextBoxLog;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _RichTextBoxLog = value;
            }
        }

        // Form起動時処理 (Shown: the window is on screen before the loop starts)
        private void FormShown(object sender, EventArgs e)
        {
            string[] args = System.Environment.GetCommandLineArgs();
            // UBound gives the last index, so fewer than five elements fails; for example, an exe
            // path plus three arguments gives 3, which is less than 4.
            if (Information.UBound(args, 1) < 4)
            {
                Interaction.MsgBox("●●●エラー●●●引数にログファイルのフルパスを指定してください。", Microsoft.VisualBasic.MsgBoxStyle.OkOnly);
                // Application.Exit sets CloseReason.ApplicationExitCall, so the closing handler
                // lets this exit through.
                System.Windows.Forms.Application.Exit();
                return;
            }
            string logfile = args[1];
            this.Text = args[4];

            // This runs once the window is shown and never returns; DoEvents below is what keeps
            // the window painting and responding.
            while (true)
            {
                // Calls FileExists on the COM FileSystemObject through late binding, then compares
                // the boxed result with true.
                if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateGet(Interaction.CreateObject("Scripting.FileSystemObject"), null, "FileExists", new object[] { logfile }, null, null, null), true, false))
                {
                    // ログメッセージが排他でもないのにいつもはち合わせしているみたいだから待つ
                    Thread.Sleep(500);

                    RichTextBoxLog.AppendText(this.GetLog(logfile));
                    RichTextBoxLog.ScrollToCaret();

                    try
                    {
                        // Deleting the file lets the next file at this path be read as new text;
                        // if the delete fails, the file stays and the next pass reads and appends
                        // it again.
                        My.MyProject.Computer.FileSystem.DeleteFile(logfile);
                    }
                    catch (Exception ex)
                    {
                        Console.Error.WriteLine("FormLoad Ignore Exception : " + ex.Message);
                    }
                }
                // Pumps pending window messages, since this loop otherwise blocks the UI thread.
                Application.DoEvents();
                Thread.Sleep(500);
            }
        }
        // ログファイル取得
        private string GetLog(string File)
        {
            string Text = string.Empty;
            // Makes up to 11 attempts, 100 ms apart; each attempt starts over with empty text.
            for (int i = 0; i <= 10; i++) // 保険
            {
                StreamReader Stream = null;
                try
                {
                    Text = string.Empty;
                    // Code page 932 is the Windows Japanese (Shift_JIS) encoding.
                    Stream = new StreamReader(File, System.Text.Encoding.GetEncoding(932));
                    while (!Stream.EndOfStream)
                    {
                        // Every line, including a last line with no newline, gets a CRLF ending.
                        Text += Stream.ReadLine() + "\r\n";
                    }
                    return Text;
                }
                catch (Exception e)
                {
                    Console.Error.WriteLine("GetLog Ignore Exception : " + e.Message);
                }
                finally
                {
                    if (Stream != null)
                    {
                        Stream.Close();
                    }
                }
                Thread.Sleep(100);
            }
            // Reached only after all attempts threw; Text then holds whatever the last attempt
            // read before its exception.
            return Text;
        }
        // フォームクローズイベント処理
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            // A click on the close button or a shutdown request is cancelled, so only
            // Application.Exit can close the window.
            e.Cancel = e.CloseReason != CloseReason.ApplicationExitCall;
        }
    }
}
