' Reads figures from a paged document into the shared two-dimensional G_FigureArray and pulls
' identifiers out of their text. F_GetText exports a figure's text through the work file
' G_BoxTextWork and joins its lines with a "￥ｎ" marker; F_SearchKomaID and F_SearchBoxID parse
' that joined text for values that follow an <"LBox"> marker. F_SaveFigure fills one column per
' figure, with rows chosen by the AN_ constants, and QSort_FigureArray later reorders columns 1 to
' rec_suu by KomaID. F_In_Range compares the stored boxes of two columns, and F_FindInvalidKoma
' collects komas of negative size from G_KomaAreaArray into G_InvalidKoma.
Option Explicit On

Partial Module Module1
    ''' <summary>
    ''' Highest row index that QSort_FigureArray copies per column, so rows 0 to 72 (73 values)
    ''' travel with each column; rows above it are not carried through the sort.
    ''' </summary>
    Private Const C_Item_suu = 72
    ''' <summary>
    ''' Accumulated list of koma IDs, each followed by "●", filled by F_FindInvalidKoma and kept
    ''' across calls.
    ''' </summary>
    Private G_InvalidKoma
    ''' <summary>
    ''' Path of the work file that F_GetText deletes, has the figure export into, and reads back.
    ''' </summary>
    Private G_BoxTextWork

    '**************************************************************
    '*  関数名　　：F_GetText                                     *
    '*  機能　　　：Shapeオブジェクトのテキスト内容を取得する　　 *
    '*  パラメータ：A_figure : Shapeオブジェクト                  *
    '*  戻り値　　：Shapeのテキスト内容                           *
    '**************************************************************
    Function F_GetText(ByVal A_Figure)
        Dim L_Text, L_Ret, L_tsInput
        L_Text = ""
        ' The old file is deleted first so that, if the export writes nothing, text left from an
        ' earlier figure is not read as this one's.
        If G_fso.FileExists(G_BoxTextWork) = True Then
            G_fso.DeleteFile(G_BoxTextWork, True)
        End If
        ' The export result in L_Ret is not checked; only the file's existence decides whether
        ' text is read.
        L_Ret = A_Figure.ExportText2(2, G_BoxTextWork)
        If G_fso.FileExists(G_BoxTextWork) = True Then
            L_tsInput = G_fso.OpenTextFile(G_BoxTextWork, ForReading, True, C_Unicode)
            Do Until L_tsInput.AtEndOfStream
                ' Every line, the last included, gets the "￥ｎ" marker, so lines "a" and "b" give
                ' "a￥ｎb￥ｎ"; no file gives "".
                L_Text = L_Text & L_tsInput.ReadLine() & "￥ｎ"
            Loop
            L_tsInput.Close
        End If
        F_GetText = L_Text
    End Function

    '**************************************************************
    '*  関数名　　：F_SearchKomaID
    '*  機能　　　：コマIDを探す
    '*  パラメータ：A_text : テキスト、A_FigName：図柄名
    '*  戻り値　　：コマID
    '**************************************************************
    Function F_SearchKomaID(ByVal A_Text, ByVal A_FigName)
    Dim L_Text, L_WorkStr, L_Koma
        ' The "\_x" and "\/" sequences are dropped so they cannot split a key or value; the same
        ' steps appear in F_SearchBoxID and must stay alike.
        L_Text = Replace(A_Text, "\_f", "")
        L_Text = Replace(L_Text, "\_h", "")
        L_Text = Replace(L_Text, "\_t", "")
        L_Text = Replace(L_Text, "\_q", "")
        L_Text = Replace(L_Text, "\_i", "")
        L_Text = Replace(L_Text, "\_p", "")
        L_Text = Replace(L_Text, "\_r", "")
        L_Text = Replace(L_Text, "\_z", "")
        L_Text = Replace(L_Text, "\_v", "")
        L_Text = Replace(L_Text, "\_w", "")
        L_Text = Replace(L_Text, "\/", "")
        ' Line markers and spaces both become ">", so ">" ends every value, and the added ">" at
        ' the end terminates a value on the last line.
        L_Text = Replace(L_Text, "￥ｎ", ">")
        L_Text = Replace(L_Text, " ", ">")
        L_Text = L_Text & ">"
        L_Koma = ""
        ' Only a "コマ名=" found after the <"LBox"> marker counts. Example: <"LBox"> コマ名=K12￥ｎ
        ' becomes <"LBox">>コマ名=K12>> and yields K12.
        L_WorkStr = InStr(1, L_Text, "<" & Chr(34) & "LBox" & Chr(34) & ">")
        If L_WorkStr > 0 Then
            L_WorkStr = InStr(L_WorkStr, L_Text, "コマ名=")
            If L_WorkStr > 0 Then
                Dim L_Start
                Dim L_End
                L_Start = L_WorkStr + Len("コマ名=")
                L_End = InStr(L_Start, L_Text, ">")
                ' An empty value such as "コマ名=>" leaves L_Koma empty, so the fallbacks below are
                ' tried.
                If L_End > L_Start Then
                    L_Koma = Mid(L_Text, L_Start, L_End - L_Start)
                End If
            End If
        End If
        If L_Koma = "" Then
            ' First fallback: a figure name starting with "コマ名=" (case ignored) gives the rest of
            ' the name, e.g. "コマ名=K3" gives "K3".
            If InStr(1, A_FigName, "コマ名=", vbTextCompare) = 1 Then
                L_Koma = Mid(A_FigName, Len("コマ名=") + 1)
            End If
        End If
        If L_Koma = "" Then
            ' Second fallback: the figure name itself is taken when G_GridKoma lists it between
            ' "●" marks; otherwise "" is returned.
            If InStr(1, G_GridKoma, "●" & A_FigName & "●", vbTextCompare) > 0 Then
                L_Koma = A_FigName
            End If
        End If
        F_SearchKomaID = L_Koma
    End Function

    '**************************************************************
    '*  関数名　　：F_SearchBoxID
    '*  機能　　　：BOX IDを探す
    '*  パラメータ：A_text : テキスト
    '*  戻り値　　：BOX ID
    '**************************************************************
    Function F_SearchBoxID(ByVal A_Text)
        Dim L_Text, L_WorkStr, L_Box_ID
        L_Text = Replace(A_Text, "\_f", "")
        L_Text = Replace(L_Text, "\_h", "")
        L_Text = Replace(L_Text, "\_t", "")
        L_Text = Replace(L_Text, "\_q", "")
        L_Text = Replace(L_Text, "\_i", "")
        L_Text = Replace(L_Text, "\_p", "")
        L_Text = Replace(L_Text, "\_r", "")
        L_Text = Replace(L_Text, "\_z", "")
        L_Text = Replace(L_Text, "\_v", "")
        L_Text = Replace(L_Text, "\_w", "")
        L_Text = Replace(L_Text, "\/", "")
        L_Text = Replace(L_Text, "￥ｎ", ">")
        L_Text = Replace(L_Text, " ", ">")
        L_Text = L_Text & ">"
        L_Box_ID = ""
        L_WorkStr = InStr(1, L_Text, "<" & Chr(34) & "LBox" & Chr(34) & ">")
        If L_WorkStr > 0 Then
            Dim L_Start
            ' With vbTextCompare the key matches in any letter case; the search begins at the
            ' <"LBox"> marker, as in F_SearchKomaID.
            L_Start = InStr(L_WorkStr, L_Text, "BOX名=", vbTextCompare)
            If L_Start = 0 Then
                L_Start = InStr(L_WorkStr, L_Text, "Box名=", vbTextCompare)
            End If
            If L_Start = 0 Then
                L_Start = InStr(L_WorkStr, L_Text, "box名=", vbTextCompare)
            End If
            If L_Start > 0 Then
                Dim L_End
                ' All three spellings have the same length, so this skip lands on the value
                ' whichever one matched.
                L_Start = L_Start + Len("BOX名=")
                L_End = InStr(L_Start, L_Text, ">")
                If L_End > L_Start Then
                    L_Box_ID = Mid(L_Text, L_Start, L_End - L_Start)
                End If
            End If
        End If
        F_SearchBoxID = L_Box_ID
    End Function

    '**************************************************************
    '*  関数名　   : F_GetFigName
    '*  機能　：コマ表の図柄名を取得する。
    '*  パラメータ : A_appMCB2    : アプリケーションオブジェクト
    '*             : A_DocObj     : ドキュメント
    '*             : A_Nombre     : ノンブル
    '*             : A_FigNo      : 図柄番号
    '*  戻り値        : 図柄名。無効な図柄の場合はNull文字列を返す。
    '**************************************************************
    Function F_GetFigName(ByVal A_appMCB2, ByVal A_DocObj, ByVal A_Nombre, ByVal A_FigNo)
        Dim L_FigName
        F_GetFigName = ""
        ' With errors resumed, a page or figure index that does not exist does not stop the run;
        ' the name is still split and returned.
        On Error Resume Next
        Err.Clear()
        L_FigName = A_DocObj.Pages.Item(0 + A_Nombre).Figures.Item(0 + A_FigNo).FigName
        Dim L_Ary As String()
        L_Ary = Split(L_FigName, "Shape")
        ' A name with exactly one "Shape" followed only by digits, such as "Shape12" (parts "" and
        ' "12"), counts as a default name and is returned as "".
        If UBound(L_Ary) = 1 Then
            If IsNumeric(L_Ary(1)) Then
                L_FigName = ""
            End If
        End If
        F_GetFigName = L_FigName

    End Function

    '**************************************************************
    '*  関数名　　：F_In_Range                                      *
    '*  機能　　　：r1のオブジェクトがr2の中に入っていたらTrue　   *
    '*  パラメータ：A_r1 : matrixのindex                            *
    '*  　　　　　：A_r2 : matrixのindex                            *
    '*  戻り値　　：Boolean                                         *
    '**************************************************************
    Function F_In_Range(ByVal A_r1, ByVal A_r2)
        Dim L_T1, L_T2, L_B1, L_B2, L_L1, L_L2, L_R1, L_R2, L_Ret
        L_T1 = G_FigureArray(AN_Top, A_r1)     '比較元上辺座標
        L_B1 = G_FigureArray(AN_Bottom, A_r1)  '比較元下辺座標
        L_L1 = G_FigureArray(AN_Left, A_r1)    '比較元左辺座標
        L_R1 = G_FigureArray(AN_Right, A_r1)   '比較元右辺座標
        L_T2 = G_FigureArray(AN_Top, A_r2)     '比較先上辺座標
        L_B2 = G_FigureArray(AN_Bottom, A_r2)  '比較先下辺座標
        L_L2 = G_FigureArray(AN_Left, A_r2)    '比較先左辺座標
        L_R2 = G_FigureArray(AN_Right, A_r2)   '比較先右辺座標
        ' True unless one of the four tests below finds the boxes apart on an axis, so overlapping
        ' or edge-touching boxes also give True, not only r1 lying inside r2. Example: r1 top 0
        ' bottom 10, r2 top 5 bottom 20 gives True.
        L_Ret = True              '戻り値(初期値:True)

        If L_T1 > L_B2 Then
            '比較元の上辺が比較先の下辺より大きい場合は比較元が比較先に入っていない
            L_Ret = False
        End If

        If L_B1 < L_T2 Then
            '比較元の下辺が比較先の上辺より小さい場合は比較元が比較先に入っていない
            L_Ret = False
        End If

        If L_L1 > L_R2 Then
            '比較元の左辺が比較先の右辺より大きい場合は比較元が比較先に入っていない
            L_Ret = False
        End If

        If L_R1 < L_L2 Then
            '比較元の右辺が比較先の左辺より小さい場合は比較元が比較先に入っていない
            L_Ret = False
        End If

        F_In_Range = L_Ret

    End Function

    '**************************************************************
    '*  関数名　　：F_FindInvalidKoma
    '*  機能　　　：無効なコマのリストを作成する                  *
    '*  パラメータ：なし
    '*  戻り値　　：なし
    '**************************************************************
    Sub F_FindInvalidKoma
        Dim L_Koma, L_Ix
        ' Columns start at 1, matching the 1-based columns the other routines use for these
        ' arrays.
        For L_Ix = 1 To UBound(G_KomaAreaArray, 2) Step 1
            L_Koma = "●" & G_KomaAreaArray(KomaID, 0+L_Ix) & "●"
            ' A negative width or height marks the koma as invalid.
            If G_KomaAreaArray(KomaW, L_Ix) < 0 Or G_KomaAreaArray(KomaH, 0+L_Ix) < 0 Then
                ' The check searches for the ID enclosed by "●" on both sides; since each entry is
                ' appended with a trailing "●", that mark also serves as the leading "●" of the
                ' next entry, so each ID is added at most once.
                If InStr(G_InvalidKoma, L_Koma) = 0 Then
                    G_InvalidKoma = G_InvalidKoma & G_KomaAreaArray(KomaID, 0+L_Ix) & "●"
                End If
            End If
        Next
        F_LogOut("無効コマリスト=" & G_InvalidKoma)

    End Sub
    '**************************************************************
    '*  関数名　　：QSort_FigureArray
    '*  機能　　　：G_FigureArrayをコマIDでソート
    '*  パラメータ：rec_suu:Array数（G_FigureArrayのサイズピッタリ)
    '*  戻り値　　：なし
    '**************************************************************
    Sub QSort_FigureArray(ByVal rec_suu)
        Dim L_Work As String()
        Dim L_Sort(1)
        ReDim L_Sort(1)
        ' L_Sort holds indices 0 to rec_suu, one more than the rec_suu records used, so the sort
        ' bounds below stay 0 to rec_suu - 1.
        ReDim Preserve L_Sort(rec_suu)
        Dim L_i As Object
        Dim L_Ar
        Dim w_str
        Dim w_Item
        Dim L_j1, L_j2
        L_i = 0
        For L_j1 = 1 To rec_suu
            ' The key is KomaID plus the column number padded to 20 digits, so columns with equal
            ' KomaID keep their original order; e.g. "A3" in column 7 gives "A3" followed by 19
            ' zeros and "7".
            w_str = G_FigureArray(AN_KomaID, 0+L_j1) & Right("000000000000000000000" & 0+L_j1, 20)
            For w_Item = 0 To C_Item_suu
                w_str = w_str & vbTab & G_FigureArray(0+w_Item, 0+L_j1)
            Next
            ' Each entry is key, tab, then rows 0 to C_Item_suu joined by tabs, so one string
            ' carries the whole column through the sort.
            L_Sort(0+L_i) = w_str
            L_i = L_i + 1
        Next
        ' QSort is given the inclusive index range of the filled entries.
        Call QSort(L_Sort, 0, rec_suu - 1)
        L_i = 0
        For L_j1 = 1 To rec_suu
            ' Element 0 is the sort key, so row n of the column comes back from element n + 1.
            L_Work = Split(L_Sort(0+L_i), vbTab)
            L_i = L_i + 1
            For L_j2 = 0 To C_Item_suu
                ' Values come back as strings after the round trip, whatever type they had before.
                G_FigureArray(0+L_j2, 0+L_j1) = L_Work(0+L_j2+1)
            Next
        Next

    End Sub

    '**************************************************************
    '*  関数名　　：F_SaveFigure
    '*  機能　　　：Figureの属性をG_FigureArrayの列に保存する
    '*  パラメータ：A_Index : G_FigureArrayの列番号
    '*  　　　　　：A_Figure : Figureオブジェクト
    '*  戻り値　　：True
    '**************************************************************
    Function F_SaveFigure(ByVal A_Index, ByVal A_Figure)
        Dim L_Rect
        With A_Figure
            ' Codes are kept as the labels that the output compares with, e.g. 2 gives "2画像".
            G_FigureArray(AN_FigType, A_Index) = V_FigType(.FigType)
            G_FigureArray(AN_FigShape, A_Index) = V_FigShape(.FigShape)
            G_FigureArray(AN_AroundType, A_Index) = V_AroundType(.AroundType)
            G_FigureArray(AN_TurnType, A_Index) = V_TurnType(.TurnType)
            G_FigureArray(AN_FigID, A_Index) = .FigID
            ' Cleared first so that only figures of type 2 carry a file name here; every other
            ' figure has "".
            G_FigureArray(AN_Gazou, A_Index) = ""
            If .FigType = 2 Then G_FigureArray(AN_Gazou, A_Index) = G_fso.GetFileName(.ImportImageFilePath)
            G_FigureArray(AN_ImportImageFilePath, A_Index) = .ImportImageFilePath
            G_FigureArray(AN_LineID, A_Index) = .LineID
            G_FigureArray(AN_LineColorID, A_Index) = .LineColorID
            G_FigureArray(AN_LineColorShade, A_Index) = .LineColorShade
            G_FigureArray(AN_LineThick, A_Index) = .LineThick
            G_FigureArray(AN_PaintColor, A_Index) = .PaintColor
            G_FigureArray(AN_PaintColorShade, A_Index) = .PaintColorShade

            ' The figure gives its corners before rotation; the stored Top to Right2 are those of
            ' the box around the turned figure.
            G_FigureArray(AN_TopNoRotate, A_Index) = .Top
            G_FigureArray(AN_BottomNoRotate, A_Index) = .Bottom
            G_FigureArray(AN_LeftNoRotate, A_Index) = .Left
            G_FigureArray(AN_RightNoRotate, A_Index) = .Right
            G_FigureArray(AN_Left2NoRotate, A_Index) = .Left2
            G_FigureArray(AN_Right2NoRotate, A_Index) = .Right2
            G_FigureArray(AN_FigRotate, A_Index) = .FigRotate
            ' L_Rect is read as left, top, width and height of the box around the rotated figure.
            L_Rect = F_NewRectangle_Rotatated(.Left, .Top, .Right - .Left, .Bottom - .Top, .FigRotate)
            G_FigureArray(AN_Left, A_Index) = L_Rect(0)
            G_FigureArray(AN_Top, A_Index) = L_Rect(1)
            G_FigureArray(AN_Right, A_Index) = L_Rect(0) + L_Rect(2)
            G_FigureArray(AN_Bottom, A_Index) = L_Rect(1) + L_Rect(3)
            ' Left2 and Right2 shift by the same amount as the left edge moved. Example: Left 10,
            ' Left2 12, rotated left 8 and width 30 give Left2 10 and Right2 40.
            G_FigureArray(AN_Left2, A_Index) = .Left2 + L_Rect(0) - .Left
            G_FigureArray(AN_Right2, A_Index) = .Left2 + L_Rect(0) - .Left + L_Rect(2)

            G_FigureArray(AN_AkiOutTop, A_Index) = .AkiOutTop
            G_FigureArray(AN_AkiOutBottom, A_Index) = .AkiOutBottom
            G_FigureArray(AN_AkiOutLeft, A_Index) = .AkiOutLeft
            G_FigureArray(AN_AkiOutRight, A_Index) = .AkiOutRight
            ' Flags are stored as text, the same form every value takes after QSort_FigureArray
            ' rejoins the columns.
            G_FigureArray(AN_IsNotPrint, A_Index) = CStr(.IsNotPrint)
            G_FigureArray(AN_IsBackBody, A_Index) = CStr(.IsBackBody)
            G_FigureArray(AN_TopLeftR, A_Index) = .TopLeftR
            G_FigureArray(AN_TopRightR, A_Index) = .TopRightR
            G_FigureArray(AN_BottomRightR, A_Index) = .BottomRightR
            G_FigureArray(AN_BottomLeftR, A_Index) = .BottomLeftR
            G_FigureArray(AN_ArrowType, A_Index) = .ArrowType

            G_FigureArray(AN_FontName, A_Index) = .FontName
            G_FigureArray(AN_CompDir, A_Index) = CStr(.CompDir)
            G_FigureArray(AN_SizeH, A_Index) = .SizeH
            G_FigureArray(AN_SizeW, A_Index) = .SizeW
            G_FigureArray(AN_LineVal, A_Index) = .LineVal
            G_FigureArray(AN_TopMargin, A_Index) = .TopMargin
            G_FigureArray(AN_BottomMargin, A_Index) = .BottomMargin
            G_FigureArray(AN_LeftMargin, A_Index) = .LeftMargin
            G_FigureArray(AN_RightMargin, A_Index) = .RightMargin
            G_FigureArray(AN_DanNum, A_Index) = .DanNum
            G_FigureArray(AN_DanVal, A_Index) = .DanVal
            G_FigureArray(AN_IsDanKeisen, A_Index) = CStr(.IsDanKeisen)
            G_FigureArray(AN_KumiMode, A_Index) = .KumiMode
            G_FigureArray(AN_IsTextOverflow, A_Index) = CStr(.IsTextOverflow)
            G_FigureArray(AN_Jikan, A_Index) = .Jikan
            G_FigureArray(AN_MojiSlant, A_Index) = .MojiSlant
            G_FigureArray(AN_MojiColor, A_Index) = .MojiColor
            G_FigureArray(AN_MojiColorShade, A_Index) = .MojiColorShade
            G_FigureArray(AN_DanKeisen, A_Index) = .DanKeisen
            G_FigureArray(AN_MojiDecorate, A_Index) = .MojiDecorate

            G_FigureArray(AN_OffsetW, A_Index) = .OffsetW
            G_FigureArray(AN_OffsetH, A_Index) = .OffsetH
            G_FigureArray(AN_RateW, A_Index) = .RateW
            G_FigureArray(AN_RateH, A_Index) = .RateH
            G_FigureArray(AN_Rotate, A_Index) = .Rotate
            G_FigureArray(AN_RotateImage, A_Index) = .RotateImage
            G_FigureArray(AN_FitW, A_Index) = CStr(.FitW)
            G_FigureArray(AN_FitH, A_Index) = CStr(.FitH)
            G_FigureArray(AN_FlipH, A_Index) = CStr(.FlipH)
            G_FigureArray(AN_FlipV, A_Index) = CStr(.FlipV)
            G_FigureArray(AN_SameRateFit, A_Index) = CStr(.SameRateFit)
        End With
        F_SaveFigure = True
    End Function
End Module
