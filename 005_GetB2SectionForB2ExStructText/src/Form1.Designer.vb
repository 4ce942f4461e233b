<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnGetSection = New System.Windows.Forms.Button()
        Me.CBSection = New System.Windows.Forms.ComboBox()
        Me.TBB2FilePath = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CBCode = New System.Windows.Forms.ComboBox()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.GBStructText = New System.Windows.Forms.GroupBox()
        Me.CBTable = New System.Windows.Forms.CheckBox()
        Me.CBTextBox = New System.Windows.Forms.CheckBox()
        Me.CBHonbun = New System.Windows.Forms.CheckBox()
        Me.CB_FudoTable = New System.Windows.Forms.CheckBox()
        Me.CB_SenKumi = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GBStructText.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.BtnGetSection)
        Me.GroupBox1.Controls.Add(Me.CBSection)
        Me.GroupBox1.Controls.Add(Me.TBB2FilePath)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(23, 23)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(463, 96)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "MC-Smart"
        '
        'BtnGetSection
        '
        Me.BtnGetSection.Location = New System.Drawing.Point(387, 56)
        Me.BtnGetSection.Name = "BtnGetSection"
        Me.BtnGetSection.Size = New System.Drawing.Size(52, 23)
        Me.BtnGetSection.TabIndex = 4
        Me.BtnGetSection.Text = "取込"
        Me.BtnGetSection.UseVisualStyleBackColor = True
        '
        'CBSection
        '
        Me.CBSection.FormattingEnabled = True
        Me.CBSection.Location = New System.Drawing.Point(79, 58)
        Me.CBSection.Name = "CBSection"
        Me.CBSection.Size = New System.Drawing.Size(292, 20)
        Me.CBSection.TabIndex = 3
        '
        'TBB2FilePath
        '
        Me.TBB2FilePath.Location = New System.Drawing.Point(79, 28)
        Me.TBB2FilePath.Name = "TBB2FilePath"
        Me.TBB2FilePath.ReadOnly = True
        Me.TBB2FilePath.Size = New System.Drawing.Size(292, 19)
        Me.TBB2FilePath.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "セクション："
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "文書："
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.CBCode)
        Me.GroupBox2.Location = New System.Drawing.Point(23, 136)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(463, 63)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(19, 31)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 12)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "コード選択："
        '
        'CBCode
        '
        Me.CBCode.FormattingEnabled = True
        Me.CBCode.Location = New System.Drawing.Point(79, 28)
        Me.CBCode.Name = "CBCode"
        Me.CBCode.Size = New System.Drawing.Size(150, 20)
        Me.CBCode.TabIndex = 1
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOK.Location = New System.Drawing.Point(292, 428)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(75, 23)
        Me.BtnOK.TabIndex = 2
        Me.BtnOK.Text = "OK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(421, 428)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'GBStructText
        '
        Me.GBStructText.Controls.Add(Me.CB_SenKumi)
        Me.GBStructText.Controls.Add(Me.CB_FudoTable)
        Me.GBStructText.Controls.Add(Me.CBTable)
        Me.GBStructText.Controls.Add(Me.CBTextBox)
        Me.GBStructText.Controls.Add(Me.CBHonbun)
        Me.GBStructText.Location = New System.Drawing.Point(23, 216)
        Me.GBStructText.Name = "GBStructText"
        Me.GBStructText.Size = New System.Drawing.Size(463, 186)
        Me.GBStructText.TabIndex = 4
        Me.GBStructText.TabStop = False
        Me.GBStructText.Text = "構造化テキスト"
        '
        'CBTable
        '
        Me.CBTable.AutoSize = True
        Me.CBTable.Location = New System.Drawing.Point(21, 89)
        Me.CBTable.Name = "CBTable"
        Me.CBTable.Size = New System.Drawing.Size(112, 16)
        Me.CBTable.TabIndex = 2
        Me.CBTable.Text = "固定表を出力する"
        Me.CBTable.UseVisualStyleBackColor = True
        '
        'CBTextBox
        '
        Me.CBTextBox.AutoSize = True
        Me.CBTextBox.Location = New System.Drawing.Point(21, 59)
        Me.CBTextBox.Name = "CBTextBox"
        Me.CBTextBox.Size = New System.Drawing.Size(146, 16)
        Me.CBTextBox.TabIndex = 1
        Me.CBTextBox.Text = "テキストボックスを出力する"
        Me.CBTextBox.UseVisualStyleBackColor = True
        '
        'CBHonbun
        '
        Me.CBHonbun.AutoSize = True
        Me.CBHonbun.Location = New System.Drawing.Point(21, 29)
        Me.CBHonbun.Name = "CBHonbun"
        Me.CBHonbun.Size = New System.Drawing.Size(292, 16)
        Me.CBHonbun.TabIndex = 0
        Me.CBHonbun.Text = "本文を出力する　（スタイル表組は本文として扱われます）"
        Me.CBHonbun.UseVisualStyleBackColor = True
        '
        'CB_FudoTable
        '
        Me.CB_FudoTable.AutoSize = True
        Me.CB_FudoTable.Location = New System.Drawing.Point(21, 119)
        Me.CB_FudoTable.Name = "CB_FudoTable"
        Me.CB_FudoTable.Size = New System.Drawing.Size(112, 16)
        Me.CB_FudoTable.TabIndex = 3
        Me.CB_FudoTable.Text = "浮動表を出力する"
        Me.CB_FudoTable.UseVisualStyleBackColor = True
        '
        'CB_SenKumi
        '
        Me.CB_SenKumi.AutoSize = True
        Me.CB_SenKumi.Location = New System.Drawing.Point(21, 149)
        Me.CB_SenKumi.Name = "CB_SenKumi"
        Me.CB_SenKumi.Size = New System.Drawing.Size(100, 16)
        Me.CB_SenKumi.TabIndex = 4
        Me.CB_SenKumi.Text = "線組を出力する"
        Me.CB_SenKumi.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(508, 470)
        Me.Controls.Add(Me.GBStructText)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(514, 498)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GBStructText.ResumeLayout(False)
        Me.GBStructText.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CBSection As System.Windows.Forms.ComboBox
    Friend WithEvents TBB2FilePath As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents CBCode As System.Windows.Forms.ComboBox
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnGetSection As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GBStructText As System.Windows.Forms.GroupBox
    Friend WithEvents CBTable As System.Windows.Forms.CheckBox
    Friend WithEvents CBTextBox As System.Windows.Forms.CheckBox
    Friend WithEvents CBHonbun As System.Windows.Forms.CheckBox
    Friend WithEvents CB_SenKumi As System.Windows.Forms.CheckBox
    Friend WithEvents CB_FudoTable As System.Windows.Forms.CheckBox

End Class
