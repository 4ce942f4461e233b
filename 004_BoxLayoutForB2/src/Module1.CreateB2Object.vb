' Starts an MCSmart application through COM, trying up to five times and quitting through
' F_msg_quit if every attempt fails. It then offers to close open documents, applies the G_visible
' and G_alert settings, and logs each step with F_LogOut. Finally it closes any open document
' named like the file in G_b2_template and stores that template in G_B2Doc, either newly opened or
' taken from the open documents.
Partial Module Module1
    Public Sub CreateB2Object()
        Dim i As Object, same_name As Integer
        Dim b
        Dim n()
        Dim obj_num As Integer

        ' ---- 新たなオブジェクト作成 ----主に Error of CreateObject対応
        obj_num = 5
        For i = 1 To obj_num
            Err.Clear()
            ' Failures are read from Err after each attempt instead of stopping the procedure.
            On Error Resume Next
            G_appMCB2 = CreateObject("MCSmart.Application")
            If Err.Number = 0 Then
                Exit For

            Else
                Call F_LogOut("Error of CreateObject(MCSmart.Application)：" & i & "回目（Err." & Err.Number & ":" & Err.Description & "）")
            End If
        Next
        ' i passes obj_num only when no attempt reached Exit For; success on the third try leaves
        ' i = 3.
        If i > obj_num Then
            F_msg_quit("MC-Smart起動エラー。異常終了。")
        End If

        ' 開いている文書確認
        If G_appMCB2.Documents.Count > 0 And G_keep_open = False Then
            If F_close_OKCancel() = vbOK Then
                Call F_LogOut("MC-Smart文書を全て閉じる")
                G_appMCB2.Documents.CloseAll
            Else
                F_msg_quit("MC-Smart文書を閉じずに、処理中断")
            End If
        End If

        G_appMCB2.Visible = G_visible
        If G_visible = True Then
            Call F_LogOut("MC-Smartの表示をセット")
        Else
            Call F_LogOut("MC-Smartを非表示にセット")
        End If

        G_appMCB2.DisplayAlerts = G_alert
        If G_alert = True Then
            Call F_LogOut("MC-Smartエラーメッセージの表示をセット")
        Else
            Call F_LogOut("MC-Smartエラーメッセージを非表示にセット")
        End If

        '文書名取得関数 書式パス\\ファイル名.拡張子より　 2016/04/18追加 
        n = Split(G_b2_template, "\")
        ' The last path segment is the file name, so "C:\dir\a.b2" gives "a.b2", compared
        ' case-insensitively below.
        b = n(UBound(n))

        If G_appMCB2.Documents.Count > 0 Then

            For i = 0 To G_appMCB2.Documents.Count - 1
                If LCase(G_appMCB2.Documents(CInt(i)).Name) = LCase(b) Then
                    G_appMCB2.Documents.Close(G_b2_template)
                    '--- 関数に変更　2016/04/18-------------------------------
                    Call F_LogOut("同名文書閉じる「" & b & "」")
                    Exit For
                End If
            Next
        End If
        '2017/9/6 処理上実施不要（同名文書を閉じるが故）　関数変更により追加2016/04/18-------------------------------
        n = Split(G_b2_template, "\")
        b = n(UBound(n))
        ' same_name becomes 1 only if a matching document is still open after the close above.
        same_name = 0
        If G_appMCB2.Documents.Count > 0 Then
            For i = 0 To G_appMCB2.Documents.Count - 1
                If LCase(G_appMCB2.Documents(CInt(i)).Name) = LCase(b) Then
                    same_name = 1
                    Exit For
                End If
            Next
        End If

        ' モデル文書を開く
        If same_name = 0 Then
            G_B2Doc = G_appMCB2.Documents.Open(G_b2_template)
            Call F_LogOut("MC-Smart文書オープン「" & G_b2_template & "」")
        Else
            G_B2Doc = G_appMCB2.Documents.Item(G_b2_template)
            Call F_LogOut("MC-Smart文書再オープン「" & G_b2_template & "」")
        End If

    End Sub
End Module
