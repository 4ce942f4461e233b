' Reorders two global box tables, whose columns are the first index and whose rows run from 1, by
' flattening each row into one tab-separated string led by a sort key. QSort sorts those strings
' in MySortRec, and each sorted string is then split back into the table. Each field is converted
' back according to BoxTypeTb. The layout table is keyed by page number and row, with each chain
' of linked rows kept together and in link order. The info table is keyed by its koma number and
' then its name.
Partial Module Module1

    ''' <summary>
    ''' Column numbers in G_BoxLayTb for the mother link, the child link and the built sort key; a
    ''' negative link value means there is none.
    ''' </summary>
    Private Const CA_BoxMumNo = 55
    Private Const CA_BoxKidNo = 56
    Private Const CA_BoxChainKey = 57

    '================================================================
    '  F_SortBoxByChainOrder / ﾎﾞｯｸｽﾚｲｱｳﾄﾃｰﾌﾞﾙを連結キー順にソート
    Public Function F_SortBoxByChainOrder()
        '================================================================
        Dim i, k
        Dim j As Integer
        Dim w_Chainkey, w_Key, w_Line, w_piece(), w_Cnt

        On Error Resume Next    'To prevent quit
        Err.Clear()

        w_Cnt = UBound(G_BoxLayTb, 2)
        ReDim MySortRec(w_Cnt)
        '    G_BoxLayTb(,)    ﾎﾞｯｸｽﾚｲｱｳﾄﾃｰﾌﾞﾙ

        '--- 連結キーを補う ---------------------------------------------------
        For i = 1 To w_Cnt
            ' Page number of the koma this box refers to.
            w_Key = G_KomaLayTb(CA_KmL_PageNo, G_BoxLayTb(CA_BoxKomaTNo, i)) '駒番号
            w_Key = "P" & Right("000000" & w_Key, 6)
            ' Base key of page then own row, for example page 3 and row 4 give "P000003A000004".
            G_BoxLayTb(CA_BoxChainKey, i) = w_Key & "A" & Right("000000" & i, 6)   ' 57 連結キー
        Next

        'ツリーの連結キー順(1->4->6->12)に並べ替える
        For i = 1 To w_Cnt
            ' A row with no mother but with a child heads a chain.
            If G_BoxLayTb(CA_BoxMumNo, i) < 0 And G_BoxLayTb(CA_BoxKidNo, i) >= 0 Then
                k = 0
                w_Chainkey = i
                w_Line = G_BoxLayTb(CA_BoxChainKey, i)
                Do
                    ' Every chain member takes the head's key plus a running number, so for head 1
                    ' linking to 4 and then 6, the rows end in 000000, 000001 and 000002 and sort
                    ' together in link order.
                    G_BoxLayTb(CA_BoxChainKey, w_Chainkey) = w_Line & Right("000000" & k, 6)
                    k = k + 1
                    w_Chainkey = G_BoxLayTb(CA_BoxKidNo, w_Chainkey)
                    ' A negative child link ends the chain.
                    If w_Chainkey < 0 Then Exit Do
                Loop
            End If
        Next

        '--- そのままソートするとばらんばらんに並ぶので
        For i = 1 To w_Cnt
            ' The key comes first, so it decides the order, and the remaining fields only break
            ' ties.
            MySortRec(i) = G_BoxLayTb(CA_BoxChainKey, i)
            For j = 0 To CA_BoxTSize
                MySortRec(i) = MySortRec(i) & vbTab & G_BoxLayTb(j, i)
            Next
        Next

        QSort(MySortRec, 1, w_Cnt)
        For i = 1 To w_Cnt
            w_piece = Split(MySortRec(i), vbTab)
            For j = 0 To CA_BoxTSize
                ' Piece 0 is the key, so column j is piece j+1.
                w_Line = w_piece(j + 1)
                ' An empty field becomes 0 in numeric columns and stays empty in string columns.
                If w_Line = "" Then
                    Select Case BoxTypeTb(j)
                        Case C_Int
                            G_BoxLayTb(j, i) = 0
                        Case C_Lng
                            G_BoxLayTb(j, i) = 0&
                        Case Else   'string
                            G_BoxLayTb(j, i) = w_Line
                    End Select
                Else
                    Select Case BoxTypeTb(j)
                        Case C_Int
                            ' Multiplying by 1 turns the text into a number before CInt.
                            G_BoxLayTb(j, i) = CInt(w_Line * 1)
                        Case C_Lng
                            G_BoxLayTb(j, i) = CLng(w_Line * 1)
                        Case Else   'string
                            G_BoxLayTb(j, i) = w_Line
                    End Select
                End If
            Next
        Next

        F_QuitIfError("F_SortBoxByChainOrder")

    End Function

    '================================================================
    '  F_SortBoxByNameOrder / Box Infomationデータを名称順にソート
    '================================================================
    Public Function F_SortBoxByNameOrder()
        '================================================================
        Dim i
        Dim j As Integer
        Dim w_piece(), w_Line, w_Cnt

        On Error Resume Next    'To prevent quit
        Err.Clear()

        '--- そのままソートするとばらんばらんに並ぶので
        w_Cnt = UBound(G_BoxInfo, 2)
        ReDim MySortRec(w_Cnt)
        '    G_BoxInfo(,)     ﾎﾞｯｸｽ表示情報　2018/2/1
        For i = 1 To w_Cnt
            ' Zero-padding to four digits makes text order match numeric order, so 7 becomes
            ' "0007" and sorts before "0012".
            MySortRec(i) = Right("0000" & G_BoxInfo(CA_BoxKomaTNo, i), 4) & vbTab     'ソートキー
            MySortRec(i) = MySortRec(i) & G_BoxInfo(CA_BoxName, i)
            For j = 0 To CA_BoxTSize
                MySortRec(i) = MySortRec(i) & vbTab & G_BoxInfo(j, i)
            Next
        Next
        '--- Sorting Rec Data ------------------------------------
        QSort(MySortRec, 1, w_Cnt)

        For i = 1 To w_Cnt
            w_piece = Split(MySortRec(i), vbTab)
            For j = 0 To CA_BoxTSize
                ' Pieces 0 and 1 are the koma number and the name, so column j is piece j+2.
                w_Line = w_piece(j + 2)
                If w_Line = "" Then
                    Select Case BoxTypeTb(j)
                        Case C_Int
                            G_BoxInfo(j, i) = 0
                        Case C_Lng
                            G_BoxInfo(j, i) = 0&
                        Case Else   'string
                            G_BoxInfo(j, i) = w_Line
                    End Select
                Else
                    Select Case BoxTypeTb(j)
                        Case C_Int
                            G_BoxInfo(j, i) = CInt(w_Line * 1)
                        Case C_Lng
                            G_BoxInfo(j, i) = CLng(w_Line * 1)
                        Case Else   'string
                            G_BoxInfo(j, i) = w_Line
                    End Select
                End If
            Next
        Next
        F_QuitIfError("F_SortBoxByNameOrder")

    End Function

    ' ***********************************
    '  Quick Sort
    '     s = 基準となるデータレコードの値
    '       i = カウンタ
    '       j = カウンタ
    '    T = データレコードの値（Tempを意味する）
    ' ***********************************
    Public Sub QSort(ByVal d(), ByVal l, ByVal r)

        ' Arrays are reference types, so swaps made through ByVal d() still change the caller's
        ' array.
        Dim T, i, j, s

        ' The middle element is the pivot, and comparison works on the whole record strings.
        s = d((l + r) \ 2)
        i = l
        j = r
        Do
            '-- s以上の値をもつ位置を探す（ｉカウンタ）
            Do While d(i) < s
                i = i + 1
            Loop
            '-- s以下の値をもつ位置を探す（ｊカウンタ）
            Do While d(j) > s
                j = j - 1
            Loop
            '-- もし「ｉ>=ｊ」だったら抜ける
            If i >= j Then Exit Do
            '-- 交換する
            T = d(i)
            d(i) = d(j)
            d(j) = T
            '-- ｉカウンタを更に１つ進める
            i = i + 1
            '-- ｊカウンタを一つ戻す
            j = j - 1
        Loop
        ' The part left of i and the part right of j are sorted recursively, and only when they
        ' hold more than one element.
        If l < i - 1 Then
            Call QSort(d, l, i - 1)
        End If
        If r > j + 1 Then
            Call QSort(d, j + 1, r)
        End If

    End Sub

End Module
