' Helpers for the box layout program. They handle errors by logging, then either stopping or
' asking the user whether to go on. They quote and unquote text for command lines and restore real
' box sizes from -1 markers. They launch make_lbox_para.exe, store page lengths scaled by G_Unit
' and link text boxes into chains inside G_BoxLayTb. Most functions run under On Error Resume Next
' and end with F_QuitIfError, so any error left over stops the program. F_ClearChainOrder must run
' before F_MakeChainInfo, because chaining treats a negative parent or child entry as free and any
' value of 0 or more as taken.
Partial Module Module1

    'B枠のチェーン順序(Chain)

    Private G_ExeFolder, WshShell As Object
    Private A_ParaData As Object

    '**************************************************************************************
    Function F_QuitIfError(A_ErrorPlace) As Object
        Dim G_ErrorNum As Object
        G_ErrorNum = 0

        ' Only a positive Err.Number ends the program. It must be called before anything clears
        ' Err, because it reads the error state the caller left behind. When it returns, the
        ' result is always 0.
        If Err.Number > 0 Then
            F_msg_quit("The unknown event occured after (" & A_ErrorPlace & "). Num.=" & CStr(Err.Number) & ":" & Err.Description)
        End If

        F_QuitIfError = G_ErrorNum
    End Function
    '**************************************************************************************
    Function F_Alert(A_ErrorMsg) As Object
        Dim G_ErrorNum As Object
        Dim A_Msgtext, G_Title As Object
        G_ErrorNum = 0

        ' The log line gets the current Err number and text even when no error is set, in which
        ' case it shows Num.=0.
        F_LogOut(A_ErrorMsg & vbCrLf & "Num.=" & CStr(Err.Number) & ":" & Err.Description)
        A_Msgtext = vbCrLf & A_ErrorMsg & vbCrLf & vbCrLf & "この値を無視して、次をチェックしますか？"
        ' Cancel ends the program with code 101. OK clears Err, so the caller carries on with the
        ' next value.
        If F_MsgBox(A_Msgtext, vbOKCancel, "MC-Smart Box Layout") = vbCancel Then
            F_LogOut("継続をキャンセル")
            F_Quit(101)
        End If
        Err.Clear()
        F_Alert = G_ErrorNum
    End Function

    '**************************************************************************************
    Function F_ReplaceSpace(A_Text, A_Replace)
        '0.06 "タグ内の空白を置換する（２重引用符対応）　文字数を変えても大丈夫な方法
        On Error Resume Next
        Err.Clear()
        Dim A_srch, A_endsrch As Integer
        Dim A_temptext, G_text As Object
        Dim A_ptr As Integer
        A_ptr = 1
        A_endsrch = 2
        G_text = A_Text
        ' Each pass finds the next pair of double quotes and replaces the spaces between them. An
        ' unmatched opening quote ends the loop and leaves the rest of the text as it was. Example
        ' with "_": a "b c" d becomes a "b_c" d.
        Do
            A_srch = InStr(A_ptr, G_text, Chr(34))
            If A_srch = 0 Then
                Exit Do
            End If
            '２つめの２重引用符を探す
            A_endsrch = InStr(A_srch + 1, G_text, Chr(34))
            If A_endsrch = 0 Then
                Exit Do
            End If
            A_temptext = Mid(G_text, A_srch + 1, A_endsrch - A_srch - 1)
            A_temptext = Replace(A_temptext, " ", A_Replace)
            G_text = Left(G_text, A_srch) & A_temptext & Mid(G_text, A_endsrch + 0)
            ' The pointer is worked out from the new inner length, so a replacement of any length
            ' still lands just past the closing quote. In the example: 3 + 3 + 2 = 8.
            A_ptr = A_srch + Len(A_temptext) + 2
        Loop
        F_ReplaceSpace = G_text
        A_temptext = F_QuitIfError("F_ReplaceSpace")
    End Function
    '**************************************************************************************
    Function F_EncWquot(A_Text) As Object
        ' Only text containing a space is quoted, so a path can be passed as one command-line
        ' argument. A trailing backslash is doubled so that it does not escape the closing quote.
        If InStr(A_Text, " ") > 0 Then
            F_EncWquot = Chr(34) & A_Text & IIf(Right(A_Text, 1) = "\", "\", "") & Chr(34) '文字列全体が引用符で括られている物を返す
        Else
            F_EncWquot = A_Text
        End If
    End Function
    '**************************************************************************************
    Function F_DelWquot(A_Text) As Object
        '２重引用符でタグが括られているかどうか調べ引用符を取る
        If Left(A_Text, 1) = Chr(34) And Right(A_Text, 1) = Chr(34) Then
            ' Quotes are removed only when the text both starts and ends with one. Quotes inside
            ' the text stay as they are.
            F_DelWquot = Mid(A_Text, 2, Len(A_Text) - 2) '引用符を取る
        Else
            F_DelWquot = A_Text
        End If

    End Function
    '**************************************************************************************
    Function F_Return2RealBoxSize(A_BoxLayTbCnt)
        On Error Resume Next
        Err.Clear()
        Dim A_KomaLayTbCnt
        Dim A_isBoxchange As Object
        ' The box row's CA_BoxKomaTNo column gives the row in G_KomaLayTb whose size is used.
        A_KomaLayTbCnt = G_BoxLayTb(CA_BoxKomaTNo, A_BoxLayTbCnt)
        A_isBoxchange = False

        'Boxサイズはコマサイズになっていて、小数点がある場合は大きくしてある
        If G_BoxLayTb(CA_BoxWidth, A_BoxLayTbCnt) = -1 Then 'A_hantenがあったら 
            G_BoxLayTb(CA_BoxWidth, A_BoxLayTbCnt) = G_KomaLayTb(CA_KmL_W, A_KomaLayTbCnt) + 5
            A_isBoxchange = True
        End If
        If G_BoxLayTb(CA_BoxHeight, A_BoxLayTbCnt) = -1 Then 'A_hantenがあったら 
            G_BoxLayTb(CA_BoxHeight, A_BoxLayTbCnt) = G_KomaLayTb(CA_KmL_H, A_KomaLayTbCnt) + 5
            A_isBoxchange = True
        End If

        ' This line only runs the error check. Callers get the flag from Return, which is True
        ' when either the width or the height was replaced.
        F_Return2RealBoxSize = F_QuitIfError("F_Return2RealBoxSize")
        Return A_isBoxchange
    End Function
    '**************************************************************************************
    Function F_Exec_MakePara(ByVal A_param_file, ByVal A_work_folder, ByVal A_log_file, ByVal A_Arg())
        On Error Resume Next
        Err.Clear()
        Dim A_ExecuteStr As Object
        Dim A_i As Object
        Dim A_RunResult As Object

        A_ExecuteStr = F_EncWquot(G_ExeFolder & "make_lbox_para.exe") & " "
        ' Only caller arguments that start with /vi, /ke or /cl are passed on; all others are
        ' dropped. /cl is also always added at the end.
        For A_i = 0 To A_Arg.Count - 1
            Select Case Left(A_Arg(A_i), 3)
                Case "/vi", "/ke", "/cl"
                    A_ExecuteStr = A_ExecuteStr & A_Arg(A_i) & " "
                Case Else
            End Select
        Next
        On Error Resume Next
        Err.Clear()
        A_ExecuteStr = A_ExecuteStr & F_EncWquot(A_param_file) & " /w:" & F_EncWquot(A_work_folder) & " /l:" & F_EncWquot(A_log_file) & " /cl"
        F_LogOut("★★ パラメータ作成の起動 ★★")
        F_LogOut("ExecuteStr = " & A_ExecuteStr)
        ' Window style 0 hides the window, and True waits for the program to finish, so
        ' A_RunResult is its exit code.
        A_RunResult = WshShell.Run(A_ExecuteStr, 0, True)
        ' If the launch fails, the result is "". If the exit code is 100, the result is the
        ' parameter file name with its last three characters replaced by bxp, for example job.txt
        ' becomes job.bxp. Any other exit code ends the program with that code.
        If Err.Number <> 0 Then
            F_LogOut("パラメータ作成の起動エラー" & "　エラー番号 " & CStr(Err.Number) & " " & Err.Description)
            F_Exec_MakePara = ""
        ElseIf A_RunResult = 100 Then
            F_Exec_MakePara = Left(A_param_file, Len(A_param_file) - 3) & "bxp"
        Else
            F_LogOut("「make_lbox_para.vbs」からのエラーリターン")
            F_Quit(A_RunResult)
        End If
        F_LogOut("★★ パラメータ作成の完了 ★★")
        F_QuitIfError("F_Exec_MakePara")
    End Function
    '**************************************************************************************
    Function F_UpdateLenPageInfo(A_PgItem, A_PageInfoTblNo, A_ParaData)
        On Error Resume Next
        Err.Clear()

        ' The variable is a String, so numbers assigned to it are held as text and turned back
        ' into numbers by the later arithmetic.
        Dim G_LenPageInfo As String
        G_LenPageInfo = A_ParaData
        ' A null or Nothing attribute counts as 0, so the page entry is set to 0.
        If IsDBNull(G_LenPageInfo) Then
            G_LenPageInfo = 0
        ElseIf IsNothing(G_LenPageInfo) Then
            G_LenPageInfo = 0
        Else
            '数字を１つ含むかどうか判定
            If Not IsNumeric(G_LenPageInfo) Then
                If G_LenPageInfo = "" Then
                    G_LenPageInfo = 0
                Else
                    '数字を１つ含まない場合は計算式と見なしてチェックする。
                    G_LenPageInfo = myEval(G_LenPageInfo)
                    If Not IsNumeric(G_LenPageInfo) Or IsNothing(G_LenPageInfo) Or Err.Number > 0 Then
                        ' While a tag line is being read (G_LineNo > 0), a bad formula is shown to
                        ' the user and the value becomes "", so G_PageInfo is not written.
                        ' Otherwise the bad value silently counts as 0.
                        If G_LineNo > 0 Then
                            F_Alert("頁情報に無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf & G_TagTextFile & vbCrLf & "行番号=" & G_LineNo & vbCrLf & "属性値=" & A_ParaData)
                            G_LenPageInfo = ""
                        Else
                            G_LenPageInfo = 0
                        End If
                        Err.Clear()
                    Else
                        '計算式による問題なら問題ない
                    End If
                End If
            End If
        End If

        If G_LenPageInfo = 0 Then
            '文字が含まれていない場合は0固定とする
            G_PageInfo(A_PgItem, A_PageInfoTblNo) = 0
        Else
            If IsNumeric(G_LenPageInfo) Then
                ' Int rounds down after scaling. For example, 1.234 with a G_Unit of 10 gives 12.
                G_PageInfo(A_PgItem, A_PageInfoTblNo) = Int(G_LenPageInfo * G_Unit)
            Else
                If G_LenPageInfo = "" Then
                Else
                    '数値に変換
                    G_PageInfo(A_PgItem, A_PageInfoTblNo) = Int(G_LenPageInfo * G_Unit)
                End If
            End If
        End If

    End Function
    '**************************************************************************************

    Function F_ClearChainOrder()
        On Error Resume Next
        Err.Clear()
        Dim G_BoxCnt, A_MaxELem, A_j, A_ChainedBoxItem, A_RegBoxNum As Object
        ' Rows start at index 1. -1 in the parent (Mum) and child (Kid) columns means the box is
        ' not linked.
        For A_j = 1 To UBound(G_BoxLayTb, 2)
            G_BoxLayTb(CA_BoxMumNo, A_j) = -1
            G_BoxLayTb(CA_BoxKidNo, A_j) = -1
        Next
        F_QuitIfError("F_ClearChainOrder")
    End Function

    '**************************************************************************************
    Function F_MakeChainInfo()
        '0.06 BoxのリンクコマンドからBox順序関係テーブルを作る
        On Error Resume Next
        Err.Clear()
        Dim A_BoxName, A_Ctrl, A_CtrFnc, G_BoxCnt, A_j, A_Node1, A_CallBoxCnt, A_MaxELem As Object, A_RegBoxNum As Integer
        Dim A_FndBoxCnt, A_Kai, A_Mae, A_BoxCnt As Object
        ' This pass reads CA_BoxChain as "+n" or "-n": link to the nth text box after (+) or
        ' before (-) this row. Example: row 3 holds "+2", row 4 is not a text box, and rows 5 and
        ' 6 are. Row 6's parent then becomes 3, and row 3's child becomes 6.
        For A_RegBoxNum = 1 To UBound(G_BoxLayTb, 2)
            A_BoxName = G_BoxLayTb(CA_BoxChain, A_RegBoxNum) 'チェーン順序
            A_Ctrl = 0
            A_CtrFnc = 0
            If Len(A_BoxName) >= 2 Then
                ' If the part after the sign is not a number, or is 0, A_CtrFnc stays 0 and the
                ' row is skipped.
                If IsNumeric(Mid(A_BoxName, 2)) Then
                    A_CtrFnc = CInt(Mid(A_BoxName, 2)) '制御するBox番号
                End If
                If StrComp(Left(A_BoxName, 1), "+") = 0 Then
                    A_Ctrl = 1 '正順に探す場合非０
                ElseIf StrComp(Left(A_BoxName, 1), "-") = 0 Then
                    A_Ctrl = -1 '逆順に探す場合非０
                End If
            End If
            If A_Ctrl = 0 Or A_CtrFnc = 0 Then
                '指定がない場合はスキップ(次へ）
            Else
                A_Mae = A_RegBoxNum
                Do
                    A_Mae = A_Mae + A_Ctrl
                    ' Running past either end of the table before n text boxes are counted leaves
                    ' the row unlinked.
                    If A_Mae < 1 Or A_Mae > UBound(G_BoxLayTb, 2) Then
                        Exit Do
                    Else
                        If G_BoxLayTb(CA_FigType, A_Mae) = "テキスト" Then
                            A_CtrFnc = A_CtrFnc - 1
                            If A_CtrFnc = 0 Then
                                ' A target that already has a parent, or a source that already has
                                ' a child, stops with an error instead of linking twice.
                                If G_BoxLayTb(CA_BoxMumNo, A_Mae) >= 0 Then
                                    F_msg_quit("相対指定のチェーン「先」エラー（予約済み）" & vbCrLf & vbCrLf & "コマンド（チェーン先Box名=" & A_BoxName & "）" & vbCrLf & _
                                               "現Box名（" & G_BoxLayTb(CA_BoxName, A_RegBoxNum))
                                Else
                                    G_BoxLayTb(CA_BoxMumNo, A_Mae) = A_RegBoxNum
                                End If
                                If G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) >= 0 Then
                                    F_msg_quit("相対指定のチェーン「元」エラー（２回指定）" & vbCrLf & vbCrLf & "コマンド（チェーン先Box名=" & A_BoxName & "）" & vbCrLf & _
                                               "現Box名（" & G_BoxLayTb(CA_BoxName, A_RegBoxNum))
                                    Exit Do
                                Else
                                    G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) = A_Mae
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                Loop
            End If
        Next

        '++対応で追加したところ。２回目の計算では無理でも一度計算されている事があるので逆検索でも行う
        For A_RegBoxNum = 1 To UBound(G_BoxLayTb, 2)
            A_BoxName = G_BoxLayTb(CA_BoxChain, A_RegBoxNum) 'チェーン順序
            If Len(A_BoxName) > 0 Then
                For A_Mae = A_RegBoxNum + 1 To UBound(G_BoxLayTb, 2)
                    If G_BoxLayTb(CA_FigType, A_Mae) = "テキスト" Then
                        If G_BoxLayTb(CA_BoxName, A_Mae) = A_BoxName Then
                            If G_BoxLayTb(CA_BoxMumNo, A_Mae) < 0 And G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) < 0 Then
                                G_BoxLayTb(CA_BoxMumNo, A_Mae) = A_RegBoxNum
                                G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) = A_Mae
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next A_Mae
                ' A_Mae is past the last row only when the forward loop finished without a match.
                ' Only then does the backward search run.
                If A_Mae > UBound(G_BoxLayTb, 2) Then
                    For A_Mae = A_RegBoxNum - 1 To 1 Step -1
                        If G_BoxLayTb(CA_FigType, A_Mae) = "テキスト" Then
                            If G_BoxLayTb(CA_BoxName, A_Mae) = A_BoxName Then
                                If G_BoxLayTb(CA_BoxMumNo, A_Mae) < 0 And G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) < 0 Then
                                    G_BoxLayTb(CA_BoxMumNo, A_Mae) = A_RegBoxNum
                                    G_BoxLayTb(CA_BoxKidNo, A_RegBoxNum) = A_Mae
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If
                        End If
                    Next A_Mae
                End If
            End If
        Next A_RegBoxNum

        F_QuitIfError("F_MakeChainInfo")
    End Function


End Module
