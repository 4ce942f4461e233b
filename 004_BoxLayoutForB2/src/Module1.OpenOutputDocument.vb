' Creates an MC-Smart automation object, trying up to five times and quitting through F_msg_quit
' if every attempt fails. It then applies the global visibility and alert settings and opens the
' converted output document named by G_out_b2_doc. Open documents are first closed: all of them
' unless G_keep_open is set, and in any case one whose file name matches the output file. G_B2Doc
' ends up holding the output document object.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Partial Module Module1
	
    ''' <summary>
    ''' Holds the output document, set at the end of CreateB2ObjectByOutfileAgain.
    ''' </summary>
    Dim G_B2Doc As Object
    Dim G_appMCB2 As Object
	
	'--------------------------------------------------------------------------------
	'	機能：変換後の文書をMC-Smartで再度開く
	'--------------------------------------------------------------------------------
	Public Sub CreateB2ObjectByOutfileAgain()
		
		G_appMCB2 = Nothing
		G_B2Doc = Nothing
		
		Dim Doc_exist As Integer
		Dim Doc_name As Object
		Dim LOOP_END As Integer
		
		'--- MC Smart起動
		Dim W_result As Object
		LOOP_END = 5
		' W_result passes LOOP_END only when all five CreateObject attempts fail, and the check
		' after the loop depends on that.
		For W_result = 1 To LOOP_END
			
            Err.Clear()
            On Error Resume Next
            G_appMCB2 = CreateObject("MCSmart.Application")
			If Err.Number = 0 Then
				Exit For 'MC-Smart起動完了
			Else
                F_LogOut("Error of CreateObject(MCSmart.Application) for OutFile：" & W_result & "回目（Err." & Err.Number & ":" & Err.Description & "）")
            End If
		Next 
		If W_result > LOOP_END Then
			F_msg_quit("MC-Smart起動エラー。異常終了。")
		End If
		
		
		'--- 起動済みのMC-Smart文書があれば全て閉じる(文書out_b2_docを修正中に他の文書がアクティブになるのを避けるため。暫定措置。)
		If G_appMCB2.Documents.Count > 0 And G_keep_open = False Then
			'起動していた文書を全て閉じる
			F_LogOut("MC-Smart文書を全て閉じる")
			G_appMCB2.Documents.CloseAll()
		End If
		
		'--- MC-Smart画面の表示/非表示をセット
		G_appMCB2.Visible = G_visible
		If G_visible = True Then
			F_LogOut("MC-Smartの表示をセット")
		Else
			F_LogOut("MC-Smartを非表示にセット")
		End If
		
		'--- MC-Smartエラーメッセージの表示/非表示をセット
        G_appMCB2.DisplayAlerts = G_alert
		If G_alert = True Then
			F_LogOut("MC-Smartエラーメッセージの表示をセット")
		Else
			F_LogOut("MC-Smartエラーメッセージを非表示にセット")
		End If
		
		'--- 起動済みのMC-Smart文書があれば、out_b2_docと同名文書を閉じる(out_b2_docが修正中に他の文書がアクティブになるのを避けるため。)
		Dim W_path_array() As Object
		If G_appMCB2.Documents.Count > 0 Then
			'起動していた文書を全てチェックし、out_b2_doc同名文書を閉じる
			W_path_array = Split(G_out_b2_doc, "\")
			' Only the part after the last backslash is compared, lowercased on both sides, so the
			' match ignores case and folder.
			Doc_name = LCase(W_path_array(UBound(W_path_array)))
			
			For Doc_idx As Object = 0 To G_appMCB2.Documents.Count - 1
				If LCase(G_appMCB2.Documents(CInt(Doc_idx)).Name) = Doc_name Then
					'同名文書を発見
					G_appMCB2.Documents.Close(G_out_b2_doc)
					F_LogOut("同名文書閉じる「" & Doc_name & "」")
					Exit For
				End If
			Next Doc_idx
		End If
		
		
		'--- out_b2_docが既に起動済みかどうかを調べる
		W_path_array = Split(G_out_b2_doc, "\")
		Doc_name = W_path_array(UBound(W_path_array))
		Doc_exist = 0
		If G_appMCB2.Documents.Count > 0 Then
			For Doc_idx As Object = 0 To G_appMCB2.Documents.Count - 1
				If LCase(G_appMCB2.Documents(CInt(Doc_idx)).Name) = LCase(Doc_name) Then
					'同名文書を発見
					Doc_exist = 1
					Exit For
				End If
			Next Doc_idx
		End If
		
		
		' A same-named document was closed above, so a match here means it is still open and is
		' reused through Item.
		If Doc_exist = 0 Then
			'--- 文書を開く
			G_B2Doc = G_appMCB2.Documents.Open(G_out_b2_doc)
			F_LogOut("MC-Smart文書オープン「" & G_out_b2_doc & "」")
		Else
			'--- 文書はすでに開かれていた時
			G_B2Doc = G_appMCB2.Documents.Item(G_out_b2_doc)
			F_LogOut("MC-Smart文書再オープン「" & G_out_b2_doc & "」")
		End If
		
		
	End Sub
	
End Module
