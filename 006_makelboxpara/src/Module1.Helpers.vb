' Reads the key=value lines that follow a [Source] header in earlier text, reads a file's name,
' modified date, size and type through the FileSystemObject in G_fso, quotes text that has spaces,
' computes the box around a rotated rectangle, reads INI values and looks up an install root from
' an INI file or the registry. Both source readers return four-slot arrays that start at -1, so a
' slot still at -1 was not found. Several routines run under On Error Resume Next and then call
' F_QuitIfError, which reads the current Err state, so that call must come before anything clears
' Err. G_alert decides whether F_MsgBox shows a message or only logs it through F_LogOut.
Option Explicit On

Partial Module Module1

    ''' <summary>
    ''' Must already hold a FileSystemObject-like object when F_GetThisSource runs, because that
    ''' function calls its GetFile without creating one.
    ''' </summary>
    Dim G_fso As Object
    ''' <summary>
    ''' Compared with True in F_MsgBox; any other value makes F_MsgBox log the message and act as if
    ''' OK were pressed.
    ''' </summary>
    Dim G_alert As Object

    ''' <summary>
    ''' Splits the text on CRLF and reads every line after the first exact "[Source]" line as
    ''' key=value, even past later section headers, so the last duplicate key wins.
    ''' </summary>
    Function F_GetLastSource( _
           ByVal A_LastPara As Object _
        ) As Object
        Dim A_Parms() As Object

        Dim v_a
        Dim v_FlagBuild As Object = False
        Dim v_key() As String
        Dim v_para() As String
        Dim v_keyname As String

        ' Sized to C_Ver, so the other three index constants must be no larger than C_Ver; every
        ' slot starts at -1 to mark a key not seen.
        ReDim A_Parms(C_Ver)
        A_Parms(C_FileName) = -1
        A_Parms(C_CreatedDate) = -1
        A_Parms(C_FileSize) = -1
        A_Parms(C_Ver) = -1
        v_para = Split(A_LastPara, vbCrLf)
        For v_a = 0 To UBound(v_para)
            If v_para(v_a) = "[Source]" Then
                v_FlagBuild = True
            ElseIf v_FlagBuild = True Then
                v_key = Split(v_para(0 + v_a), "=")
                ' For example, "BXP_Ver=3" splits into two parts and is kept, while "a=b=c" gives
                ' three parts and is ignored, so a value containing "=" is never stored.
                If UBound(v_key) = 1 Then
                    v_keyname = v_key(0)
                    If v_keyname = "BXP_Ver" Then
                        A_Parms(C_Ver) = v_key(1)
                    ElseIf v_keyname = "ファイル" Then
                        A_Parms(C_FileName) = v_key(1)
                    ElseIf v_keyname = "作成日" Then
                        A_Parms(C_CreatedDate) = v_key(1)
                    ElseIf v_keyname = "サイズ" Then
                        A_Parms(C_FileSize) = v_key(1)
                    End If
                End If
            End If
        Next

        F_GetLastSource = A_Parms
    End Function


    ''' <summary>
    ''' Returns the file's name, last modified date, size and type in slots 0 to 3, or -1 in all
    ''' four when GetFile fails.
    ''' </summary>
    Function F_GetThisSource( _
           ByVal A_b2file As Object _
        ) As Object
        Dim v_FoundFile As Object
        Dim A_Parms() As Object
        ReDim A_Parms(3)
        A_Parms(0) = -1
        A_Parms(1) = -1
        A_Parms(2) = -1
        A_Parms(3) = -1

        On Error Resume Next
        Err.Clear()
        ' A missing or unreadable path leaves Err set, so the slots stay -1 and F_QuitIfError
        ' below reports the error with the path.
        v_FoundFile = G_fso.GetFile(A_b2file)
        If Err.Number = 0 Then
            A_Parms(0) = v_FoundFile.Name
            A_Parms(1) = v_FoundFile.DateLastModified
            A_Parms(2) = v_FoundFile.size
            A_Parms(3) = v_FoundFile.type
            F_LogOut("Type of """ & A_b2file & """ = """ & A_Parms(3) & """")
        End If
        F_GetThisSource = A_Parms

        F_QuitIfError("F_GetThisSource" & vbCrLf & vbCrLf & A_b2file)
    End Function


    ''' <summary>
    ''' Wraps the text in double quotes only when it contains a space; for example, a b becomes "a
    ''' b" while ab comes back unchanged, and quotes already inside are not doubled.
    ''' </summary>
    Function F_EncWquot( _
              ByVal A_Text As Object _
           ) As Object
        '文字リテラルが必要な場合は二重引用符で作る。
        'get_f_value_from_piof(2;2;"ルックアップA")
        '<2;2;"ルックアップA">
        If InStr(A_Text, " ") > 0 Then
            F_EncWquot = """" & A_Text & """"
        Else
            F_EncWquot = A_Text
        End If
    End Function

    ''' <summary>
    ''' Returns x, y, width and height of the axis-aligned box around an a_w by a_h rectangle turned
    ''' by a_deg degrees, with the box kept on the same centre.
    ''' </summary>
    Function F_NewRectangle_Rotatated( _
           ByVal a_x As Object _
         , ByVal a_y As Object _
         , ByVal a_w As Object _
         , ByVal a_h As Object _
         , ByVal a_deg As Object _
       ) As Object
        On Error Resume Next
        Err.Clear()

        Dim results(3)
        Dim pi, Cos, Sin As Object
        Dim To_RadianDegree As Object

        Dim w, h As Object

        Dim wc As Object
        Dim hc As Object
        Dim x1 As Object
        Dim y1 As Object

        'input
        pi = Math.PI
        To_RadianDegree = -1 * pi / 180
        ' Degrees become radians by multiplying by pi/180.
        Cos = Math.Cos(a_deg * pi / 180)
        Sin = Math.Sin(a_deg * pi / 180)

        w = a_w
        h = a_h
        ' For example, w=100 and h=50 at 90 degrees give cos near 0 and sin 1, so wc=50 and
        ' hc=100; at 45 degrees a 10 by 10 square grows to about 14.14 each way.
        wc = Math.Abs(Cos * a_w) + Math.Abs(Sin * a_h)
        hc = Math.Abs(Cos * a_h) + Math.Abs(Sin * a_w)
        ' Shifts the origin by half the size change; in the example, x1 = x-25 and y1 = y+25.
        x1 = a_x - (a_w - wc) / 2
        y1 = a_y - (a_h - hc) / 2

        'Case1 
        'この場合は基点が左上となっている角度であり、角度を変えたときに
        'オブジェクトの左上が移動するが、左下（たて狭い横長）を基点に
        'するときはこの逆になる。
        If wc < 0 Then
            ' wc and hc are sums of absolute values, so this no longer changes them.
            wc = 0 - wc
        End If
        If hc < 0 Then
            hc = 0 - hc
        End If
        '設定値出口：
        results(0) = x1
        results(1) = y1
        results(2) = wc
        results(3) = hc

        F_NewRectangle_Rotatated = results
        ' Runs after the result is set, so any math error raised under Resume Next is reported
        ' instead of passing unnoticed.
        F_QuitIfError("F_NewRectangle_Rotatated")
    End Function

    ''' <summary>
    ''' Reads only the caller's Err state and, when Err.Number is positive, hands the place, number
    ''' and description to F_msg_quit. The flag is never changed, so the return value is False.
    ''' </summary>
    Function F_QuitIfError( _
           ByVal A_ErrorPlace As Object _
        ) As Object
        Dim TerminteFlag As Object = False
        If Err.Number > 0 Then
            F_msg_quit( _
                      "The unexpected event occured in " & vbCrLf _
                    & A_ErrorPlace & vbCrLf _
                    & vbCrLf _
                    & "Event:(" & Err.Number & ")" & Err.Description _
                  )
        End If
        F_QuitIfError = TerminteFlag
    End Function

    Function F_MsgBox( _
           ByVal A_Msg As Object _
         , ByVal A_Button As Object _
         , ByVal A_Title As Object _
       ) As Object
        ' With alerts off the message is logged and Ok is returned, so callers that branch on the
        ' answer take the OK path without user input.
        If G_alert = True Then
            F_MsgBox = MsgBox(A_Msg, A_Button, A_Title)
        Else
            '表示しない場合はdefault=okを選択したものとする。
            F_LogOut("アラート非表示（" & A_Msg & "）")
            F_MsgBox = MsgBoxResult.Ok
        End If
    End Function

    ''' <summary>
    ''' Returns the install root read from key apl in section [PATH] of an INI file in the
    ''' SYSTEMROOT folder, or from the registry when that gives nothing, logging which source was
    ''' used. It stays empty if neither yields a value.
    ''' </summary>
    Function Get_Morisawa_Path()
        '2017/3/22 10:10 能力-[.mon全般].作成.jrold.vbs を参考にした


        'JTrimをコマンドラインから起動する場合、レジストリキーは以下のとおり
        'HKEY_LOCAL_MACHINE\SOFTWARE\MORISAWA\Shared\RootPath
        'HKEY_LOCAL_MACHINE\SOFTWARE\MORISAWA\Shared\Apl\"JTrim"
        'C:\Program Files\MORISAWA\Shared\jTrim.exe
        'と言う様なことを言っていた件
        'システム環境変数を読んでいるようである

        Dim str_APLPath As String
        Dim object_shell
        Dim objectSystemEnv

        Dim WRootPath As String

        On Error Resume Next
        str_APLPath = ""

        object_shell = CreateObject("WScript.Shell")

        objectSystemEnv = System.Environment.GetEnvironmentVariable("Process")

        WRootPath = System.Environment.GetEnvironmentVariable("SYSTEMROOT")

        If WRootPath = "" Then
            objectSystemEnv = Nothing
            objectSystemEnv = System.Environment.GetEnvironmentVariable("System")
            WRootPath = System.Environment.GetEnvironmentVariable("SYSTEMROOT")
        End If

        If WRootPath <> "" Then
            str_APLPath = Get_INI_String_2(WRootPath & "\morisawa.ini", "apl", "PATH")
            F_LogOut("morisawa.iniから取得したMorisawaPath = " & str_APLPath)
        End If

        ' Tries the native registry key first and then the Wow6432Node copy that 32-bit programs
        ' use on 64-bit Windows.
        If str_APLPath = "" Then
            Err.Clear()
            str_APLPath = CreateObject("WScript.Shell").RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\MORISAWA\Shared\RootPath")
            If Err.Number <> 0 Then
                Err.Clear()
                str_APLPath = CreateObject("WScript.Shell").RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\MORISAWA\Shared\RootPath")
            End If
            F_LogOut("レジストリから取得したMorisawaPath = " & str_APLPath)
        End If

        Get_Morisawa_Path = str_APLPath

        '環境変数も凝りだしたが、
        '発端-codes-b2-123.bxpl.bxs.vbs＆c_bat.少数の.vbs-xx.bxs
        ' .mon全般.作成.jrold.vbsが答え
    End Function

    ''' <summary>
    ''' Returns the value of KeyWord inside section [CategoryWord], or an empty string when the
    ''' file, section or key is missing. The key comes before the section in the argument order.
    ''' </summary>
    Function Get_INI_String_2( _
           ByVal FilePath As Object _
         , ByVal KeyWord As Object _
         , ByVal CategoryWord As Object _
       ) As Object
        Dim object_FSO
        Dim objectTxtStream
        Dim Fetched_2
        Dim flg_insec_2
        Dim c1_2
        Dim strLine_2
        Dim i_2
        Dim k_2
        Dim j_2

        If CheckFileExists(FilePath) = False Then
            Get_INI_String_2 = ""
            Exit Function
        End If

        Fetched_2 = ""
        flg_insec_2 = 0
        object_FSO = CreateObject("Scripting.FileSystemObject")

        If Err.Number = 0 Then
            objectTxtStream = object_FSO.OpenTextFile(FilePath)
            If Err.Number = 0 Then
                Do Until objectTxtStream.AtEndOfStream = True
                    strLine_2 = objectTxtStream.ReadLine
                    ' Lines whose first character is ; # ' $ % or & count as comments and are
                    ' skipped.
                    c1_2 = Left(strLine_2, 1)

                    'コメントはパスする
                    If (c1_2 = ";") Or (c1_2 = "#") Or (c1_2 = "'") Or (c1_2 = "$") Or (c1_2 = "%") Or (c1_2 = "&") Then
                        '-コメント。
                        '-'& c1_2 & 'で始まっている

                    Else
                        ' A section line must start with "[" and have CategoryWord directly after
                        ' it, ending right before "]". For example, in "[PATH]" the "]" is at 6,
                        ' and 6-2=4 equals Len("PATH"). Once inside the section, the next line
                        ' starting with "[" ends the search.
                        If InStr(strLine_2, "[") = 1 Then
                            '-'['からだ
                            If flg_insec_2 = 0 Then
                                '-セクション未発見につき、
                                If InStr(strLine_2, CategoryWord) = 2 Then
                                    '-つかまえたのは"["
                                    If Len(CategoryWord) = InStr(strLine_2, "]") - 2 Then
                                        '-"]"の手前までの文字数とcategoryの文字数が一致している。
                                        flg_insec_2 = 1
                                    End If
                                End If
                            ElseIf flg_insec_2 = 1 Then
                                Exit Do
                            End If

                        Else
                            If flg_insec_2 = 1 Then
                                ' A key line must start with KeyWord. Spaces before "=" are
                                ' skipped backwards so the key length can be checked exactly,
                                ' which stops "aplx=" from matching "apl".
                                If InStr(strLine_2, KeyWord) = 1 Then
                                    i_2 = InStr(strLine_2, "=")
                                    If i_2 <> 0 Then
                                        '-keywordの外にあるイコールにつかまった。
                                        k_2 = 1
                                        Do While (i_2 - k_2) >= 1
                                            If Mid(strLine_2, i_2 - k_2, 1) = " " Then
                                                k_2 = k_2 + 1
                                            Else
                                                Exit Do
                                            End If
                                        Loop
                                        ' For example, in "apl = C:\x" the "=" is at 5 and the
                                        ' space at 4 is skipped, so k_2=2 and 5-2=3 equals
                                        ' Len("apl").
                                        If Len(KeyWord) = i_2 - k_2 Then
                                            j_2 = Len(strLine_2)
                                            k_2 = 1
                                            Do While (i_2 + k_2) <= j_2
                                                If Mid(strLine_2, i_2 + k_2, 1) = " " Then
                                                    k_2 = k_2 + 1
                                                Else
                                                    Exit Do
                                                End If
                                            Loop
                                            ' Skips spaces after "=" and keeps the rest, trailing
                                            ' spaces included. In the example k_2 becomes 2 and
                                            ' j_2=10-5-2+1=4, so Mid from 7 gives "C:\x". An empty
                                            ' value leaves the result empty.
                                            j_2 = j_2 - i_2 - k_2 + 1
                                            If 0 < j_2 Then
                                                Fetched_2 = Mid(strLine_2, i_2 + k_2, j_2)
                                            End If
                                            ' Stops at the first matching key in the section, so
                                            ' later duplicates are ignored.
                                            Exit Do 'KeyWordは入っている。
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop
                Call objectTxtStream.Close()

            Else
                MsgBox("ファイルオープンエラー: " & Err.Description)
            End If
        Else
            MsgBox("エラー: " & Err.Description)
        End If

        'Release
        objectTxtStream = Nothing
        object_FSO = Nothing

        Get_INI_String_2 = Fetched_2
    End Function

    ''' <summary>
    ''' Returns True or False from FileExists using a new FileSystemObject on each call, apart from
    ''' G_fso.
    ''' </summary>
    Function CheckFileExists( _
           ByVal FilePath As Object _
         ) As Object
        Dim fso
        fso = CreateObject("Scripting.FileSystemObject")
        If fso.FileExists(FilePath) = True Then
            CheckFileExists = True
        Else
            CheckFileExists = False
        End If
        fso = Nothing
    End Function
End Module
