namespace DialogForB2exPlusTool
{
    partial class Form1
    {
        /// <summary>
        /// 必需なデザイナーの変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 使用中のすべてのリソースをクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースを破棄する場合は true。それ以外の場合は false。</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && (components != null))
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }


        /// <summary>
        /// デザイナー サポートに必要なメソッドです。
        /// このメソッドの内容をコード エディターで変更しないでください。
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.BtnCancel = new System.Windows.Forms.Button();
            this.BtnOK = new System.Windows.Forms.Button();
            this.GroupBox2 = new System.Windows.Forms.GroupBox();
            this.Label3 = new System.Windows.Forms.Label();
            this.CBCode = new System.Windows.Forms.ComboBox();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.BtnGetSection = new System.Windows.Forms.Button();
            this.CBSection = new System.Windows.Forms.ComboBox();
            this.TBB2FilePath = new System.Windows.Forms.TextBox();
            this.Label2 = new System.Windows.Forms.Label();
            this.Label1 = new System.Windows.Forms.Label();
            this.GroupBox3 = new System.Windows.Forms.GroupBox();
            this.BtnParaFile = new System.Windows.Forms.Button();
            this.TBParaFile = new System.Windows.Forms.TextBox();
            this.CBParaFile = new System.Windows.Forms.CheckBox();
            this.ParaFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.GroupBox2.SuspendLayout();
            this.GroupBox1.SuspendLayout();
            this.GroupBox3.SuspendLayout();
            this.SuspendLayout();
            // 
            // BtnCancel
            // 
            this.BtnCancel.Location = new System.Drawing.Point(412, 315);
            this.BtnCancel.Name = "BtnCancel";
            this.BtnCancel.Size = new System.Drawing.Size(75, 23);
            this.BtnCancel.TabIndex = 9;
            this.BtnCancel.Text = "キャンセル";
            this.BtnCancel.UseVisualStyleBackColor = true;
            // 
            // BtnOK
            // 
            this.BtnOK.Location = new System.Drawing.Point(283, 315);
            this.BtnOK.Name = "BtnOK";
            this.BtnOK.Size = new System.Drawing.Size(75, 23);
            this.BtnOK.TabIndex = 8;
            this.BtnOK.Text = "OK";
            this.BtnOK.UseVisualStyleBackColor = true;
            // 
            // GroupBox2
            // 
            this.GroupBox2.Controls.Add(this.Label3);
            this.GroupBox2.Controls.Add(this.CBCode);
            this.GroupBox2.Location = new System.Drawing.Point(24, 134);
            this.GroupBox2.Name = "GroupBox2";
            this.GroupBox2.Size = new System.Drawing.Size(463, 63);
            this.GroupBox2.TabIndex = 7;
            this.GroupBox2.TabStop = false;
            // 
            // Label3
            // 
            this.Label3.AutoSize = true;
            this.Label3.Location = new System.Drawing.Point(19, 31);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(62, 12);
            this.Label3.TabIndex = 5;
            this.Label3.Text = "コード選択：";
            // 
            // CBCode
            // 
            this.CBCode.FormattingEnabled = true;
            this.CBCode.Location = new System.Drawing.Point(79, 28);
            this.CBCode.Name = "CBCode";
            this.CBCode.Size = new System.Drawing.Size(150, 20);
            this.CBCode.TabIndex = 1;
            // 
            // GroupBox1
            // 
            this.GroupBox1.Controls.Add(this.BtnGetSection);
            this.GroupBox1.Controls.Add(this.CBSection);
            this.GroupBox1.Controls.Add(this.TBB2FilePath);
            this.GroupBox1.Controls.Add(this.Label2);
            this.GroupBox1.Controls.Add(this.Label1);
            this.GroupBox1.Location = new System.Drawing.Point(24, 21);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(463, 96);
            this.GroupBox1.TabIndex = 6;
            this.GroupBox1.TabStop = false;
            this.GroupBox1.Text = "MC-Smart";
            // 
            // BtnGetSection
            // 
            this.BtnGetSection.Location = new System.Drawing.Point(387, 56);
            this.BtnGetSection.Name = "BtnGetSection";
            this.BtnGetSection.Size = new System.Drawing.Size(52, 23);
            this.BtnGetSection.TabIndex = 4;
            this.BtnGetSection.Text = "取込";
            this.BtnGetSection.UseVisualStyleBackColor = true;
            // 
            // CBSection
            // 
            this.CBSection.FormattingEnabled = true;
            this.CBSection.Location = new System.Drawing.Point(79, 58);
            this.CBSection.Name = "CBSection";
            this.CBSection.Size = new System.Drawing.Size(292, 20);
            this.CBSection.TabIndex = 3;
            // 
            // TBB2FilePath
            // 
            this.TBB2FilePath.Location = new System.Drawing.Point(79, 28);
            this.TBB2FilePath.Name = "TBB2FilePath";
            this.TBB2FilePath.ReadOnly = true;
            this.TBB2FilePath.Size = new System.Drawing.Size(292, 19);
            this.TBB2FilePath.TabIndex = 2;
            // 
            // Label2
            // 
            this.Label2.AutoSize = true;
            this.Label2.Location = new System.Drawing.Point(19, 61);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(54, 12);
            this.Label2.TabIndex = 1;
            this.Label2.Text = "セクション：";
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(19, 31);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(35, 12);
            this.Label1.TabIndex = 0;
            this.Label1.Text = "文書：";
            // 
            // GroupBox3
            // 
            this.GroupBox3.Controls.Add(this.BtnParaFile);
            this.GroupBox3.Controls.Add(this.TBParaFile);
            this.GroupBox3.Controls.Add(this.CBParaFile);
            this.GroupBox3.Location = new System.Drawing.Point(27, 217);
            this.GroupBox3.Name = "GroupBox3";
            this.GroupBox3.Size = new System.Drawing.Size(460, 80);
            this.GroupBox3.TabIndex = 10;
            this.GroupBox3.TabStop = false;
            // 
            // BtnParaFile
            // 
            this.BtnParaFile.Location = new System.Drawing.Point(384, 38);
            this.BtnParaFile.Name = "BtnParaFile";
            this.BtnParaFile.Size = new System.Drawing.Size(52, 23);
            this.BtnParaFile.TabIndex = 2;
            this.BtnParaFile.Text = "参照";
            this.BtnParaFile.UseVisualStyleBackColor = true;
            // 
            // TBParaFile
            // 
            this.TBParaFile.Location = new System.Drawing.Point(76, 40);
            this.TBParaFile.Name = "TBParaFile";
            this.TBParaFile.Size = new System.Drawing.Size(292, 19);
            this.TBParaFile.TabIndex = 1;
            // 
            // CBParaFile
            // 
            this.CBParaFile.AutoSize = true;
            this.CBParaFile.Location = new System.Drawing.Point(18, 18);
            this.CBParaFile.Name = "CBParaFile";
            this.CBParaFile.Size = new System.Drawing.Size(174, 16);
            this.CBParaFile.TabIndex = 0;
            this.CBParaFile.Text = "パラメータ出力設定ファイル使用";
            this.CBParaFile.UseVisualStyleBackColor = true;
            // 
            // ParaFileDialog
            // 
            this.ParaFileDialog.Title = "ファイル選択";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(513, 364);
            this.Controls.Add(this.GroupBox3);
            this.Controls.Add(this.BtnCancel);
            this.Controls.Add(this.BtnOK);
            this.Controls.Add(this.GroupBox2);
            this.Controls.Add(this.GroupBox1);
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Form1";
            this.GroupBox2.ResumeLayout(false);
            this.GroupBox2.PerformLayout();
            this.GroupBox1.ResumeLayout(false);
            this.GroupBox1.PerformLayout();
            this.GroupBox3.ResumeLayout(false);
            this.GroupBox3.PerformLayout();
            this.ResumeLayout(false);

        }

        internal virtual System.Windows.Forms.Button BtnCancel
        {
            get { return withEventsField_BtnCancel; }
            set
            {
                if (withEventsField_BtnCancel != null)
                {
                    withEventsField_BtnCancel.Click -= BtnCancelClicked;
                }
                withEventsField_BtnCancel = value;
                if (withEventsField_BtnCancel != null)
                {
                    withEventsField_BtnCancel.Click += BtnCancelClicked;
                }
            }
        }
        private System.Windows.Forms.Button withEventsField_BtnCancel;
        internal virtual System.Windows.Forms.Button BtnOK
        {
            get { return withEventsField_BtnOK; }
            set
            {
                if (withEventsField_BtnOK != null)
                {
                    withEventsField_BtnOK.Click -= BtnOKClicked;
                }
                withEventsField_BtnOK = value;
                if (withEventsField_BtnOK != null)
                {
                    withEventsField_BtnOK.Click += BtnOKClicked;
                }
            }
        }
        private System.Windows.Forms.Button withEventsField_BtnOK;
        internal virtual System.Windows.Forms.GroupBox GroupBox2
        {
            get { return _GroupBox2; }
            set
            {
                _GroupBox2 = value;
            }
        }
        private System.Windows.Forms.GroupBox _GroupBox2;
        internal virtual System.Windows.Forms.Label Label3
        {
            get { return _Label3; }
            set
            {
                _Label3 = value;
            }
        }
        private System.Windows.Forms.Label _Label3;
        internal virtual System.Windows.Forms.ComboBox CBCode
        {
            get { return _CBCode; }
            set
            {
                _CBCode = value;
            }
        }
        private System.Windows.Forms.ComboBox _CBCode;
        internal virtual System.Windows.Forms.GroupBox GroupBox1
        {
            get { return _GroupBox1; }
            set
            {
                _GroupBox1 = value;
            }
        }
        private System.Windows.Forms.GroupBox _GroupBox1;
        internal virtual System.Windows.Forms.Button BtnGetSection
        {
            get { return withEventsField_BtnGetSection; }
            set
            {
                if (withEventsField_BtnGetSection != null)
                {
                    withEventsField_BtnGetSection.Click -= BtnGetSectionClicked;
                }
                withEventsField_BtnGetSection = value;
                if (withEventsField_BtnGetSection != null)
                {
                    withEventsField_BtnGetSection.Click += BtnGetSectionClicked;
                }
            }
        }
        private System.Windows.Forms.Button withEventsField_BtnGetSection;
        internal virtual System.Windows.Forms.ComboBox CBSection
        {
            get { return _CBSection; }
            set
            {
                _CBSection = value;
            }
        }
        private System.Windows.Forms.ComboBox _CBSection;
        internal virtual System.Windows.Forms.TextBox TBB2FilePath
        {
            get { return _TBB2FilePath; }
            set
            {
                _TBB2FilePath = value;
            }
        }
        private System.Windows.Forms.TextBox _TBB2FilePath;
        internal virtual System.Windows.Forms.Label Label2
        {
            get { return _Label2; }
            set
            {
                _Label2 = value;
            }
        }
        private System.Windows.Forms.Label _Label2;
        internal virtual System.Windows.Forms.Label Label1
        {
            get { return _Label1; }
            set
            {
                _Label1 = value;
            }
        }
        private System.Windows.Forms.Label _Label1;
        internal virtual System.Windows.Forms.GroupBox GroupBox3
        {
            get { return _GroupBox3; }
            set
            {
                _GroupBox3 = value;
            }
        }
        private System.Windows.Forms.GroupBox _GroupBox3;
        internal virtual System.Windows.Forms.Button BtnParaFile
        {
            get { return withEventsField_BtnParaFile; }
            set
            {
                if (withEventsField_BtnParaFile != null)
                {
                    withEventsField_BtnParaFile.Click -= BtnParaFileClicked;
                }
                withEventsField_BtnParaFile = value;
                if (withEventsField_BtnParaFile != null)
                {
                    withEventsField_BtnParaFile.Click += BtnParaFileClicked;
                }
            }
        }
        private System.Windows.Forms.Button withEventsField_BtnParaFile;
        internal virtual System.Windows.Forms.TextBox TBParaFile
        {
            get { return _TBParaFile; }
            set
            {
                _TBParaFile = value;
            }
        }
        private System.Windows.Forms.TextBox _TBParaFile;
        internal virtual System.Windows.Forms.CheckBox CBParaFile
        {
            get { return withEventsField_CBParaFile; }
            set
            {
                if (withEventsField_CBParaFile != null)
                {
                    withEventsField_CBParaFile.CheckedChanged -= CBParaFileChanged;
                }
                withEventsField_CBParaFile = value;
                if (withEventsField_CBParaFile != null)
                {
                    withEventsField_CBParaFile.CheckedChanged += CBParaFileChanged;
                }
            }
        }
        private System.Windows.Forms.CheckBox withEventsField_CBParaFile;
        internal virtual System.Windows.Forms.OpenFileDialog ParaFileDialog
        {
            get { return _ParaFileDialog; }
            set
            {
                _ParaFileDialog = value;
            }
        }
        private System.Windows.Forms.OpenFileDialog _ParaFileDialog;
    }
}
