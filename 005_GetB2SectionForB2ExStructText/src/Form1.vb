''' <summary>
''' A settings dialog that reads five command-line arguments, loads earlier choices from the user
''' file given as the first user argument, and lets the user fetch a section list by running an
''' external script through WScript, which writes one section per line to the list file. Section,
''' code and text-output options are shown in the controls; OK rewrites the user file and Cancel
''' leaves it as it was. G_ExitCode is shared state: the end routines set it before
''' Application.Exit, and the close handler copies it into Environment.ExitCode, so the caller sees
''' 0 only after a save.
''' </summary>
Public Class Form1

#Region "定数宣言"
    Const ConstOK = "0" '終了コード正常
    Const ConstError = "1" '終了コードエラー
    ''' <summary>
    ''' Starts as "1", so any close that does not pass through EndAfterOK, including the argument
    ''' error in Form1Load, reports an error to the caller.
    ''' </summary>
    Dim G_ExitCode As String = ConstError '終了コード
#End Region

#Region "グローバル変数宣言"
    Dim G_FilePath As String '.datファイルパス
    Dim G_B2FilePath As String 'B2文書ファイルパス
    Dim G_B2SectionListFilePath As String 'B2文書セクション一覧ファイルパス
    Dim G_GetB2SectionProgPath As String 'B2文書セクション取得プログラムファイルパス
    ''' <summary>
    ''' Set only while the section script runs, so a second click during that time is ignored.
    ''' </summary>
    Dim G_IsBusyGetSection As Boolean = False

    ''' <summary>
    ''' The "all" entry, always placed first in the section list and used as the fallback when no
    ''' section is saved.
    ''' </summary>
    Dim TotalSection As String = "全て"
#End Region

    Private Sub Form1Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'コマンドライン引数を取得
        Dim args() As String
        args = Environment.GetCommandLineArgs()
        '0:実行ファイル名、1:ユーザーファイル名、2:B2ファイルパス、3:B2セクション取得プログラムファイルパス、４:B2セクション一覧ファイルパス
        If UBound(args) < 4 Then
            MsgBox("●●●エラー●●●引数を指定してください。")
            Application.Exit()
        Else
            G_FilePath = args(1)
            G_B2FilePath = args(2)
            G_GetB2SectionProgPath = args(3)
            G_B2SectionListFilePath = args(4)

            'タイトル
            Me.Text = "GetSection - [" & CreateObject("Scripting.FileSystemObject").GetFileName(G_FilePath) & "]"

            'B2文書ファイルパスを表示
            TBB2FilePath.Text = G_B2FilePath

            '現在の設定内容をセット
            Call GetSetUpFromFile()
        End If

        ' Lets Form1KeyUp see Enter and Escape even while a child control has focus.
        Me.KeyPreview = True

    End Sub

    Private Sub GetSetUpFromFile()

        'セクション一覧を初期化
        Call InitSection()

        '構造設定呼び出し
        '以前に保存したセクションを取得
        CBSection.Text = SetDefaultSection(Get_INI_String_2(G_FilePath, "Section", "SectionInfo"))
        'セクション取得ボタンを押すまでは選択できないようにする
        CBSection.Enabled = False

        'コード
        CBCode.Text = Get_INI_String_2(G_FilePath, "Code", "CodeInfo")
        ' Get_INI_String_2 returns "" when the file or key is missing, so a first run defaults to
        ' ANSI.
        If CBCode.Text = "" Then CBCode.Text = "ANSI"
        CBCode.Enabled = True
        ' The items are added on each call, so this routine must run only once; Form1Load is its
        ' only caller.
        CBCode.Items.Add("ANSI")
        CBCode.Items.Add("Unicode")

        '本文などを出力するかどうか
        GBStructText.Enabled = True
        CBHonbun.Enabled = True
        CBTextBox.Enabled = True
        CBTable.Enabled = True

        '中身を設定
        If Get_INI_String_2(G_FilePath, "Body", "TextInfo") = "on" Then '本文
            CBHonbun.Checked = True
        Else
            CBHonbun.Checked = False
        End If
        If Get_INI_String_2(G_FilePath, "Box", "TextInfo") = "on" Then 'テキストボックス
            CBTextBox.Checked = True
        Else
            CBTextBox.Checked = False
        End If

        If Get_INI_String_2(G_FilePath, "Table", "TextInfo") = "on" Then '固定表
            CBTable.Checked = True
        Else
            CBTable.Checked = False
        End If
        If Get_INI_String_2(G_FilePath, "Flowtable", "TextInfo") = "on" Then '浮動表
            CB_FudoTable.Checked = True
        Else
            CB_FudoTable.Checked = False
        End If
        If Get_INI_String_2(G_FilePath, "Sengumi", "TextInfo") = "on" Then '線組
            CB_SenKumi.Checked = True
        Else
            CB_SenKumi.Checked = False
        End If


    End Sub

    Private Sub BtnGetSectionClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnGetSection.Click

        'セクション取得中変数
        If Not G_IsBusyGetSection Then

            G_IsBusyGetSection = True

            'セクション取得VBSプログラムを呼ぶ
            Dim windowStyle As Integer = 0 '0:ウィンドウを表示しない
            Dim waitOnReturn As Boolean = True '処理の終了を待つ
            Dim ExitCodeGetdocumentinfo As String 'セクション取得VBS返り値
            ' The three paths are each wrapped in double quotes so spaces survive, and
            ' waitOnReturn makes Run block until the script ends and return its exit code. The
            ' list is loaded only when that code equals ConstOK and the list file exists;
            ' otherwise the section combo stays disabled.
            ExitCodeGetdocumentinfo = CreateObject("WScript.Shell").Run("Wscript " & """" & G_GetB2SectionProgPath & """ " & """" & G_B2FilePath & """ " & """" & G_B2SectionListFilePath & """", windowStyle, waitOnReturn)

            'エラーチェック
            If ExitCodeGetdocumentinfo = ConstOK And My.Computer.FileSystem.FileExists(G_B2SectionListFilePath) Then
                'セクション一覧ファイルからセクション一覧を取得
                Call GetB2SectionListFromFile()
                'セクション一覧を選択可能にする
                CBSection.Enabled = True
            End If

            ' Cleared on both the success and failure outcomes of the script.
            G_IsBusyGetSection = False
        End If

    End Sub

    Private Sub GetB2SectionListFromFile()

        'セクション一覧を初期化
        Call InitSection()

        ' Read with code page 932, the same encoding used for the user file; InitSection runs
        ' first so repeated clicks do not duplicate entries, and each line becomes one item after
        ' "全て".
        Using r As System.IO.StreamReader = New System.IO.StreamReader(G_B2SectionListFilePath,
               System.Text.Encoding.GetEncoding(932))

            While Not r.EndOfStream
                CBSection.Items.Add(r.ReadLine)
            End While

        End Using

    End Sub

    Private Sub BtnOKClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        Call EndAfterOK()
    End Sub

    Private Sub BtnCancelClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Call EndAfterCancel()
    End Sub

    Private Sub Form1KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode = Keys.Enter Then
            Call EndAfterOK()
        ElseIf e.KeyCode = Keys.Escape Then
            Call EndAfterCancel()
        End If
    End Sub


    ''' <summary>
    ''' Overwrites the user file (append is False) with the same three categories and keys that
    ''' GetSetUpFromFile reads back, so a saved dialog reopens with the same state.
    ''' </summary>
    Private Sub EndAfterOK()
        ' ユーザーファイル書き込み
        Dim wfile As New System.IO.StreamWriter(G_FilePath, False, System.Text.Encoding.GetEncoding(932))

        'セクション
        wfile.WriteLine("[SectionInfo]")
        ' Writes whatever text the combo holds, which is "全て" when no section was chosen.
        wfile.WriteLine("Section=" & CBSection.Text)

        'ANSI or Unicode
        wfile.WriteLine("[CodeInfo]")
        wfile.WriteLine("Code=" & CBCode.Text) 'ANSI or Unicode

        '本文などを出力するかどうか
        wfile.WriteLine("[TextInfo]")
        Dim tmpText As String = "Body="
        If CBHonbun.Checked Then wfile.WriteLine(tmpText & "on") Else wfile.WriteLine(tmpText & "off")
        tmpText = "Box="
        If CBTextBox.Checked Then wfile.WriteLine(tmpText & "on") Else wfile.WriteLine(tmpText & "off")

        tmpText = "Table="
        If CBTable.Checked Then wfile.WriteLine(tmpText & "on") Else wfile.WriteLine(tmpText & "off")

        tmpText = "Flowtable="
        If CB_FudoTable.Checked Then wfile.WriteLine(tmpText & "on") Else wfile.WriteLine(tmpText & "off")

        tmpText = "Sengumi="
        If CB_SenKumi.Checked Then wfile.WriteLine(tmpText & "on") Else wfile.WriteLine(tmpText & "off")

        ' Written on every save, but this form never reads it back.
        wfile.WriteLine("IsComb=on")


        wfile.Close()

        '終了コード返却
        G_ExitCode = ConstOK
        ' G_ExitCode is set first so the close handler reports "0".
        Application.Exit()

    End Sub

    Private Sub EndAfterCancel()
        G_ExitCode = ConstError
        Application.Exit()
    End Sub

    ' Mono's Application.Exit raises FormClosing but not FormClosed.
    Private Sub Form1Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosed, MyBase.FormClosing
        '終了コード返却
        Environment.ExitCode = CInt(G_ExitCode)
    End Sub

    'ini にある文字列を得る
    '指定のINIファイルから [CategoryWord] カテゴリ内にある [KeyWord] を探して
    '= から 行末までの文字列を右辺値に返す
    'コメント文字(; # ' $ % &)で始まる行は読み飛ばす
    'INIファイル指定が正常でない場合には "" を返す
    'KeyWord行やCategoeyWordが見つからない場合も無条件に "" を返す
    '見つかっても右辺値の左端にあるスペースは詰める
    '引数:
    'FilePath：ファイルパス
    'KeyWord：キーワード
    'CategoryWord：カテゴリ
    Private Function Get_INI_String_2(ByVal FilePath As String, ByVal KeyWord As String, ByVal CategoryWord As String)
        Dim Current_Location As Integer
        Dim inbuf As String
        Dim FirstChar As String
        Dim Current_Start As Integer
        Dim Str_Location As Integer
        Dim Str_Length As Integer
        Dim Ret_Str As String

        ' Ret_Str stays "" unless a matching key with a non-empty value is found.
        Ret_Str = ""
        FirstChar = ""

        'ファイルの存在をチェックする
        If My.Computer.FileSystem.FileExists(FilePath) = False Then
            '存在しない
            Get_INI_String_2 = ""
            Exit Function
        End If

        'INIファイルの読込み
        Current_Location = 0
        ' Code page 932 matches the writer in EndAfterOK.
        Dim reader As New System.IO.StreamReader(FilePath, System.Text.Encoding.GetEncoding(932))
        While reader.EndOfStream = False
            inbuf = reader.ReadLine()

            FirstChar = Mid(inbuf, 1, 1)
            ' An empty line yields FirstChar "", so it is not treated as a comment and falls
            ' through harmlessly.
            If FirstChar = ";" Or FirstChar = "#" Or FirstChar = "'" Or FirstChar = "$" Or FirstChar = "%" Or FirstChar = "&" Then
                '　　コメント行は処理なし
            Else
                '　　指定されたカテゴリの始まりか？
                If InStr(inbuf, "[") = 1 Then
                    ' Current_Location 0 means the wanted category is not yet found, 1 means
                    ' inside it; the next "[" header after entering ends the search.
                    If Current_Location = 0 Then
                        ' The name must start at position 2 and its length must equal the "]"
                        ' position minus 2. For "[CodeInfo]", "]" is at 10, and 10 - 2 = 8 =
                        ' Len("CodeInfo"), whereas "[CodeInfoX]" fails.
                        If InStr(inbuf, CategoryWord) = 2 Then
                            If Len(CategoryWord) = InStr(inbuf, "]") - 2 Then
                                Current_Location = 1
                            End If
                        End If
                    ElseIf Current_Location = 1 Then
                        '指定されたカテゴリの最後です
                        GoTo EndOfSearch
                    End If
                Else
                    '　　指定されたカテゴリ内の行でキーワードを含んでいればその右辺値を得る
                    If Current_Location = 1 Then
                        ' The key must begin the line; the later length check rejects longer keys
                        ' that merely start with it.
                        If InStr(inbuf, KeyWord) = 1 Then

                            Current_Start = InStr(inbuf, "=")
                            If Current_Start <> 0 Then
                                Str_Location = 1
                                ' Steps back over spaces before "=". For "Code =ANSI", "=" is at
                                ' 6, the space at 5 is skipped, Str_Location ends at 2, and 6 - 2
                                ' = 4 equals Len("Code"), so the key matches.
                                While 1 <= Current_Start - Str_Location
                                    If Mid(inbuf, Current_Start - Str_Location, 1) = " " Then
                                        Str_Location = Str_Location + 1
                                    Else
                                        Exit While
                                    End If
                                End While

                                If Len(KeyWord) = Current_Start - Str_Location Then
                                    Str_Length = Len(inbuf)
                                    Str_Location = 1
                                    ' Skips spaces after "=" so the returned value has no leading
                                    ' blanks.
                                    While (Current_Start + Str_Location) <= Str_Length
                                        If Mid(inbuf, Current_Start + Str_Location, 1) = " " Then
                                            Str_Location = Str_Location + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' For "Code= ANSI", the length is 10, "=" is at 5,
                                    ' Str_Location ends at 2, so 10 - 5 - 2 + 1 = 4 and Mid from 7
                                    ' gives "ANSI".
                                    Str_Length = Str_Length - Current_Start - Str_Location + 1

                                    ' A key with nothing after "=" ends the search and returns "".
                                    If Str_Length <= 0 Then GoTo EndOfSearch
                                    Ret_Str = Mid(inbuf, Current_Start + Str_Location, Str_Length)

                                    ' The first matching key in the category wins; later
                                    ' duplicates are never read.
                                    GoTo EndOfSearch
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End While
EndOfSearch:
        reader.Close()
        Get_INI_String_2 = Ret_Str
    End Function

    ''' <summary>
    ''' Rebuilds the list with only "全て" and fills the combo text with it when that text is empty,
    ''' so the combo never shows blank.
    ''' </summary>
    Private Sub InitSection()
        CBSection.Items.Clear()
        CBSection.Items.Add(TotalSection)

        If CBSection.Text = "" Then
            CBSection.Text = TotalSection
        End If

    End Sub

    ''' <summary>
    ''' Maps a missing or empty saved section to "全て"; any other value is returned unchanged, even
    ''' if it is not in the list.
    ''' </summary>
    Private Function SetDefaultSection(ByVal SectionName As String) As String

        If String.IsNullOrEmpty(SectionName) Then
            Return TotalSection
        End If

        Return SectionName

    End Function

End Class
