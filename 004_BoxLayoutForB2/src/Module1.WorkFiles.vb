' Converts box layout table values from G_BoxLayTb into text for the work files. F_OutWorkF
' normalizes one cell by its converter code and appends it, prefixed by a tab, to the already open
' G_WorkF. F_WriteTmpTextFile and F_MakeChainedTextFile each write one box's text to a new Unicode
' file, turning the full-width "￥ｎ" marker into CRLF, and return that file's path in double
' quotes. Each function runs under On Error Resume Next and leaves error handling to F_QuitIfError
' at its end.
Partial Module Module1

    'CA_xxx:カラム番号 (BoxDef.txtのカラムに対応)


    '------------------------------------------------------------------------------------
    'F_OutWorkF:ワーク用テキストファイルに値を出力する関数
    'Fix(x) は、小数点第1位から小数点以下をすべて切り捨てた「整数」を返します。
    'Fix(1.5) ⇒ 1, Fix(-1.5) ⇒ -1
    'コンバーター ⇒ 0:文字列, 1:整数, 2:真偽, 3:文字列（必ず””で括る）,4:三面座標値
    Public Function F_OutWorkF(A_ItemNo, A_BoxDefTbCnt, A_Converter)

        On Error Resume Next

        Err.Clear()     'エラークリア

        Dim LP_OutWork

        LP_OutWork = G_BoxLayTb(A_ItemNo, A_BoxDefTbCnt)

        Select Case A_Converter

            Case 2      '（真：true, 偽：false）

                '左右反転、上下反転の場合、ボックスのテキストが未定義または空文字列だったら、f（ななめ）として扱うという。
                If (A_ItemNo = CA_BoxFlipH Or A_ItemNo = CA_BoxFlipV) Then
                    ' Flip values that are Nothing or empty become "f", so they are written as "f"
                    ' rather than "t".
                    If (IsNothing(LP_OutWork) Or LP_OutWork = "") Then LP_OutWork = "f"  'ななめとする
                End If

                ' Only the lowercased first character decides the result, e.g. "True" gives "t"
                ' and "縦書き" gives "f".
                LP_OutWork = LCase(Left(LP_OutWork, 1))

                Select Case LP_OutWork

                    Case "f", "な", "無", "縦"
                        LP_OutWork = "f"
                    Case Else
                        LP_OutWork = "t"

                End Select

            Case 1

                If LP_OutWork = 0 Then
                    LP_OutWork = 0
                Else
                    ' Fix truncates toward zero, e.g. 3.7 gives 3 and -1.5 gives -1.
                    LP_OutWork = Fix(LP_OutWork)
                End If

            Case 4

                If LP_OutWork = 0 Then
                    ' A zero coordinate is written as 1000 instead of 0.
                    LP_OutWork = 1000
                Else
                    LP_OutWork = Fix(LP_OutWork)
                End If

            Case 3      'ヌル

                If LP_OutWork = "" Then
                    ' An empty value is written as the quoted text "なし".
                    LP_OutWork = Chr(34) & "なし" & Chr(34)
                Else
                    LP_OutWork = Chr(34) & LP_OutWork & Chr(34)
                End If

            Case 0
                ' Text that is already quoted is kept as is, otherwise "abc" is wrapped as "abc"
                ' with quotes.
                If Left(LP_OutWork, 1) = Chr(34) And Right(LP_OutWork, 1) = Chr(34) Then
                    'OK
                Else
                    LP_OutWork = Chr(34) & LP_OutWork & Chr(34)
                End If

        End Select

        'ワーク出力
        G_WorkF.Write(vbTab)
        ' Each value is preceded by a tab, so successive calls build tab-separated fields on one
        ' line.
        G_WorkF.Write(LP_OutWork)


        F_OutWorkF = True
        F_QuitIfError("F_OutWorkF")

    End Function


    '------------------------------------------------------------------------------------
    'F_WriteTmpTextFile:ボックスに値を出力する関数
    Public Function F_WriteTmpTextFile(A_BoxLayTbCnt)

        On Error Resume Next

        Err.Clear()     'エラークリア

        Dim LP_wrk
        Dim WrkFile
        Dim FileNames
        Dim wrkStr()
        Dim wrkItx


        'ワークファイル生成
        WrkFile = G_work_folder & "WrkBox" & Right(("0000000" & G_FileNo), 8) & ".txt"
        ' The name is built before the counter is advanced, e.g. G_FileNo 12 gives
        ' WrkBox00000012.txt and the next call uses 13.
        G_FileNo = G_FileNo + 1

        'ファイルオープン
        FileNames = G_fso.OpenTextFile(WrkFile, ForWriting, True, C_Unicode)  'CreateIfNotExists

        'TXLBOX配列参照
        wrkStr = Split(G_BoxLayTb(CA_BoxText, A_BoxLayTbCnt), "￥ｎ")

        '文字列中のTXLBOX削除
        For wrkItx = 0 To UBound(wrkStr)
            ' Lines starting with <"LBox"> are blanked but still kept as empty lines in the join.
            If Left(wrkStr(wrkItx), Len("<""LBox"">")) = "<""LBox"">" Then
                wrkStr(wrkItx) = ""
            End If

        Next

        LP_wrk = Join(wrkStr, vbCrLf)

        'ワーク出力
        FileNames.Write(LP_wrk)
        FileNames.Close()
        FileNames = Nothing

        F_WriteTmpTextFile = Chr(34) & WrkFile & Chr(34)

        F_QuitIfError("F_WriteTmpTextFile")


    End Function


    '------------------------------------------------------------------------------------
    'F_MakeChainedTextFile:endfile出力用補正テキストファイル出力関数
    Public Function F_MakeChainedTextFile(A_BoxLayTbCnt)

        On Error Resume Next

        Err.Clear()     'エラークリア

        Dim wFp
        Dim WrkFile = ""
        Dim cnt

        'TXLBOXに記録されている仕込み材料テキストファイル名の設定
        For cnt = 1 To 9999999
            WrkFile = G_work_folder & "WrkChain" & Right(("0000000" & cnt), 8) & ".txt"
            ' Uses the first number not yet taken, e.g. if files 1 and 2 exist it writes
            ' WrkChain00000003.txt.
            If G_fso.FileExists(WrkFile) = False Then Exit For
        Next

        'ファイルオープン
        wFp = G_fso.OpenTextFile(WrkFile, ForWriting, True, C_Unicode)  'CreateIfNotExists

        ' The whole text is written, and unlike F_WriteTmpTextFile the <"LBox"> lines are not
        ' removed.
        wFp.Write(Replace(G_BoxLayTb(CA_BoxText, A_BoxLayTbCnt), "￥ｎ", vbCrLf))

        wFp.Close()
        wFp = Nothing

        F_MakeChainedTextFile = Chr(34) & WrkFile & Chr(34)


        F_QuitIfError("F_MakeChainedTextFile")


    End Function

End Module
