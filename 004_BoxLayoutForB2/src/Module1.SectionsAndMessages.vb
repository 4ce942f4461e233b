' Writes page-run summaries of the page table around the B2 section to G_WorkF, inserts pages into
' G_B2Doc, derives upright bounding boxes for rotated boxes, and routes user messages.
' F_OutPreSections and F_OutPostSections both scan G_PageInfoTbl column by column. They collapse
' consecutive pages with the same master and section name into one "P" line holding the run
' length, and end their block with "#". The first covers pages before G_b2_section and the second
' covers pages after its first run. G_WorkF must be opened before either is called.
Partial Module Module1

    ''' <summary>
    ''' Column indexes into G_BoxLayTb: 25 holds a box's rotation in degrees, and 60 to 63 receive
    ''' the upright box that F_OldRectangle_Rotatated computes.
    ''' </summary>
    Private Const CA_BoxFigRotate As Integer = 25
    Private Const CA_BoxOffX_old As Integer = 60
    Private Const CA_BoxOffY_old As Integer = 61
    Private Const CA_BoxWidth_old As Integer = 62
    Private Const CA_BoxHeight_old As Integer = 63

    ''' <summary>
    ''' Output writer shared by the two section functions; it must offer Write and WriteLine.
    ''' </summary>
    Private G_WorkF As Object

    ''' <summary>
    ''' Returns the count of columns before the first B2 section column, or the whole column count
    ''' if that section never appears. Example: columns A, A, B, then B2 write runs of 2 for A and 1
    ''' for B, then "#", and return 3.
    ''' </summary>
    Public Function F_OutPreSections()
        On Error Resume Next
        Err.Clear()
        Dim w_startpg As Object
        w_startpg = 1

        Dim w_LoopPtr As Object
        Dim w_section As Object
        ' The first pass compares column 1 with column 0, so column 0 takes part in the run test.
        For w_LoopPtr = 1 To UBound(G_PageInfoTbl, 2)
            w_section = G_PageInfoTbl(CA_SecName, w_LoopPtr)
            If w_section = G_b2_section Then
                Exit For
            ElseIf G_PageInfoTbl(CA_MstName, w_LoopPtr) = G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) And _
                G_PageInfoTbl(CA_SecName, w_LoopPtr) = G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) Then
                w_startpg = w_startpg + 1
            Else
                ' A run is written only when the next column breaks it; w_startpg then restarts at
                ' 1 for the column that began the new run.
                If w_LoopPtr > 1 Then
                    G_WorkF.Write("P" & vbTab & w_startpg & vbTab)
                    '--- section  ---
                    G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) & Chr(34) & vbTab)
                    G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) & Chr(34) & vbCrLf)
                    w_startpg = 1
                End If
            End If
        Next

        ' No break follows the last run, so the loop never writes it and it is flushed here.
        If w_LoopPtr > 1 Then
            G_WorkF.Write("P" & vbTab & w_startpg & vbTab)
            '--- section  ---
            G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) & Chr(34) & vbTab)
            G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) & Chr(34) & vbCrLf)
        End If

        If w_LoopPtr > 1 Then
            G_WorkF.WriteLine("#")
        End If

        F_OutPreSections = w_LoopPtr - 1
        F_QuitIfError("F_OutPreSections")

    End Function


    ''' <summary>
    ''' Skips past the first run of B2 section columns and writes the runs after it in the same
    ''' format; returns the number of columns after that run, or 0 when the run reaches the end.
    ''' </summary>
    Public Function F_OutPostSections()
        On Error Resume Next
        Err.Clear()
        Dim w_startpg As Object

        Dim w_LoopPtr As Object
        Dim w_section As Object
        Dim EndPtr As Object
        Dim i3 As Object

        i3 = False
        ' i3 marks that the B2 run has started; the loop stops at the first column after it, or
        ' else ends at UBound + 1.
        For w_LoopPtr = 1 To UBound(G_PageInfoTbl, 2)
            If G_PageInfoTbl(CA_SecName, w_LoopPtr) = G_b2_section Then
                i3 = True
            ElseIf i3 = True And G_PageInfoTbl(CA_SecName, w_LoopPtr) <> G_b2_section Then
                Exit For
            End If
        Next

        EndPtr = w_LoopPtr
        w_startpg = 1
        For w_LoopPtr = EndPtr To UBound(G_PageInfoTbl, 2)
            ' The first comparison is against the last B2 column, whose section differs, so
            ' nothing is written at EndPtr itself.
            If G_PageInfoTbl(CA_MstName, w_LoopPtr) = G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) And _
                G_PageInfoTbl(CA_SecName, w_LoopPtr) = G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) Then
                w_startpg = w_startpg + 1
            Else
                If w_LoopPtr > EndPtr Then
                    G_WorkF.Write("P" & vbTab & w_startpg & vbTab)
                    '--- section  ---
                    G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) & Chr(34) & vbTab)
                    G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) & Chr(34) & vbCrLf)
                    w_startpg = 1
                End If
            End If
        Next
        ' The last run is skipped when its section name is empty, but "#" is written either way.
        If w_LoopPtr > EndPtr And G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) <> "" Then
            G_WorkF.Write("P" & vbTab & w_startpg & vbTab)
            '--- section  ---
            G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_MstName, w_LoopPtr - 1) & Chr(34) & vbTab)
            G_WorkF.Write(Chr(34) & G_PageInfoTbl(CA_SecName, w_LoopPtr - 1) & Chr(34) & vbCrLf)
        End If

        G_WorkF.WriteLine("#")
        F_OutPostSections = w_LoopPtr - EndPtr
        F_QuitIfError("F_OutPostSections")


    End Function


    ''' <summary>
    ''' Example: 3 pre pages, 2 template pages and 5 koma pages insert 3 pages, with 5 as the second
    ''' argument; a zero or negative difference inserts nothing and is still returned.
    ''' </summary>
    Public Function F_SetSectionPages(A_PrePages, A_TemplatePages, A_KomaPages, A_MasterName)
        On Error Resume Next
        Err.Clear()
        Dim w_prepages
        Dim w_extpages
        Dim Rtn
        Dim w_item As Object


        w_prepages = A_PrePages + A_TemplatePages
        w_extpages = A_KomaPages - A_TemplatePages
        If w_extpages > 0 Then
            Call F_LogOut("挿入ページ数＝" & w_extpages & "、マスター名＝" & A_MasterName)
            With G_B2Doc.Pages
                Rtn = .Add(True, w_prepages, w_extpages, A_MasterName)
            End With
        ElseIf w_extpages < 0 Then
        End If

        ' Error 438 and negative codes are logged and the function returns normally; other errors
        ' go to F_QuitIfError.
        If Err.Number = 438 Or Err.Number < 0 Then
            Call F_LogOut("F_SetSectionPages Error Num.=" & Err.Number & ":" & Err.Description)
            F_SetSectionPages = w_extpages
            Exit Function
        End If

        If Err.Number > 0 Then
            ' エラーの場合
            F_QuitIfError("F_SetSectionPages")
        End If

        F_SetSectionPages = w_extpages

    End Function


    ''' <summary>
    ''' Fills the _old columns of each box with the upright rectangle enclosing the rotated one;
    ''' unrotated boxes are copied unchanged.
    ''' </summary>
    Public Function F_OldRectangle_Rotatated()
        On Error Resume Next
        Err.Clear()
        Dim w_LoopPtr As Object

        Dim w_rot
        Dim w_wi
        Dim w_he
        Dim W_PI As Double = 3.141592653589793
        Dim w_wi2
        Dim w_he2
        Dim w_offX, w_offY

        For w_LoopPtr = 1 To UBound(G_BoxLayTb, 2)
            Call F_Return2RealBoxSize(w_LoopPtr)
            w_rot = G_BoxLayTb(CA_BoxFigRotate, w_LoopPtr)
            w_offX = G_BoxLayTb(CA_BoxOffX, w_LoopPtr)
            w_offY = G_BoxLayTb(CA_BoxOffY, w_LoopPtr)
            w_wi = G_BoxLayTb(CA_BoxWidth, w_LoopPtr)
            w_he = G_BoxLayTb(CA_BoxHeight, w_LoopPtr)
            If w_rot = 0 Then
                G_BoxLayTb(CA_BoxOffX_old, w_LoopPtr) = w_offX
                G_BoxLayTb(CA_BoxOffY_old, w_LoopPtr) = w_offY
                G_BoxLayTb(CA_BoxWidth_old, w_LoopPtr) = w_wi
                G_BoxLayTb(CA_BoxHeight_old, w_LoopPtr) = w_he
                GoTo NextLoop
            End If
            ' Degrees become radians; the negation has no effect on the absolute values taken
            ' below.
            w_rot = -1 * W_PI * w_rot / 180
            ' The box bounding the rotated one. Example: width 100, height 50, rotation 90 give 50
            ' here and 100 below, so the upright box is 50 wide and 100 high.
            w_wi2 = Math.Abs(w_wi * Math.Cos(w_rot)) + Math.Abs(w_he * Math.Sin(w_rot))
            w_he2 = Math.Abs(w_wi * Math.Sin(w_rot)) + Math.Abs(w_he * Math.Cos(w_rot))
            ' Both extents are positive already; the checks below leave them as they are.
            If w_wi2 < 0 Then
                w_wi2 = 0 - w_wi2
            End If
            If w_he2 < 0 Then
                w_he2 = 0 - w_he2
            End If

            Dim w_offXX, w_offYY

            ' The enclosing box keeps the original center: for the 100 by 50 box at 90 degrees, X
            ' moves by 25 and Y by -25. CLng rounds before storing.
            w_offXX = w_offX + (w_wi - w_wi2) / 2
            w_offYY = w_offY + (w_he - w_he2) / 2
            G_BoxLayTb(CA_BoxOffX_old, w_LoopPtr) = CLng(w_offXX)
            G_BoxLayTb(CA_BoxOffY_old, w_LoopPtr) = CLng(w_offYY)
            G_BoxLayTb(CA_BoxWidth_old, w_LoopPtr) = CLng(w_wi2)
            G_BoxLayTb(CA_BoxHeight_old, w_LoopPtr) = CLng(w_he2)
NextLoop:
        Next
        F_QuitIfError("F_NewRectangle_Rotatated")

    End Function


    ''' <summary>
    ''' Returns the number of pages before the first page in G_b2_section, or the page count when
    ''' none matches, because the loop then ends at Count + 1.
    ''' </summary>
    Public Function F_GetPrePageNum()
        On Error Resume Next
        Err.Clear()
        Dim w_i

        For w_i = 1 To G_B2Doc.Count
            If G_B2Doc.PageStructure.GetSection(w_i) = G_b2_section Then
                Exit For
            End If
        Next
        F_GetPrePageNum = w_i - 1

        F_QuitIfError("F_GetPrePageNum")

    End Function


    ''' <summary>
    ''' Stores the value only when it is numeric; the return is 0 in every case.
    ''' </summary>
    Public Function F_StoreNumIntoBoxLL(A_BoxItemNo, A_ParaNum)
        Dim w_err_flg
        w_err_flg = 0
        F_StoreNumIntoBoxLL = w_err_flg
        If IsNumeric(A_ParaNum) = True And IsNothing(A_ParaNum) = False Then
            G_BoxLayLine(A_BoxItemNo) = A_ParaNum
        End If
        Exit Function
    End Function


    ''' <summary>
    ''' With alerts off, no dialog appears and vbOK is returned, so callers carry on as if OK was
    ''' pressed.
    ''' </summary>
    Public Function F_MsgBox(A_Msg, A_Button, A_Title)
        If G_alert = True Then
            F_MsgBox = MsgBox(A_Msg, A_Button, A_Title)
        Else
            F_MsgBox = vbOK
        End If
    End Function


    ''' <summary>
    ''' Ends any message process started earlier before starting a new one, so G_ProcObj holds at
    ''' most one. Errors are ignored and cleared.
    ''' </summary>
    Public Sub S_MsgBoxEndStart(A_Msg)
        On Error Resume Next

        If IsReference(G_ProcObj) Then
            G_ProcObj.Kill()
            G_ProcObj.Close()
            G_ProcObj.Dispose()
            G_ProcObj = Nothing
        End If

        If A_Msg <> "" Then
            Dim w_msg As String
            Dim w_args As String
            ' Line breaks become a literal \n so the message stays inside one command-line
            ' argument.
            w_msg = Replace(A_Msg, vbCrLf, "\n")
            Call F_LogOut("★ " & w_msg & " ★")
            w_msg = Replace(w_msg, " ", "&sp:") ' ※&sp;だとファイル名変換後にsemicolonが残ってしまう
            w_args = " /t:MXP&sp:コマ割り処理 /m:" & w_msg
            G_ProcObj = Process.Start(G_ExeMsgBox, w_args)
        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Shrinks each positive koma width and height by 5; a value of 3 becomes -2 and is then left
    ''' alone on later calls. Always returns 0.
    ''' </summary>
    Public Function F_Reduce_KomaHW()
        Dim i
        F_Reduce_KomaHW = 0
        For i = 1 To UBound(G_KomaLayTb, 2)
            If G_KomaLayTb(CA_KmL_W, i) > 0 Then G_KomaLayTb(CA_KmL_W, i) = G_KomaLayTb(CA_KmL_W, i) - 5
            If G_KomaLayTb(CA_KmL_H, i) > 0 Then G_KomaLayTb(CA_KmL_H, i) = G_KomaLayTb(CA_KmL_H, i) - 5
        Next
    End Function
End Module
