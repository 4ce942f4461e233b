' Writes parameter text to a Unicode output file and looks up records in the shared arrays
' G_FigureArray and G_KomaAreaArray. Every write goes through F_OutPara, which opens the file at
' G_out_param, writes and closes it on each call; calling it once with an empty string truncates
' the file, so that call must come before any appending. The item formatters take an item's label
' from record 0 of G_FigureArray, format the value of one record (scaling by G_UnitBunbo or by 10
' where asked), and emit "label=value" lines through F_OutParaLF. Other helpers pick a unique name
' by adding "~n" suffixes, sort an array in place, compute grid sizes and counts, and read back
' the head of an earlier parameter file.
Partial Module Module1

    ''' <summary>
    ''' Path of the output file; it must be set before the first F_OutPara call.
    ''' </summary>
    Dim G_out_param
    ''' <summary>
    ''' Divisor used by the Star formatters to convert stored values; a zero here makes those
    ''' divisions fail.
    ''' </summary>
    Dim G_UnitBunbo



    '--------------------------------------------------------------------------------
    '. クイックソート
    '		引数：　 d　---- 対象配列。
    ' 　 			l　---- 開始位置。
    ' 　 			r　---- 終了位置。
    '--------------------------------------------------------------------------------
    Sub QSort(ByVal d(), ByVal l, ByVal r)

        Dim w
        Dim i, j, x

        ' 比較基準位置の要素値を求める
        w = d((l + r) \ 2)
        i = l
        j = r

        Do
            ' Both scans stop at an element equal to the pivot, so the pivot acts as a sentinel
            ' that keeps i and j inside l..r.
            Do While d(i) < w
                i = i + 1
            Loop
            Do While d(j) > w
                j = j - 1
            Loop
            ' Once the indices meet or cross, everything left of i is <= w and everything right of
            ' j is >= w.
            If i >= j Then Exit Do

            ' 要素の入れ換え
            x = d(i)
            d(i) = d(j)
            d(j) = x

            i = i + 1
            j = j - 1
        Loop

        ' Trace for d={3,1,2}, l=0, r=2: w=1, i stops at 0 and j at 1, swap gives {1,3,2}, then
        ' i=1 and j=0. Only the right call QSort(d,1,2) runs. The array reference is passed, so
        ' the caller's elements are sorted in place.
        If l < i - 1 Then QSort(d, l, i - 1)
        If j + 1 < r Then QSort(d, j + 1, r)

    End Sub


    '--------------------------------------------------------------------------------
    '. 同一gr名がある場合改名する
    '		引数：　 A_KomaID
    ' 　 			A_RecNo
    '--------------------------------------------------------------------------------
    Public Function F_RenameIfSame(ByVal A_KomaID, ByVal A_RecNo)

        Dim abc_suffix
        Dim renamedKomaID

        renamedKomaID = ""

        F_RenameIfSame = A_KomaID
        ' Suffix 1 tries the bare name, then A_KomaID~2, ~3 and so on, and stops at the first name
        ' no earlier record uses. For example, with "A" and "A~2" already taken, the result is
        ' "A~3".
        For abc_suffix = 1 To 999
            If abc_suffix <> 1 Then
                renamedKomaID = A_KomaID & "~" & abc_suffix
            Else
                renamedKomaID = A_KomaID
            End If
            If F_ExistKomaID(renamedKomaID, A_RecNo) = False Then Exit For

        Next
        ' If every candidate is taken, the For loop leaves the counter at 1000 and processing is
        ' aborted through F_msg_quit.
        If abc_suffix >= 999 Then F_msg_quit("同一名のコマ数が「999」以上。処理中断。")

        F_RenameIfSame = renamedKomaID

    End Function


    '--------------------------------------------------------------------------------
    '. 配列レコードに同一gr名があればTrue
    '		引数：　 A_KomaID
    ' 　 			A_RecNo
    '--------------------------------------------------------------------------------
    Public Function F_ExistKomaID(ByVal A_KomaID, ByVal A_RecNo)

        Dim I1
        Dim I2

        I2 = UBound(G_FigureArray, 2)
        ' A record number past the array's second bound aborts before the loop can index outside
        ' the array.
        If A_RecNo > I2 Then F_msg_quit("同一名のコマ数が「" & I2 & "」以上。処理中断。")

        F_ExistKomaID = False

        ' The scan starts at record 1 because record 0 of G_FigureArray holds the item labels, not
        ' data.
        For I1 = 1 To A_RecNo

            If G_FigureArray(AN_KomaID, 0 + I1) = A_KomaID Then
                F_ExistKomaID = True
                Exit For
            End If

        Next

    End Function


    '--------------------------------------------------------------------------------
    '. koma_areaの配列に同一KomaIDが格納済みならTrue
    '		引数：　 A_KomaID
    ' 　 			A_RecNo
    '--------------------------------------------------------------------------------
    Public Function F_StoredKomaArea(ByVal A_KomaID, ByVal A_RecNo)

        Dim i

        F_StoredKomaArea = False

        ' Unlike F_ExistKomaID, this scan starts at column 0 and includes A_RecNo itself.
        For i = 0 To A_RecNo

            If G_KomaAreaArray(KomaID, 0 + i) = A_KomaID Then
                F_StoredKomaArea = True
                Exit For
            End If
        Next

    End Function


    '--------------------------------------------------------------------------------
    '. フルパスのファイル名の拡張子を除いたファイル名部分を返す
    '		引数：　 A_FileName
    '--------------------------------------------------------------------------------
    Public Function F_GetFileName(ByVal A_FileName)

        Dim path_parts
        Dim name_parts() As String

        path_parts = Split(A_FileName, "\")
        If UBound(path_parts) >= 0 Then
            ' Only the text before the first dot is kept, so "C:\a\b.c.txt" gives "b" and a name
            ' with no dot is returned whole.
            name_parts = Split(path_parts(UBound(path_parts)), ".")
            F_GetFileName = name_parts(0)
        Else
            F_GetFileName = ""
        End If

    End Function


    '--------------------------------------------------------------------------------
    '. 文字列を出力
    '		引数：　 A_Str　---- 文字列。
    '--------------------------------------------------------------------------------
    Function F_OutPara(ByVal A_Str)

        Dim objTS            ' f_soのオブジェクト

        If A_Str = "" Then
            ' Empty text truncates: the file is opened for writing and created if needed. Call
            ' this once before any output.
            objTS = G_fso.OpenTextFile(G_out_param, ForWriting, True, C_Unicode)
            objTS.close()
        Else
            ' ファイルを開く
            objTS = G_fso.OpenTextFile(G_out_param, ForAppending, True, C_Unicode)
            ' ファイルに書き込む、文字列を渡す
            objTS.Write(A_Str)
            ' ファイルを閉じる
            objTS.Close()
        End If

        F_OutPara = True

    End Function


    '--------------------------------------------------------------------------------
    '. 文字列を改行付きで出力
    '		引数：　 A_Str　---- 文字列。
    '--------------------------------------------------------------------------------
    Function F_OutParaLF(ByVal A_Str)

        ' The empty case is skipped because F_OutPara("") would truncate the file, so
        ' F_OutParaLF("") writes only a line break.
        If A_Str <> "" Then F_OutPara(A_Str)
        F_OutPara(vbCrLf)

        F_OutParaLF = True

    End Function


    '--------------------------------------------------------------------------------
    '. koma_areaのKomaIDの配列番号を返す。
    '		引数：　 A_KomaID。
    '--------------------------------------------------------------------------------
    Function F_SearchKomaArray(ByVal A_KomaID)

        Dim i

        ' -1 means not found; otherwise the result is the first matching column index.
        F_SearchKomaArray = -1

        For i = 0 To UBound(G_KomaAreaArray, 2)
            If G_KomaAreaArray(KomaID, 0 + i) = A_KomaID Then
                F_SearchKomaArray = i
                Exit For
            End If
        Next

    End Function


    '--------------------------------------------------------------------------------
    '. 配列にKeyKomaと同一サイズで十分な内容を含む内容を含む標準仮枠を検索する
    '		引数：　 A_NoKomaArray。
    '--------------------------------------------------------------------------------
    Function F_SearchDefKoma(ByVal A_NoKomaArray)

        Dim i
        Dim KomaID
        Dim KomaAreaNm

        KomaID = G_KomaAreaArray(0, A_NoKomaArray)

        F_SearchDefKoma = False

        ' Only IDs of the form "P" plus four numeric characters qualify, such as "P0012". "P12"
        ' fails the length test and "PA012" fails the numeric test.
        If Len(KomaID) <> 5 Then Exit Function
        If Left(KomaID, 1) <> "P" Then Exit Function
        If IsNumeric(Mid(KomaID, 2)) <> True Then Exit Function

        KomaAreaNm = G_KomaAreaArray(5, A_NoKomaArray)

        ' The result is True when another entry with a different ID has the same value in row 5.
        For i = 0 To UBound(G_KomaAreaArray, 2)
            If G_KomaAreaArray(0, 0 + i) <> KomaID And _
                G_KomaAreaArray(5, 0 + i) = KomaAreaNm Then
                F_SearchDefKoma = True
                Exit For
            End If
        Next

    End Function


    '--------------------------------------------------------------------------------
    '. 項目を出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaStd(ByVal A_Item, ByVal A_BoxNo)

        Dim PrintStr

        Select Case A_Item
            Case AN_CompDir
                ' Flag values are compared as the string "False", so any other stored value prints
                ' the second wording.
                If G_FigureArray(A_Item, A_BoxNo) = "False" Then
                    PrintStr = G_FigureArray(A_Item, 0) & "=縦組"
                Else
                    PrintStr = G_FigureArray(A_Item, 0) & "=横組"
                End If
            Case AN_FitW, AN_FitH, AN_FlipH, AN_FlipV, AN_SameRateFit
                If G_FigureArray(A_Item, A_BoxNo) = "False" Then
                    PrintStr = G_FigureArray(A_Item, 0) & "=なし"
                Else
                    PrintStr = G_FigureArray(A_Item, 0) & "=あり"
                End If
            Case Else
                PrintStr = G_FigureArray(A_Item, 0) & "=" & G_FigureArray(A_Item, A_BoxNo)
        End Select

        F_OutParaLF(PrintStr)

        F_OutParaStd = True

    End Function


    '--------------------------------------------------------------------------------
    '. 項目を単位換算して出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaStar(ByVal A_Item, ByVal A_BoxNo)

        Dim Wrk

        ' For example, a stored 250 with G_UnitBunbo 10 prints "label=25".
        Wrk = G_FigureArray(A_Item, A_BoxNo) / G_UnitBunbo

        F_OutParaLF(G_FigureArray(A_Item, 0) & "=" & Wrk)

        F_OutParaStar = True

    End Function


    '--------------------------------------------------------------------------------
    '. 項目を10分の1にして出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaPercent(ByVal A_Item, ByVal A_BoxNo)

        Dim Wrk

        ' For example, a stored 125 prints "label=12.5".
        Wrk = G_FigureArray(A_Item, A_BoxNo) / 10

        F_OutParaLF(G_FigureArray(A_Item, 0) & "=" & Wrk)

        F_OutParaPercent = True

    End Function


    '--------------------------------------------------------------------------------
    '. ゼロでない場合、文字列を出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaNotZeroStd(ByVal A_Item, ByVal A_BoxNo)

        ' Only values greater than zero are printed; zero and negative values produce no line at
        ' all.
        If G_FigureArray(A_Item, A_BoxNo) > 0 Then F_OutParaLF(G_FigureArray(A_Item, 0) & "=" & G_FigureArray(A_Item, A_BoxNo))

        F_OutParaNotZeroStd = True

    End Function


    '--------------------------------------------------------------------------------
    '. ゼロでない場合、文字列を出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaNotZeroStar(ByVal A_Item, ByVal A_BoxNo)

        Dim Wrk

        If G_FigureArray(A_Item, A_BoxNo) > 0 Then
            Wrk = G_FigureArray(A_Item, A_BoxNo) / G_UnitBunbo
            F_OutParaLF(G_FigureArray(A_Item, 0) & "=" & Wrk)
        End If

        F_OutParaNotZeroStar = True

    End Function


    '--------------------------------------------------------------------------------
    '. ゼロでない場合、文字列を出力
    '		引数：　 A_Item　---- 出力する図面管理配列の項目番号。
    ' 　 			A_BoxNo　--- BOX番号。
    '--------------------------------------------------------------------------------
    Function F_OutParaNotZeroPercent(ByVal A_Item, ByVal A_BoxNo)

        Dim Wrk

        If G_FigureArray(A_Item, A_BoxNo) > 0 Then
            Wrk = G_FigureArray(A_Item, A_BoxNo) / 10
            F_OutParaLF(G_FigureArray(A_Item, 0) & "=" & Wrk)
        End If

        F_OutParaNotZeroPercent = True

    End Function


    '--------------------------------------------------------------------------------
    '. グリッドを得る
    '		引数：　 
    '--------------------------------------------------------------------------------
    Function F_GetGridSizeW(ByVal A_BaseNo)

        Dim I1

        ' 10000 is returned when no entry's KomaP matches A_BaseNo. The loop does not exit early,
        ' so the last matching entry wins.
        F_GetGridSizeW = 10000

        For I1 = 0 To UBound(G_KomaAreaArray, 2)
            If G_KomaAreaArray(KomaP, 0 + I1) = A_BaseNo Then
                F_GetGridSizeW = G_KomaAreaArray(KomaW, 0 + I1)
            End If
        Next

    End Function
    Function F_GetGridSizeH(ByVal A_BaseNo)

        Dim I1

        F_GetGridSizeH = 10000

        For I1 = 0 To UBound(G_KomaAreaArray, 2)
            If G_KomaAreaArray(KomaP, 0 + I1) = A_BaseNo Then
                F_GetGridSizeH = G_KomaAreaArray(KomaH, 0 + I1)
            End If
        Next

    End Function
    Function F_GetGridSuuM(ByVal A_HanmenW, ByVal A_GridW, ByVal A_SpaceW, ByVal A_MaxLineID)

        ' A positive A_MaxLineID overrides the computation, and a zero grid width returns 1
        ' instead of dividing by zero.
        If A_MaxLineID > 0 Then
            F_GetGridSuuM = A_MaxLineID
        ElseIf A_GridW = 0 Then
            F_GetGridSuuM = 1
        Else
            ' Adding 0.5 before Int rounds to the nearest count. With HanmenW 100, SpaceW 5 and
            ' GridW 21, 105/21=5, then 5.5 gives 5. With HanmenW 110 and the same space and grid,
            ' 115/21≈5.48, then 5.98 gives 5.
            F_GetGridSuuM = Int((A_HanmenW + A_SpaceW) / A_GridW + 0.5)
        End If

    End Function


    '--------------------------------------------------------------------------------
    '. GetB2Default
    '
    '--------------------------------------------------------------------------------
    Public Function F_GetB2Default(ByVal A_B2Doc)

        ' LineUnit values 0 to 3 map to unit strings, and any other value falls back to "mm".
        Select Case A_B2Doc.Environment.LineUnit
            Case 0
                F_GetB2Default = "q"
            Case 1
                F_GetB2Default = "p"
            Case 2
                F_GetB2Default = "mm"
            Case 3
                F_GetB2Default = "i"
            Case Else
                F_GetB2Default = "mm"
        End Select

        ' The "p" unit becomes "jp" when the environment's PointType flag is True.
        If F_GetB2Default = "p" Then
            If A_B2Doc.Environment.PointType = True Then F_GetB2Default = "jp"
        End If

    End Function

    '--------------------------------------------------------------------------------
    '. パラメータファイルの「;コマ＝BOXの集合」行より前の内容を返す。
    '		引数：　 A_param　---- パラメータファイル名。
    '--------------------------------------------------------------------------------
    Public Function F_GetLastPara(ByVal A_param)

        Dim objTS            ' f_soのオブジェクト
        Dim R                ' 行の読み込み用

        F_GetLastPara = ""
        ' On Error Resume Next stays active for the rest of the function, so a failing read is
        ' skipped and does not raise an error.
        On Error Resume Next
        Err.Clear()
        ' ファイルを開く
        objTS = G_fso.OpenTextFile(A_param, ForReading, False, C_Unicode)
        ' A file that is missing or cannot be opened yields "". Reading with False
        ' never creates the file.
        If Err.Number <> 0 Then Exit Function
        ' ファイルの最後まで行を読み込む。
        Do While Not objTS.AtEndOfStream
            ' Each line before the marker is appended with CRLF. If the marker never appears, the
            ' whole file is returned.
            R = objTS.ReadLine
            ' "BOXの集合" を境にタイトル行が切り替わる。

            If R = ";コマ＝BOXの集合" Then Exit Do
            F_GetLastPara = F_GetLastPara & R & vbCrLf
        Loop
        ' ファイルを閉じる
        objTS.Close()

    End Function

End Module
