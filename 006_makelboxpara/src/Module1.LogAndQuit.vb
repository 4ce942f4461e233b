' Provides logging, abnormal termination and key lookup in a settings file, sharing the path
' fields and G_fso. F_msg_quit logs a message, shows it, then ends through F_Quit with code 101.
' F_Quit logs the code, writes it to the return-value file, makes G_appMCB2 visible and ends the
' process. GetRealData scans "key=value" lines and aborts through F_msg_quit if the file cannot be
' opened.
Partial Module Module1

    ''' <summary>
    ''' An empty path makes F_LogOut write nothing.
    ''' </summary>
    Dim G_log_file
    Dim G_return_value_file
    Dim G_CreateS_file

    Function F_msg_quit(ByVal arg_msg)
        Call F_LogOut("MBP:MC-SmartコントロールVBS　中断メッセージ")
        Call F_LogOut("◆◆ " & arg_msg & " ◆◆")
        F_msg_quit = F_MsgBox(vbCrLf & arg_msg & vbCrLf, vbOKOnly, _
         "MBP:MC-SmartコントロールVBS　中断メッセージ")
        ' F_Quit ends the process, so callers never receive the message box result.
        Call F_Quit(101)
    End Function

    Function F_LogOut(ByVal message)
        On Error Resume Next
        F_LogOut = 0
        Call Err.Clear()

        Dim textfile
        Dim message_out
        Dim caption
        On Error Resume Next
        Call Err.Clear()
        ' Write failures are suppressed and shown in a message box instead, so logging never
        ' raises.
        If G_log_file <> "" Then
            ' True creates a missing file.
            textfile = G_fso.OpenTextFile(G_log_file, ForAppending, True, C_Unicode)
            If Err.Number = 0 Then
                ' Each entry is prefixed with the current date and time and the "(MakeBXP)-> "
                ' tag.
                message_out = Now & " " & "(MakeBXP)-> " & message
                Call textfile.WriteLine(message_out)
                Call textfile.Close()
            Else
                caption = "MBP:ログファイル出力エラー"
                message_out = "ログファイル（" & G_log_file & "）に書き込みできません。" & vbCrLf
                message_out = message_out & "ログ内容＝" & message
                Call F_MsgBox(message_out, vbOKOnly, caption)
            End If
        End If
        Call Err.Clear()
    End Function

    Function F_Quit(ByVal return_value)
        On Error Resume Next
        F_Quit = 0
        Call F_LogOut("Quit with return_value = " & return_value & vbCrLf)

        Dim textfile
        If G_return_value_file <> "" Then
            ' Writing overwrites the file, so only the last return code remains.
            textfile = G_fso.OpenTextFile(G_return_value_file, ForWriting, True, C_Unicode)
            Call textfile.WriteLine(return_value)
            Call textfile.Close()
        End If
        ' Only an object reference is made visible and released, so the driven application stays
        ' open for the user.
        If IsReference(G_appMCB2) Then
            G_appMCB2.Visible = True
            G_appMCB2 = Nothing
        End If
        ' Ends at once with return_value as the exit code; no caller code after F_Quit runs.
        Call Environment.Exit(return_value)
    End Function

    '----------------------------------------------
    '---------------作成ファイル読込み-------------
    '----------------------------------------------
    Function GetRealData(Key_word)
        GetRealData = "not_found"
        On Error Resume Next
        Call Err.Clear()

        Dim txtFile
        Dim arrText() As String
        ' Reading with False does not create the file. An open failure aborts the program.
        txtFile = G_fso.OpenTextFile(G_CreateS_file, ForReading, False)
        If Err.Number = 0 Then
            Do While Not (txtFile.AtEndOfStream)
                ' Splitting on every "=" returns only the text between the first and second "=",
                ' e.g. "Size=10=x" gives "10".
                arrText = Split(txtFile.ReadLine, "=")
                ' Lines without "=" are skipped, and the first matching key wins.
                If UBound(arrText) >= 1 Then
                    If arrText(0) = Key_word Then
                        GetRealData = arrText(1)
                        Exit Do
                    End If
                End If
            Loop
            Call txtFile.Close()
            ' Numeric text becomes a Long, e.g. "42" gives 42, while "not_found" stays a string.
            If Not IsNothing(GetRealData) And IsNumeric(GetRealData) Then
                GetRealData = CLng(GetRealData)
            End If
        Else
            '未取得だったときの処置
            Call F_msg_quit("エラー番号 " & Err.Number & " (" & G_CreateS_file & ")" & _
             Err.Description)
        End If
    End Function

End Module
