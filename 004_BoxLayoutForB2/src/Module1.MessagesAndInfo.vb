' Shows the program's message boxes, writes the log and return-status files, and ends the process;
' it also grows and fills the global page, koma and box tables. Startup and abort messages log
' their text and then call F_Quit, which records the return value, shows the MC-Smart application
' again and exits. The F_ReDim functions add one row to a two-dimensional table and return its
' index; the F_Store functions write a key's value into a row that already exists. Routines that
' run under On Error Resume Next pass any pending error to F_QuitIfError with their own name.
Option Strict Off
Option Explicit On

Partial Module Module1

    ''' <summary>
    ''' Column numbers in the first dimension of G_BoxInfo. F_ReDimBoxInfo uses them together with
    ''' the CA_ column constants declared elsewhere.
    ''' </summary>
    Const CA_BoxAkiOutBottom As Integer = 18
    Const CA_BoxAkiOutLeft As Integer = 19
    Const CA_BoxAkiOutRight As Integer = 20

    Const CA_BoxTopLeftR As Integer = 21
    Const CA_BoxTopRightR As Integer = 22
    Const CA_BoxBottomRightR As Integer = 23
    Const CA_BoxBottomLeftR As Integer = 24

    Const CA_BoxFontName As Integer = 26
    Const CA_BoxSizeW As Integer = 27
    Const CA_BoxSizeH As Integer = 28
    Const CA_BoxCompDir As Integer = 29
    Const CA_BoxLineVal As Integer = 30
    Const CA_BoxTopMargin As Integer = 31
    Const CA_BoxBottomMargin As Integer = 32
    Const CA_BoxLeftMargin As Integer = 33
    Const CA_BoxRightMargin As Integer = 34
    Const CA_BoxDanNum As Integer = 35
    Const CA_BoxDanVal As Integer = 36
    Const CA_BoxKumiMode As Integer = 37
    Const CA_BoxOffsetW As Integer = 39
    Const CA_BoxOffsetH As Integer = 40
    Const CA_BoxRateW As Integer = 41
    Const CA_BoxRateH As Integer = 42

    Const CA_BoxRotateImage As Integer = 43
    Const CA_BoxFitW As Integer = 44
    Const CA_BoxFitH As Integer = 45
    Const CA_BoxFlipH As Integer = 46
    Const CA_BoxFlipV As Integer = 47
    Const CA_BoxFitCenter As Integer = 48
    Const CA_BoxJustH As Integer = 49
    Const CA_BoxJustV As Integer = 50
    Const CA_BoxSameRate As Integer = 51
    Const CA_BoxGazou As Integer = 52

    Const CA_BoxTopLeft As Integer = 53

    ''' <summary>
    ''' Shows the expected command line. The /i, /t, /s, /p and /o switches are required; the
    ''' bracketed /w, /l and /r switches are optional. It then logs the dialog title and quits with
    ''' status 101.
    ''' </summary>
    Public Sub S_MsgStartUp_Quit()
        Dim Ret
        Dim title
        Dim mes_body
        title = "MC-Smart用Box_Layoutソフト起動エラー"
        mes_body = "このソフトはMXPで作成したタグ付きテキストからコマの一括配置をします。" & vbCrLf
        mes_body = mes_body & vbCrLf
        mes_body = mes_body & "下記の形式で起動してください。(ファイル名はフルパス指定)"
        mes_body = mes_body & vbCrLf
        mes_body = mes_body & vbCrLf
        mes_body = mes_body & "BoxLayoutForB2.exe /i:入力用タグ付きテキスト.txt /t:テンプレート.smd /s:セクション名 /p:パラメータ.bxp /o:出力用.smd" & vbCrLf
        mes_body = mes_body & vbTab & vbTab & " [/w:作業用フォルダ] [/l:ログファイル.txt] [/r:リターンステータス.txt]"
        mes_body = mes_body & vbCrLf

        Ret = F_MsgBox(mes_body, vbOKOnly, title)
        Call F_LogOut(title)
        Call F_Quit(101)
    End Sub

    '-----------------------------------------------------------------------------------------
    Public Function F_GetName(ByVal Wquot_name)
        On Error Resume Next
        Err.Clear()
        Dim Return_name, Left_quot, space_quot
        Dim Wname

        Left_quot = """"
        space_quot = """" & """"

        ' Drops the two-character switch, so "/i:C:\a.txt" becomes ":C:\a.txt". The quote test
        ' below fails on the leading colon, and the colon step then yields "C:\a.txt".
        Wname = Mid(Wquot_name, 3)

        Return_name = Wname

        ' Removes one pair of surrounding double quotes, but only when the text is both opened and
        ' closed by a quote.
        If Left(Wname, 1) = Left_quot And Right(Wname, 1) = Left_quot Then
            Return_name = Mid(Wname, 2, Len(Wname) - 2)
        Else
            Return_name = Wname
        End If

        If Left(Return_name, 1) = ":" Then
            Return_name = Mid(Return_name, 2)
        End If

        Call F_QuitIfError("F_GetName")

        F_GetName = Return_name
    End Function

    Public Function F_close_OKCancel()
        Dim Ret
        Dim title
        Dim mes_body

        title = "MC-Smart Box Layout 　確認メッセージ"

        mes_body = "現在開かれているMC-Smart文書を全て閉じます。" & vbCrLf
        mes_body = mes_body & "ＯＫ：全て閉じます。" & vbCrLf
        mes_body = mes_body & "キャンセル：閉じずに、MXPによるMC-Smartコントロールを中止します。" & vbCrLf

        ' The button value from F_MsgBox is returned unchanged for the caller to compare. OK means
        ' close every open MC-Smart document; Cancel means stop controlling MC-Smart.
        Ret = F_MsgBox(mes_body, vbOKCancel, title)

        F_close_OKCancel = Ret
    End Function

    Public Function F_msg_quit(ByVal arg_msg)
        Dim Ret
        Dim title
        Dim mes_body

        title = "MC-Smart Box Layout 　中断メッセージ"

        ' The title and the framed message are logged before the dialog, so the reason reaches the
        ' log even if nobody answers the box.
        Call F_LogOut(title)
        Call F_LogOut("◆◆ " & arg_msg & " ◆◆")

        mes_body = vbCrLf & arg_msg & vbCrLf

        Ret = F_MsgBox(mes_body, vbOKOnly, title)
        ' Uses the same status 101 as the startup error. The value below is only returned when
        ' F_Quit does not exit the process.
        Call F_Quit(101)

        F_msg_quit = Ret
    End Function

    Public Function F_LogOut(ByVal message)
        On Error Resume Next
        Err.Clear()
        Dim objLogFile
        Dim log_message

        ' An empty G_log_file turns logging off completely.
        If G_log_file <> "" Then
            ' True creates a missing file. Every line of the log is Unicode.
            objLogFile = G_fso.OpenTextFile(G_log_file, ForAppending, True, C_Unicode)
            ' Each line carries the current date and time and a fixed tag ahead of the message.
            log_message = Now & " " & "(KomaLayOut)-> " & message

            objLogFile.WriteLine(log_message)

            ' The file is opened and closed on every call, so each message is on disk before the
            ' caller continues.
            objLogFile.Close
        End If

        ' Any failure while opening or writing is cleared here, so a logging problem never reaches
        ' the caller.
        Err.Clear()
    End Function

    Public Function F_Quit(ByVal return_value)
        On Error Resume Next
        ' The quit status is logged first, before the status file is written or the application is
        ' touched.
        Call F_LogOut("Quit with return_value = " & return_value & vbCrLf)
        Dim objRetvalFile

        If G_return_value_file <> "" Then
            ' Writing overwrites, so the file keeps only the last return value.
            objRetvalFile = G_fso.OpenTextFile(G_return_value_file, ForWriting, True, C_Unicode)

            objRetvalFile.WriteLine(return_value)
            objRetvalFile.Close
        End If

        ' When the application object is still held, it is made visible and then released.
        If IsReference(G_appMCB2) Then
            G_appMCB2.Visible = True
            G_appMCB2 = Nothing
        End If

        Call S_MsgBoxEndStart("")

        ' The process exits unless G_Debug is True. Status 100 always exits. For example, with
        ' G_Debug True and status 101, control returns to the caller.
        If G_Debug = False Or return_value = 100 Then
            Environment.Exit(return_value)
        End If

        Err.Clear()
    End Function

    Public Function F_ReDimPageInfo(ByVal A_PageInfoTblNo)
        On Error Resume Next
        Err.Clear()
        Dim W_Gyo
        ' The new row is the last index plus one, so passing 3 makes row 4. ReDim Preserve can
        ' only resize the last dimension, which is why rows are the second index.
        W_Gyo = A_PageInfoTblNo + 1
        ReDim Preserve G_PageInfo(CA_PgTSize, W_Gyo)

        Call F_QuitIfError("F_ReDimPageInfo")
        F_ReDimPageInfo = W_Gyo
    End Function

    Public Function F_ReDimKomaInfo(ByVal A_KomaInfoTblNo, ByVal A_PageInfoTblNo)
        On Error Resume Next
        Err.Clear()
        Dim W_Gyo
        W_Gyo = A_KomaInfoTblNo + 1
        ReDim Preserve G_KomaInfo(CA_KomTSize, W_Gyo)
        ' Records which page row this koma belongs to.
        G_KomaInfo(CA_PgStyleNo, W_Gyo) = A_PageInfoTblNo

        Call F_QuitIfError("F_ReDimKomaInfo")
        F_ReDimKomaInfo = W_Gyo
    End Function

    Public Function F_ReDimBoxInfo(ByVal A_BoxInfoTblNo, ByVal A_PageInfoTblNo, ByVal A_KomaInfoTblNo)
        On Error Resume Next
        Err.Clear()
        Dim W_Gyo
        W_Gyo = A_BoxInfoTblNo + 1
        ReDim Preserve G_BoxInfo(CA_BoxTSize, W_Gyo)
        ' Links the new box back to its page row and its koma row.
        G_BoxInfo(CA_BoxPgTNo, W_Gyo) = A_PageInfoTblNo
        G_BoxInfo(CA_BoxKomaTNo, W_Gyo) = A_KomaInfoTblNo
        ' Fixed defaults are set first: shape 1, zero offsets, a solid black line at shade 1000
        ' with thickness 0, no paint colour, and zero spacing, corner radii and rotation.
        G_BoxInfo(CA_FigShape, W_Gyo) = 1
        G_BoxInfo(CA_BoxOffX, W_Gyo) = 0
        G_BoxInfo(CA_BoxOffY, W_Gyo) = 0

        G_BoxInfo(CA_BoxLineID, W_Gyo) = "実線"
        G_BoxInfo(CA_BoxLineColorID, W_Gyo) = "ブラック"
        G_BoxInfo(CA_BoxLineColorShade, W_Gyo) = 1000
        G_BoxInfo(CA_BoxLineThick, W_Gyo) = 0
        G_BoxInfo(CA_BoxPaintColor, W_Gyo) = ""
        G_BoxInfo(CA_BoxPaintColorShade, W_Gyo) = 1000
        G_BoxInfo(CA_BoxAroundType, W_Gyo) = 0
        G_BoxInfo(CA_BoxTurnType, W_Gyo) = 0

        G_BoxInfo(CA_BoxAkiOutTop, W_Gyo) = 0
        G_BoxInfo(CA_BoxAkiOutBottom, W_Gyo) = 0
        G_BoxInfo(CA_BoxAkiOutLeft, W_Gyo) = 0
        G_BoxInfo(CA_BoxAkiOutRight, W_Gyo) = 0


        G_BoxInfo(CA_BoxTopLeftR, W_Gyo) = 0
        G_BoxInfo(CA_BoxTopRightR, W_Gyo) = 0
        G_BoxInfo(CA_BoxBottomRightR, W_Gyo) = 0
        G_BoxInfo(CA_BoxBottomLeftR, W_Gyo) = 0

        G_BoxInfo(CA_BoxFigRotate, W_Gyo) = 0


        ' These columns are filled through F_SetSame with the new row number rather than given a
        ' fixed default.
        Call F_SetSame(CA_BoxFontName, W_Gyo)
        Call F_SetSame(CA_BoxSizeW, W_Gyo)
        Call F_SetSame(CA_BoxSizeH, W_Gyo)
        Call F_SetSame(CA_BoxCompDir, W_Gyo)
        Call F_SetSame(CA_BoxLineVal, W_Gyo)

        Call F_SetSame(CA_BoxTopMargin, W_Gyo)
        Call F_SetSame(CA_BoxBottomMargin, W_Gyo)
        Call F_SetSame(CA_BoxLeftMargin, W_Gyo)
        Call F_SetSame(CA_BoxRightMargin, W_Gyo)
        Call F_SetSame(CA_BoxDanNum, W_Gyo)
        Call F_SetSame(CA_BoxDanVal, W_Gyo)
        Call F_SetSame(CA_BoxKumiMode, W_Gyo)

        ' Box text starts empty, and later code fills it in.
        G_BoxInfo(CA_BoxText, W_Gyo) = ""

        Call F_SetSame(CA_BoxOffsetW, W_Gyo)
        Call F_SetSame(CA_BoxOffsetH, W_Gyo)
        Call F_SetSame(CA_BoxRateW, W_Gyo)
        Call F_SetSame(CA_BoxRateH, W_Gyo)
        Call F_SetSame(CA_BoxRotateImage, W_Gyo)
        Call F_SetSame(CA_BoxFitW, W_Gyo)
        Call F_SetSame(CA_BoxFitH, W_Gyo)
        Call F_SetSame(CA_BoxFlipH, W_Gyo)
        Call F_SetSame(CA_BoxFlipV, W_Gyo)
        Call F_SetSame(CA_BoxFitCenter, W_Gyo)
        Call F_SetSame(CA_BoxJustH, W_Gyo)
        Call F_SetSame(CA_BoxJustV, W_Gyo)
        Call F_SetSame(CA_BoxSameRate, W_Gyo)

        G_BoxInfo(CA_BoxGazou, W_Gyo) = ""

        G_BoxInfo(CA_BoxTopLeft, W_Gyo) = A_ParaData

        Call F_QuitIfError("F_ReDimBoxInfo")
        F_ReDimBoxInfo = W_Gyo
    End Function

    Public Function F_StorePageInfo(ByVal A_ParaKey, ByVal A_ParaData, ByVal A_PageInfoTblNo)
        On Error Resume Next
        Err.Clear()
        ' Keys that match no Case are ignored, and the function still returns True.
        Select Case A_ParaKey
            Case "頁体裁名"
                G_PageInfo(CA_PgStyleName, A_PageInfoTblNo) = A_ParaData

            ' The all-pages key sets both the odd-page column (X1) and the even-page column (X2).
            ' The odd and even keys each set just one, so whichever key comes last wins.
            Case "全頁開始位置横"
                ' Lengths are passed through F_ConvL before storing. Grid counts and the layout
                ' direction are stored as given.
                G_PageInfo(CA_PgHanX1, A_PageInfoTblNo) = F_ConvL(A_ParaData)
                G_PageInfo(CA_PgHanX2, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "奇頁開始位置横"
                G_PageInfo(CA_PgHanX1, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "偶頁開始位置横"
                G_PageInfo(CA_PgHanX2, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "全頁開始位置縦"
                G_PageInfo(CA_PgHanY1, A_PageInfoTblNo) = F_ConvL(A_ParaData)
                G_PageInfo(CA_PgHanY2, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "奇頁開始位置縦"
                G_PageInfo(CA_PgHanY1, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "偶頁開始位置縦"
                G_PageInfo(CA_PgHanY2, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "版面サイズ横"
                G_PageInfo(CA_PgHanW, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "版面サイズ縦"
                G_PageInfo(CA_PgHanH, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "格子サイズ横"
                G_PageInfo(CA_PgGridW, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "格子サイズ縦"
                G_PageInfo(CA_PgGridH, A_PageInfoTblNo) = F_ConvL(A_ParaData)

            Case "格子数横"
                G_PageInfo(CA_PgGridM, A_PageInfoTblNo) = A_ParaData

            Case "格子数縦"
                G_PageInfo(CA_PgGridN, A_PageInfoTblNo) = A_ParaData

            Case "積木方向"
                G_PageInfo(CA_PgLayDir, A_PageInfoTblNo) = A_ParaData

        End Select

        ' True is set before the error check, so the result is True whenever F_QuitIfError
        ' returns.
        F_StorePageInfo = True

        Call F_QuitIfError("F_StorePageInfo")

    End Function

    Public Function F_StoreKomaInfo(ByVal A_ParaKey, ByVal A_ParaData, ByVal A_KomaInfoTblNo)
        On Error Resume Next
        Err.Clear()
        Select Case A_ParaKey
            Case "コマ名"
                G_KomaInfo(CA_KomName, A_KomaInfoTblNo) = A_ParaData

            ' Two key spellings are accepted for width, and two for height, and both write the
            ' same column.
            Case "コマサイズ横", "コマ幅"
                G_KomaInfo(CA_KomW, A_KomaInfoTblNo) = F_ConvL(A_ParaData)

            Case "コマサイズ縦", "コマ高"
                G_KomaInfo(CA_KomH, A_KomaInfoTblNo) = F_ConvL(A_ParaData)

        End Select

        ' As with the page table, unknown keys leave the row unchanged and the function still
        ' returns True.
        F_StoreKomaInfo = True

        Call F_QuitIfError("F_StoreKomaInfo")

    End Function

End Module
