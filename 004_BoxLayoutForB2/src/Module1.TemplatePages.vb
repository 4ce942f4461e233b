' Builds a per-page table of master name, section and text-area bounds for the open document, then
' copies the origin of pages in the target section into globals and, when G_Delete_QBox is set,
' removes figures lying wholly inside those pages' text area. It then writes the body text to a
' Unicode file and imports it after activating G_b2_section. Both functions run under On Error
' Resume Next, so errors inside their loops only surface at the closing F_QuitIfError call.
' F_GetPageInfo_DelBox returns the number of pages found in the target section.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Module Module1

Function F_GetPageInfo_DelBox()
    On Error Resume Next
    Err.Clear()

    Dim i, b
    Dim oPage, Xs, Xe, oFig
    Dim Vo As Short
    Dim Page_w

    i = 1
    ' Pages are indexed 1 to Count in the table's second dimension, so column 0 stays unused.
    ReDim Preserve G_PageInfoTbl(CA_STblSize, G_B2Doc.Count)
    b = 0

    For i = 1 To G_B2Doc.Count

        G_PageInfoTbl(CA_MstName, i) = G_B2Doc.PageStructure.GetMasterName(i)
        G_PageInfoTbl(CA_SecName, i) = G_B2Doc.PageStructure.GetSection(i)

        oPage = G_B2Doc.MasterPages(G_PageInfoTbl(CA_MstName, i))

        G_PageInfoTbl(CA_YS, i) = oPage.Top
        ' YE and XE are far edges measured from the page origin, e.g. PageH 297 with a bottom
        ' margin of 20 gives 277.
        G_PageInfoTbl(CA_YE, i) = G_B2Doc.PageH - oPage.Bottom

        G_PageInfoTbl(CA_XS, i) = oPage.Left
        G_PageInfoTbl(CA_XE, i) = G_B2Doc.PageW - oPage.Right

        '当該ページが見開きページのとき、右ページのXs,Xe
        If oPage.IsMihiraki = True Then
            Page_w = i Mod 2
            ' On spread masters the margins are mirrored on one side: even pages when Toji is
            ' True, odd pages when it is False, e.g. page 3 with Toji False gives 3 Mod 2 = 1 and
            ' swaps Left and Right.
            If (G_B2Doc.Toji = True And Page_w = 0) Or (G_B2Doc.Toji = False And Page_w = 1) Then
                G_PageInfoTbl(CA_XS, i) = oPage.Right
                G_PageInfoTbl(CA_XE, i) = G_B2Doc.PageW - oPage.Left
            End If
        End If

        ' Each matching page overwrites the globals, so the last page of the section wins, while b
        ' counts the matches.
        If G_PageInfoTbl(CA_SecName, i) = G_b2_section Then
            G_b2_master = G_PageInfoTbl(CA_MstName, i)
            G_PageY = G_PageInfoTbl(CA_YS, i)
            G_KisuuPageX = G_PageInfoTbl(CA_XS, i)
            G_GusuuPageX = G_PageInfoTbl(CA_XS, i)

            b = b + 1

            ' For spread masters the odd and even X origins come straight from the Right and Left
            ' margins, chosen by Toji rather than by this page's parity.
            If oPage.IsMihiraki = True Then
                Xs = oPage.Right
                Xe = oPage.Left
                If G_B2Doc.Toji = True Then
                    G_KisuuPageX = Xe
                    G_GusuuPageX = Xs
                Else
                    G_KisuuPageX = Xs
                    G_GusuuPageX = Xe
                End If
            End If

            If G_Delete_QBox = True Then

                '台紙に作成された枠を削除
                With G_B2Doc.Pages.Item(i)
                    .Activate()

                    ' Walking backwards keeps the indexes of unvisited figures valid after
                    ' Remove(Vo).
                    For Vo = .Figures.Count - 1 To 0 Step -1

                        .Figures.Item(Vo).Activate()

                        oFig = .Figures.Item(Vo)

                        ' Figures that touch or cross the margins fail this test and are kept.
                        If oFig.Top >= G_PageInfoTbl(CA_YS, i) And oFig.Bottom <= G_PageInfoTbl(CA_YE, i) And _
                         oFig.Left2 >= G_PageInfoTbl(CA_XS, i) And oFig.Right2 <= G_PageInfoTbl(CA_XE, i) Then

                            F_LogOut("台紙Box削除（Nombre, Xs,Ys,Xe,Ye）=（" & i & "," & oFig.Left2 & "," & oFig.Top & "," & oFig.Right2 & "," & oFig.Bottom & "）")
                            F_LogOut("台紙Box削除（Nombre, PAGE       ）=（" & i & "," & G_PageInfoTbl(CA_XS, i) & "," & G_PageInfoTbl(CA_YS, i) & "," & G_PageInfoTbl(CA_XE, i) & "," & G_PageInfoTbl(CA_YE, i) & "）")
                            .Figures.Remove(Vo)

                        End If

                    Next
                End With

            End If

        End If

    Next

    F_QuitIfError("F_GetPageInfo_DelBox") 'エラーチェック処理

    F_GetPageInfo_DelBox = b 'セクション内のページ数

End Function


Function F_ImportHonbun()
    'ページ情報収集
    On Error Resume Next
    Err.Clear()

    If G_HonbunText <> "" Then
        ' With create set this overwrites the file or creates it.
        G_WorkF = G_fso.OpenTextFile(G_MainTxtF, ForWriting, True, C_Unicode)

        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_MainTxtF=" & G_MainTxtF & ")" & Err.Description)
        Else
            F_LogOut("８．本文流し込み用ファイル「" & G_MainTxtF & "」出力")
        End If

        ' Literal "￥ｎ" markers in the text become CRLF line breaks in the file.
        G_WorkF.Write(Replace(CStr(G_HonbunText), "￥ｎ", vbCrLf))

        G_WorkF.Close()
        G_WorkF = Nothing

    Else
        F_LogOut("８．本文流し込み用ファイルなし")
    End If

    If G_HonbunText <> "" Then
        F_LogOut("セクション指定「" & G_b2_section & "」")

        'セクションを有効にする
        Err.Clear()
        On Error Resume Next
        G_B2Doc.PageStructure.Activate(G_b2_section)
        If Err.Number <> 0 Then
            F_msg_quit("Error of Activating section（" & G_b2_section & ")Err." & Err.Number & ":" & Err.Description & "）")
        End If

        F_LogOut("本文インポート開始「" & G_MainTxtF & "」")
        G_B2Doc.ImportText(G_MainTxtF)

        G_B2Doc.RealTimeComp = True

        ' Each CompError entry from 0 to Count-1 is logged as its number and message.
        If G_appMCB2.CompError.Count > 0 Then
            F_LogOut("▲[MCSmart.Application]本文インポート時にエラーが発生しました。")
            F_LogOut(vbTab & "ファイル名：" & G_MainTxtF)
            F_LogOut(vbTab & "エラーの詳細は，以下の通りです。")
            Dim n
            For n = 0 To G_appMCB2.CompError.Count - 1 Step 1
                F_LogOut(Chr(9) & G_appMCB2.CompError.GetErrNo(CInt(n)) & "，" & G_appMCB2.CompError.GetErrString(CInt(n)))
            Next
        Else
            F_LogOut("本文のインポート正常終了。")
        End If

        G_B2Doc.RealTimeComp = False
    Else
        F_LogOut("本文のインポートなし")
    End If

    F_QuitIfError("F_ImportHonbun") 'エラーチェック処理

End Function

End Module
