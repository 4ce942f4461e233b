Partial Module Module1

    ''' <summary>
    ''' Row numbers in the box tables. CA_BoxText is the row F_Save_BoxLayTbl skips and
    ''' F_SaveText_BoxLayTb writes alone, and CA_BoxFigID is the second key F_Find_BoxLayTbl tries.
    ''' </summary>
    Private Const CA_BoxAkiOutTop As Integer = 17
    Private Const CA_BoxText As Integer = 38
    Private Const CA_BoxFigID As Integer = 65

    ''' <summary>
    ''' Appends one column to G_KomaLayTb for the koma named by a tag and returns its index, which
    ''' Main keeps as the current koma. Size comes from the koma definition of the same name, or
    ''' from a page grid cell when there is none. Master, section and direction carry over from the
    ''' previous column. Errors are suppressed until the closing F_QuitIfError call.
    ''' </summary>
    Public Function F_Extend_KomaLayTbl(ByVal A_KomaName As Object) As Object
        On Error Resume Next : Err.Clear()

        Dim I_KomaInfoCnt, loopCnt As Integer
        Dim I_KomaLayTbCnt As Object

        I_KomaLayTbCnt = UBound(G_KomaLayTb, 2) + 1
        ' ReDim Preserve can only grow the last dimension. Rows stay 0..16 and one koma column is
        ' added.
        ReDim Preserve G_KomaLayTb(CA_KmL_Size, I_KomaLayTbCnt)
        loopCnt = 1
        I_KomaInfoCnt = 1
        G_KomaLayTb(CA_KmL_KomaName, I_KomaLayTbCnt) = A_KomaName
        '名前←→配置シートにコマ名が無ければコマ割編集シートのコマ名に紐付けて探す
        For I_KomaInfoCnt = 1 To UBound(G_KomaInfo, 2)
            ' The search starts at column 1, so column 0 of G_KomaInfo is never matched. A match
            ' exits with I_KomaInfoCnt on that column. Otherwise the loop leaves it one past the
            ' upper bound, and the fallback test below relies on that value.
            If G_KomaLayTb(CA_KmL_KomaName, I_KomaLayTbCnt) = G_KomaInfo(CA_KomName, I_KomaInfoCnt) Then
                G_KomaLayTb(CA_KmL_W, I_KomaLayTbCnt) = G_KomaInfo(CA_KomW, I_KomaInfoCnt)
                G_KomaLayTb(CA_KmL_H, I_KomaLayTbCnt) = G_KomaInfo(CA_KomH, I_KomaInfoCnt)
                G_KomaLayTb(CA_KmL_VW, I_KomaLayTbCnt) = 0
                G_KomaLayTb(CA_KmL_VH, I_KomaLayTbCnt) = 0
                ' PgTNo is the page definition column that F_Save_KomaLayTbl later reads grid
                ' sizes from.
                G_KomaLayTb(CA_KmL_PgTNo, I_KomaLayTbCnt) = G_KomaInfo(CA_PgStyleNo, I_KomaInfoCnt)
                Exit For
            End If
        Next
        '名前←→配置シートにコマ名が無ければコマ割シートの柱ノンブルに紐付けて探す
        If I_KomaInfoCnt > UBound(G_KomaInfo, 2) Then
            ' The fallback takes the first page definition with a non-empty style name: its column
            ' becomes PgTNo and its grid cell becomes the koma size. If no page has a style name,
            ' these columns stay unset.
            For loopCnt = 1 To UBound(G_PageInfo, 2)
                If G_PageInfo(CA_PgStyleName, loopCnt) <> "" Then
                    G_KomaLayTb(CA_KmL_PgTNo, I_KomaLayTbCnt) = loopCnt
                    G_KomaLayTb(CA_KmL_W, I_KomaLayTbCnt) = G_PageInfo(CA_PgGridW, loopCnt)
                    G_KomaLayTb(CA_KmL_H, I_KomaLayTbCnt) = G_PageInfo(CA_PgGridH, loopCnt)
                    G_KomaLayTb(CA_KmL_VW, I_KomaLayTbCnt) = 0
                    G_KomaLayTb(CA_KmL_VH, I_KomaLayTbCnt) = 0
                    Exit For
                End If
            Next
        End If
        '以下全てに通用（仮組み用からコピー
        G_KomaLayTb(CA_KmL_MasterName, I_KomaLayTbCnt) = G_KomaLayTb(CA_KmL_MasterName, I_KomaLayTbCnt - 1)

        ' An empty section on the previous column falls back to the /s: section. Otherwise the
        ' previous value is inherited, so every column after the first set one shares it.
        If G_KomaLayTb(CA_KmL_SectionName, I_KomaLayTbCnt - 1) = "" Then
            G_KomaLayTb(CA_KmL_SectionName, I_KomaLayTbCnt) = G_b2_section
        Else
            G_KomaLayTb(CA_KmL_SectionName, I_KomaLayTbCnt) = G_KomaLayTb(CA_KmL_SectionName, I_KomaLayTbCnt - 1)
        End If

        If G_KomaLayTb(CA_KmL_LayoutDir, I_KomaLayTbCnt - 1) = "" Then
            ' loopCnt is still 1 when a koma name matched above, so this reads page column 1.
            ' Otherwise it is the page found by the fallback loop.
            G_KomaLayTb(CA_KmL_LayoutDir, I_KomaLayTbCnt) = G_PageInfo(CA_PgLayDir, loopCnt)
        Else
            G_KomaLayTb(CA_KmL_LayoutDir, I_KomaLayTbCnt) = G_KomaLayTb(CA_KmL_LayoutDir, I_KomaLayTbCnt - 1)
        End If

        ' A page of 0 here is replaced later by Main's inheritance pass with the previous row's
        ' page.
        G_KomaLayTb(CA_KmL_PageNo, I_KomaLayTbCnt) = G_CurrPageNo

        '-----関数正常終了------
        F_Extend_KomaLayTbl = I_KomaLayTbCnt
        Call F_QuitIfError("F_Extend_KomaLayTbl")
    End Function

    ''' <summary>
    ''' Copies every G_BoxInfo column whose koma index equals a koma definition with this koma's
    ''' name, and repoints each copy at the layout column. The outer loop does not stop at the first
    ''' name match, so duplicate definitions contribute boxes too. Returns the last appended column,
    ''' which becomes Main's current box, or 0 when nothing was copied.
    ''' </summary>
    Public Function F_Extend_BoxLayTbl(ByVal A_KomaLayTbCnt As Object) As Object
        On Error Resume Next : Err.Clear()

        Dim I_BoxLayTbCnt As Object
        Dim loopCnt, LoopCnt2, LoopCnt3 As Object
        Dim O_BoxLayTbCnt As Object
        O_BoxLayTbCnt = 0

        For loopCnt = 1 To UBound(G_KomaInfo, 2)

            ' 作成中のコマと同じコマ名なら
            If G_KomaInfo(CA_KomName, loopCnt) = G_KomaLayTb(CA_KmL_KomaName, A_KomaLayTbCnt) Then

                ' コマ順からマス(boX)のインフォを確かめるために
                For LoopCnt2 = 1 To UBound(G_BoxInfo, 2)

                    If G_BoxInfo(CA_BoxKomaTNo, LoopCnt2) = loopCnt Then

                        ' Each matching definition grows the table by one column, so box order
                        ' follows G_BoxInfo order.
                        I_BoxLayTbCnt = UBound(G_BoxLayTb, 2) + 1 ' 列を広げる
                        ' Rows 0..66 must match the copy loop below, so G_BoxInfo needs at least
                        ' 67 rows.
                        ReDim Preserve G_BoxLayTb(CA_BoxTSize, I_BoxLayTbCnt) ' 広げたスペースに
                        For LoopCnt3 = 0 To CA_BoxTSize
                            G_BoxLayTb(LoopCnt3, I_BoxLayTbCnt) = G_BoxInfo(LoopCnt3, LoopCnt2)
                        Next

                        ' This overwrite comes after the copy, so the box refers to the layout
                        ' koma column rather than to the definition index it was copied with.
                        G_BoxLayTb(CA_BoxKomaTNo, I_BoxLayTbCnt) = A_KomaLayTbCnt
                        O_BoxLayTbCnt = I_BoxLayTbCnt

                    End If
                Next
            End If
        Next loopCnt

        ' コマ内のマスの範囲を作ってる
        For I_BoxLayTbCnt = 1 To UBound(G_BoxLayTb, 2)

            ' Rows with no numeric koma index fall into the empty branch and are left alone.
            If IsDBNull(G_BoxLayTb(CA_BoxKomaTNo, I_BoxLayTbCnt)) = True _
            Or IsNumeric(G_BoxLayTb(CA_BoxKomaTNo, I_BoxLayTbCnt)) = False Then
            Else

                If G_BoxLayTb(CA_BoxKomaTNo, I_BoxLayTbCnt) = A_KomaLayTbCnt Then

                    ' A box whose width or height equals the koma's gets -1, the same value a
                    ' newly created box receives in F_Find_BoxLayTbl.
                    If G_BoxLayTb(CA_BoxWidth, I_BoxLayTbCnt) = G_KomaLayTb(CA_KmL_W, A_KomaLayTbCnt) Then
                        G_BoxLayTb(CA_BoxWidth, I_BoxLayTbCnt) = -1
                    End If
                    If G_BoxLayTb(CA_BoxHeight, I_BoxLayTbCnt) = G_KomaLayTb(CA_KmL_H, A_KomaLayTbCnt) Then
                        G_BoxLayTb(CA_BoxHeight, I_BoxLayTbCnt) = -1
                    End If
                End If
            End If

        Next I_BoxLayTbCnt

        '-----関数正常終了------
        F_Extend_BoxLayTbl = O_BoxLayTbCnt
        Call F_QuitIfError("F_Extend_BoxLayTbl")
    End Function

    'A_KomaLayTbCnt行のマス(boX)の番号検索とマスのNo.取得
    '正常終了すれば番号を返す
    Public Function F_Find_BoxLayTbl(ByVal A_KomaLayTbCnt As Object, ByVal A_BoxName As Object) As Object
        ' Returns the box column for a name within one layout koma. The search runs from the end,
        ' so the latest matching column wins. Main flushes pending text before calling this and
        ' sets the output flag on the result.
        On Error Resume Next : Err.Clear()

        Dim loopCnt As Object
        Dim O_BoxLayTbCnt As Object
        O_BoxLayTbCnt = 0
        ' 新しく作成した小/マスのコマ部分を探す
        For loopCnt = UBound(G_BoxLayTb, 2) To 1 Step -1
            ' 小/マスのコマ部分に情報が入っていることや、同じコマ名であることを確認、そのときのマス名も同じなら
            If IsNumeric(G_BoxLayTb(CA_BoxKomaTNo, loopCnt)) Then
                ' Both the koma index and the name must match, so equal box names under different
                ' komas stay separate.
                If G_BoxLayTb(CA_BoxKomaTNo, loopCnt) = A_KomaLayTbCnt _
                And G_BoxLayTb(CA_BoxName, loopCnt) = A_BoxName Then

                    O_BoxLayTbCnt = loopCnt
                    Exit For
                End If
            End If
        Next

        ' A name starting with "F" is also tried as a figure ID before a new box is made.
        If O_BoxLayTbCnt = 0 And Left(A_BoxName, 1) = "F" Then
            For loopCnt = UBound(G_BoxLayTb, 2) To 1 Step -1
                ' 小/マスのコマ部分に情報が入っていることや、同じコマ名であることを確認、そのときのマス名も同じなら
                If IsNumeric(G_BoxLayTb(CA_BoxKomaTNo, loopCnt)) Then
                    If G_BoxLayTb(CA_BoxKomaTNo, loopCnt) = A_KomaLayTbCnt _
                    And G_BoxLayTb(CA_BoxFigID, loopCnt) = A_BoxName Then

                        O_BoxLayTbCnt = loopCnt
                        Exit For
                    End If
                End If
            Next
        End If

        ' With no match, a new box column is appended, so this function returns 0 only if an error
        ' occurs.
        If O_BoxLayTbCnt = 0 Then
            ' A new box gets only name, koma, size markers and page table. All other rows stay
            ' empty until later tag lines fill them through F_Save_BoxLayTbl.
            loopCnt = UBound(G_BoxLayTb, 2) + 1
            ReDim Preserve G_BoxLayTb(CA_BoxTSize, loopCnt)

            G_BoxLayTb(CA_BoxName, loopCnt) = A_BoxName
            G_BoxLayTb(CA_BoxKomaTNo, loopCnt) = A_KomaLayTbCnt
            G_BoxLayTb(CA_BoxWidth, loopCnt) = -1
            G_BoxLayTb(CA_BoxHeight, loopCnt) = -1
            G_BoxLayTb(CA_BoxPgTNo, loopCnt) = G_KomaLayTb(CA_KmL_PgTNo, A_KomaLayTbCnt)
            O_BoxLayTbCnt = loopCnt
        End If

        F_Find_BoxLayTbl = O_BoxLayTbCnt
        Call F_QuitIfError("F_Find_BoxLayTbl")
    End Function

    ''' <summary>
    ''' Merges the current tag line (G_KomaLayLine) into the layout column A_KomaLayTbCnt. A
    ''' position spec is parsed only when the Y field holds "$未計算$", and every non-empty field is
    ''' then copied and cleared.
    ''' </summary>
    Public Function F_Save_KomaLayTbl(ByVal A_KomaLayTbCnt As Object) As Object
        On Error Resume Next : Err.Clear()
        On Error Resume Next
        Dim I_KomaInfoCnt, loopCnt As Object
        Dim KNo, V_n, V_m As Object
        Dim WkAry() As Object

        ' Despite its name, I_KomaInfoCnt holds the page definition column, used below to read the
        ' grid.
        I_KomaInfoCnt = G_KomaLayTb(CA_KmL_PgTNo, A_KomaLayTbCnt)
        '位置・大きさ情報を配置シートから保存(F_Store)
        Call F_StoreKomaLay(6)
        Call F_StoreKomaLay(7)
        Call F_StoreKomaLay(8)
        Call F_StoreKomaLay(9)
        Call F_StoreKomaLay(11)
        Call F_StoreKomaLay(12)

        If G_KomaLayLine(CA_KmL_Y) = "$未計算$" Then
            G_K = G_KomaLayLine(CA_KmL_X)

            Call SetTmpArrayNo4TateGumi(A_KomaLayTbCnt)

            ' The column numbers come from SetTmpArrayNo4TateGumi, so G_W and G_H read columns 7
            ' and 8 in horizontal layouts and 8 and 7 in vertical ones.
            G_W = G_PageInfo(G_PgGridW, I_KomaInfoCnt)
            G_H = G_PageInfo(G_PgGridH, I_KomaInfoCnt)
            G_M = G_PageInfo(G_PgGridM, I_KomaInfoCnt)
            G_N = G_PageInfo(G_PgGridN, I_KomaInfoCnt)

            ' These are cleared so that the copy loop below does not write the raw position text
            ' over the coordinates just computed.
            G_KomaLayLine(CA_KmL_X) = ""
            G_KomaLayLine(CA_KmL_Y) = ""

            '===コマ数指定とx:y指定
            If InStr(1, G_K, ",") >= 1 Then
                ' Only the first two parts are read. They go to the fixed CA_KmL_X and CA_KmL_Y
                ' columns, not the direction-dependent G_KmL_* ones, and each is clamped to twice
                ' the page size either way.
                WkAry = Split(G_K, ",")
                ' If either part is not numeric, no position is stored and the "$位置確定済み$" flag is
                ' not set.
                If IsNumeric(WkAry(0)) And IsNumeric(WkAry(1)) Then

                    G_KomaLayTb(CA_KmL_X, A_KomaLayTbCnt) = F_MinMaxL(WkAry(0), -2 * G_MaxPageW, 2 * G_MaxPageW)
                    G_KomaLayTb(CA_KmL_Y, A_KomaLayTbCnt) = F_MinMaxL(WkAry(1), -2 * G_MaxPageH, 2 * G_MaxPageH)
                    G_KomaLayTb(CA_KmL_Status, A_KomaLayTbCnt) = "$位置確定済み$"
                End If
            ElseIf InStr(1, G_K, ":") >= 1 Then
                WkAry = Split(G_K, ":")
                ' Row and column are entered from 1 and passed with bounds 1..G_N and 1..G_M. The
                ' minus one makes them 0-based, so "1:1" lands at 0,0.
                V_n = F_MinMaxEVal(WkAry(0), 1, G_N) - 1
                V_m = F_MinMaxEVal(WkAry(1), 1, G_M) - 1

                ' The row:column form writes through G_KmL_Y and G_KmL_X, so in vertical layouts
                ' the values land in swapped columns.
                G_KomaLayTb(G_KmL_Y, A_KomaLayTbCnt) = V_n * G_H
                G_KomaLayTb(G_KmL_X, A_KomaLayTbCnt) = V_m * G_W

                G_KomaLayTb(CA_KmL_Status, A_KomaLayTbCnt) = "$位置確定済み$"
            Else
                ' A plain cell number is clamped to 1..G_M*G_N before the grid position is
                ' computed.
                KNo = F_MinMaxEVal(G_K, 1, G_M * G_N)
                ' Cell numbers count across each row, then down. With G_M=4, G_N=3, G_W=50,
                ' G_H=80, cell 6 gives X=(5 Mod 4)*50=50 and Y=(Int(5/4) Mod 3)*80=80.
                G_KomaLayTb(G_KmL_X, A_KomaLayTbCnt) = ((KNo - 1) Mod G_M) * G_W
                G_KomaLayTb(G_KmL_Y, A_KomaLayTbCnt) = (Int((KNo - 1) / G_M) Mod G_N) * G_H
                G_KomaLayTb(CA_KmL_Status, A_KomaLayTbCnt) = "$位置確定済み$"
            End If
        End If

        'コマ大によって、入力されていればそれ以前の中小の値でも上書き
        For loopCnt = 0 To CA_KmL_Size
            ' DBNull or Nothing fields are skipped. Numeric fields are copied even when zero, and
            ' text is copied only when non-empty. Clearing each copied field keeps the value from
            ' being applied again on the next tag line.
            If IsDBNull(G_KomaLayLine(loopCnt)) = True Then
            Else
                If IsNothing(G_KomaLayLine(loopCnt)) = True Then
                Else
                    If IsNumeric(G_KomaLayLine(loopCnt)) Then
                        G_KomaLayTb(loopCnt, A_KomaLayTbCnt) = G_KomaLayLine(loopCnt)
                        G_KomaLayLine(loopCnt) = ""
                    Else
                        If G_KomaLayLine(loopCnt) <> "" Then
                            G_KomaLayTb(loopCnt, A_KomaLayTbCnt) = G_KomaLayLine(loopCnt)
                            G_KomaLayLine(loopCnt) = ""
                        End If
                    End If
                End If
            End If
        Next
        '-----関数正常終了------
        F_Save_KomaLayTbl = True
        Call F_QuitIfError("F_Save_KomaLayTbl")
    End Function

    'A_BoxLayTbCnt行の全てのセル(0<=Cell_No<=66、テキストを除く)を、配置シートの情報で上書き保存する
    Public Function F_Save_BoxLayTbl(ByVal A_BoxLayTbCnt As Object) As Object
        ' Same copy rule as F_Save_KomaLayTbl, applied to rows 0 through CA_BoxTSize of one box
        ' column.
        On Error Resume Next : Err.Clear()
        Dim loopCnt As Object

        '位置・大きさ情報を配置シートから更新
        '配置シートB5に入力されている文字があれば上書き
        For loopCnt = 0 To CA_BoxTSize
            If IsDBNull(G_BoxLayLine(loopCnt)) = True Then
            Else
                If IsNothing(G_BoxLayLine(loopCnt)) = True Then
                Else
                    ' The text row is skipped here. F_SaveText_BoxLayTb saves it separately.
                    If loopCnt = CA_BoxText Then
                    Else
                        If IsNumeric(G_BoxLayLine(loopCnt)) Then
                            G_BoxLayTb(loopCnt, A_BoxLayTbCnt) = G_BoxLayLine(loopCnt)
                            G_BoxLayLine(loopCnt) = ""
                        Else
                            If G_BoxLayLine(loopCnt) <> "" Then
                                G_BoxLayTb(loopCnt, A_BoxLayTbCnt) = G_BoxLayLine(loopCnt)
                                G_BoxLayLine(loopCnt) = ""
                            End If
                        End If
                    End If
                End If
            End If
        Next
        '-----関数正常終了------
        F_Save_BoxLayTbl = True
        Call F_QuitIfError("F_Save_BoxLayTbl")
    End Function

    ''' <summary>
    ''' Text replaces any earlier text in the box rather than appending to it. Main calls this
    ''' before moving the box counter and once after the loop, so each box keeps the last non-empty
    ''' text given while it was current.
    ''' </summary>
    Public Function F_SaveText_BoxLayTb(ByVal A_BoxLayTbCnt As Object) As Object
        On Error Resume Next : Err.Clear()
        Dim O_Result As Object

        '位置・大きさ情報を配置シートから更新
        '配置シートB5に入力されている文字があれば上書き
        O_Result = False
        ' This returns True only when non-empty text was copied.
        If G_BoxLayLine(CA_BoxText) <> "" Then
            G_BoxLayTb(CA_BoxText, A_BoxLayTbCnt) = G_BoxLayLine(CA_BoxText)
            G_BoxLayLine(CA_BoxText) = ""
            O_Result = True
        End If
        '-----関数正常終了------
        F_SaveText_BoxLayTb = O_Result
        Call F_QuitIfError("F_SaveText_BoxLayTb")
    End Function

End Module
