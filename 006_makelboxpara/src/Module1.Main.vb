' Builds a box-parameter text file from a layout document. It reads switches and extension-typed
' file arguments, may load settings from an ini file, and ends early when the previous output
' records the same source file. Through COM it walks the pages of one section, collecting each
' figure into G_FigureArray and each Koma region into G_KomaAreaArray, then closes or releases the
' application. Figures then receive Koma IDs, are sorted, are dumped to a tab-separated work file,
' and are written as [Source], [BaseDef], [PageDef_1], [KomaDef_…] and [BoxDef_…] blocks. State
' moves between the steps through module-level G_ variables, and F_Quit gets 100 on normal end or
' skip and 101 when the user declines.
Partial Module Module1

	Sub Main(ByVal G_Arg() As String)
		' With this in effect for all of Main, a failing call leaves its target unchanged and
		' execution continues, so explicit checks like the one on G_B2Doc and the F_QuitIfError
		' calls after the file writes are what stop a bad run.
		On Error Resume Next

		Dim Pno As Object
		Dim BoxNo As Object
		Dim Fno As Object
		Dim S_Text_f As Object
		Dim ExecuteStr As Object
		Dim Col_ As Object
		Dim GridKyori_H As Object
		Dim GridKyori_W As Object
		Dim i As Long
		Dim Item_suu As Object
		Dim KomaNo As Object
		Dim Koma_suu As Object
		Dim B_suu As Object
		Dim Fig_Index As Object
		Dim wk_StartP As Object = ""
		Dim Current_Section As Object
		Dim Pno_Offset As Object
		Dim S_work As Object
		Dim A_date As Date
		Dim GridNo As Object
		Dim Fy_i As Object
		Dim Fy_j As Object
		Dim Row_ As Object
		Dim Fig_Start As Object
		Dim M_date As String
		Dim SS_ As Object
		Dim Ret As Object
		Dim WshShell As Object
		Dim SectionName As Object
		Dim F As Object
		Dim S_PageBangou As Object
		Dim mp As Object
		Dim InfoGetOK_Flg As Object
		Dim MasterName As Object
		Dim SaveRet As Object
		Dim FigName As Object
		Dim S_Text As Object
		Dim S_BoxID As Object
		Dim GridKomaID_ As Object
		Dim wk_ImageFileName As Object
		Dim pt As Object
		Dim S_Koma As Object
		Dim KomaID_wk As Object
		Dim Max_Bottom As Object
		Dim Max_Right As Object
		Dim StartPosX As Object
		Dim StartPosY As Object
		Dim S_KomaID As Object

		'=====  処理開始  ==========================================================
		GridKyori_W = 0
		GridKyori_H = 0
		BoxNo = 0
		' Column 0 of G_FigureArray is allocated here, but this code fills figures only from
		' column 1. Column 0 then acts as the "previous figure" when later loops compare a figure
		' with the one before it.
		ReDim G_FigureArray(C_Item_suu, 1)
		Fig_Index = 0
		Fig_Start = 1
		ReDim G_LastFigure(C_Item_suu, 1)

		' The item count from F_SetArrayNumber must equal the compile-time C_Item_suu. Otherwise
		' the row indexes used to fill and dump G_FigureArray would not match, so the run stops.
		Item_suu = F_SetArrayNumber()
		If C_Item_suu <> Item_suu Then
			Call F_msg_quit("Figure情報配列番号(" & Item_suu & ")エラー。異常終了。")
		End If

		ReDim G_KomaAreaArray(KomaFld, 1)

		' Names are wrapped in ● on both sides, so a later InStr test for "●" & ID & "●" matches
		' whole names only. A lookup for 格子 therefore does not hit 先頭格子.
		G_GridKoma = "●先頭格子●格子基本サイズ●基本格子サイズ●"
		G_InvalidKoma = G_GridKoma

		WshShell = CreateObject("WScript.Shell")
		G_fso = CreateObject("Scripting.FileSystemObject")
		If G_Arg.Length <= 0 Then
			Call S_MsgStartUp_Quit()
		End If

		G_Modify = True

		G_visible = False
		G_alert = False
		G_overwrite = False
		G_keep_open = False
		G_doc_close = False
		G_stay_b2 = False

		G_in_b2_file = ""
		G_out_param = ""

		G_CreateS_file = ""
		G_section = ""
		G_log_file = ""
		G_return_value_file = ""

		Dim FullPath As String = System.IO.Path.GetFullPath(System.Reflection.Assembly.GetExecutingAssembly().Location)
		Dim FileName As String = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
		' Removing the file name from the full path leaves the folder with its trailing backslash.
		' Paths built from it can then be joined without adding a separator.
		G_ExeFolder = Replace(FullPath, FileName, "")
		G_ExeGetB2Ver = Get_Morisawa_Path() & "Tools\Shared Files\OpenSaveSMD.exe"

		' These defaults are set before the arguments are parsed, so /w: and /l: can override
		' them. G_BoxTextWork appends a bare file name to G_work_folder, so a /w: value needs its
		' own trailing backslash.
		G_work_folder = Replace(G_ExeFolder, "\sys\ext_exe", "\usr\work")
		G_BaseFolder = Replace(G_ExeFolder, "\sys\ext_exe\", "")
		A_date = Date.Now
		M_date = Mid(A_date, 6, 2)
		G_log_file = Replace(G_ExeFolder, "\sys\ext_exe\", "\usr\log\monthlog_\\\\.txt")
		G_log_file = Replace(G_log_file, "\\\\", M_date)

		For i = 0 To G_Arg.Length - 1
			Dim AddFlg As Object = True
			' Switches match on their first three characters only, so "/visible" acts like "/vi".
			' Later arguments overwrite earlier ones that set the same global.
			Select Case Left(G_Arg(i), 3)
				Case "/ne" : G_Modify = False
				Case "/vi" : G_visible = True
				Case "/al" : G_alert = True
				Case "/ov" : G_overwrite = True
				Case "/ke" : G_keep_open = True
				Case "/cl" : G_doc_close = True
				Case "/st" : G_stay_b2 = True

				Case "/i:" : G_in_b2_file = F_GetName(G_Arg(i))
				Case "/o:" : G_out_param = F_GetName(G_Arg(i))
				Case "/c:" : G_CreateS_file = F_GetName(G_Arg(i))

				Case "/s:" : G_section = F_GetName(G_Arg(i))
				Case "/l:" : G_log_file = F_GetName(G_Arg(i))

				Case "/w:" : G_work_folder = F_GetName(G_Arg(i))
				Case "/r:" : G_return_value_file = F_GetName(G_Arg(i))
				Case "/u:" : G_unit = F_GetName(G_Arg(i))
				Case Else : AddFlg = False ' その他

			End Select

			If AddFlg = False Then
				' An argument that is not a switch is classified by its last four characters. Any
				' unknown ending ends the run through S_MsgStartUp_Quit.
				Select Case Right(G_Arg(i), 4)
					Case LAYOUT_EXTENSION : G_in_b2_file = G_Arg(i)
					Case ".ini" : G_CreateS_file = G_Arg(i)
					Case ".bxp" : G_out_param = G_Arg(i)
					Case ".log" : G_log_file = G_Arg(i)
					Case Else : Call S_MsgStartUp_Quit()
				End Select
			End If
		Next i

		G_BoxTextWork = G_work_folder & "WrkBoxPara.txt"
		Call F_LogOut("make_lbox EXE版!!!!")

		For i = 0 To G_Arg.Length - 1
			Call F_LogOut("引数" & i & "：" & G_Arg(i))
		Next i


		' At least an input document or an ini file is required. With only an ini file, the
		' document comes from its Template entry.
		If (G_in_b2_file = "") And (G_CreateS_file = "") Then
			Call S_MsgStartUp_Quit()
		End If

		Call F_LogOut("★★★ MC-Smart Boxパラメータ作成　開始 ★★★")

		'ini作成
		If (G_CreateS_file <> "") Then

			If (G_in_b2_file = "") Then
				G_in_b2_file = GetRealData("Template")
				' GetRealData yields the text "not_found" for a missing key, and only the Template
				' key is tested for it here.
				If (G_in_b2_file = "not_found") Then
					Call F_msg_quit("テンプレートファイル未定義。異常終了。")
				End If
			End If

			G_CS_DirectType = GetRealData("DirectType")
			G_CS_StartPosX = GetRealData("StartPosX")
			G_CS_StartPosY = GetRealData("StartPosY")
			G_CS_SpaceW = GetRealData("SpaceW")
			G_CS_SpaceH = GetRealData("SpaceH")
			G_CS_MaxLineID = GetRealData("MaxLineID")
			G_CS_BaseNo = GetRealData("BaseNo")
		End If

		If (G_out_param = "") Then
			If (G_in_b2_file <> "") Then
				' The output name drops the last three characters and appends "bxp". For example,
				' "a.xyz" becomes "a.bxp", so this assumes a three-character extension.
				G_out_param = Left(G_in_b2_file, Len(G_in_b2_file) - 3) & "bxp"
			ElseIf (G_CreateS_file <> "") Then
				G_out_param = Left(G_CreateS_file, Len(G_CreateS_file) - 3) & "bxp"
			End If
		End If

		Call F_LogOut("10-1-1．旧パラメータの読み込み")
		If G_Modify = True Then

			' An empty start position from the previous parameter file turns modify mode off, and
			' the full header is then written later.
			wk_StartP = F_GetLastPara(G_out_param)
			If wk_StartP = "" Then
				G_Modify = False
			End If
		End If

		Call F_LogOut("10-1．パラメータヘッダーチェック")
		SS_ = F_GetThisSource(G_in_b2_file)

		If G_Modify = True Then

			S_work = F_GetLastSource(wk_StartP)

			' The skip happens only when file name, creation date and size all match, and the
			' stored version is not below G_BXP_Ver. A change in any of them forces a full
			' rebuild.
			If (S_work(C_FileName) <> SS_(C_FileName)) Or (S_work(C_CreatedDate) <> SS_(C_CreatedDate)) Or (S_work(C_FileSize) <> SS_(C_FileSize)) Or (CDbl(S_work(C_Ver)) < CDbl(G_BXP_Ver)) Then
				G_Modify = False
			Else
				Call F_LogOut("★ コマ定義ファイルの内容が前回と同じため、処理省略 ★")
				Call F_LogOut("★★★ MC-Smart Boxパラメータ作成　正常終了 ★★★")
				' The skip path ends with the same code, 100, as a completed run.
				Call F_Quit(100)
			End If
		End If

		'================================================================
		'------------------------- Check Document Version -------------------------------
		'================================================================

		ExecuteStr = F_EncWquot(G_ExeGetB2Ver) & " " & F_EncWquot(G_in_b2_file) & " /V"
		' The command just built runs the version helper on the input document with /V. Run waits
		' for it because its third argument is True, and the exit code times 10 becomes
		' G_B2DocVer.
		Call F_LogOut("ExecuteStr = " & ExecuteStr)
		' /V出力
		G_B2DocVer = WshShell.Run(ExecuteStr, 0, True) * 10
		Call F_LogOut("入力文書のバージョン = " & G_B2DocVer)

		' Creating the COM application is tried up to five times. Each failure is logged with its
		' error number and description.
		B_suu = 5
		For i = 1 To B_suu
			Err.Clear()
			On Error Resume Next
			G_appMCB2 = CreateObject("MCSmart.Application")
			If Err.Number = 0 Then
				Exit For
			Else
				Call F_LogOut("Error of CreateObject(MCSmart.Application)：" & i & "回目（Err." & Err.Number & ":" & Err.Description & "）")
			End If
		Next

		G_B2ExeVer = G_appMCB2.ProductVersion
		Call F_LogOut("MC-Smart Ver." & G_B2ExeVer)
		' A document whose version is higher than the running application's ProductVersion is
		' refused before any open is attempted.
		If G_B2DocVer > G_B2ExeVer Then
			Call F_msg_quit("MC-Smart文書のオープンエラー（" & G_in_b2_file & "）" & vbCrLf & vbCrLf & "文書ファイルやMC-Smartのバージョンを確認してください。")

		End If

		' When no attempt succeeds, the For loop ends with i at B_suu + 1, which is the failure
		' signal tested here.
		If i > B_suu Then
			Call F_msg_quit("MC-Smart起動エラー。異常終了。")
		End If

		' With /cl, open documents are closed without asking. Otherwise the user is asked when any
		' are open, and a refusal ends the run with code 101.
		If G_doc_close = True Then
			G_appMCB2.Documents.CloseAll()
			Call F_LogOut("初めに、MC-Smart文書を全て閉じる")
		End If

		If (G_appMCB2.Documents.Count > 0) Then

			If F_close_OKCancel() = MsgBoxResult.Ok Then
				Call F_LogOut("MC-Smart文書を全て閉じる")
				G_appMCB2.Documents.CloseAll()
			Else
				Call F_LogOut("MC-Smart文書を閉じずに、処理中断")
				Call F_Quit(101)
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

		G_B2Doc = G_appMCB2.Documents.Open(G_in_b2_file)
		' Under Resume Next a failed Open only leaves G_B2Doc as Nothing. This test is what stops
		' the run before the page loop.
		If G_B2Doc Is Nothing Then
			Call F_msg_quit("MC-Smart文書のオープンエラー（" & G_in_b2_file & "）" & vbCrLf & vbCrLf & "文書ファイルやMC-Smartのバージョンを確認してください。")

		Else
			Call F_LogOut("MCSmart文書オープン「" & G_in_b2_file & "」")
		End If

		G_PageH = G_B2Doc.PageH
		G_PageW = G_B2Doc.PageW
		G_Pages_suu = G_B2Doc.Count

		' Toji False selects the 右綴じ/右上 pair. G_Origin set here can be replaced later from the
		' base Koma position when the header is written.
		If G_B2Doc.Toji = False Then

			G_Toji = "右綴じ"
			G_Origin = "右上"

		Else
			G_Toji = "左綴じ"
			G_Origin = "左上"
		End If

		' MC-Smartの単位を基準とする
		G_unit = F_GetB2Default(G_B2Doc)

		'================================================================
		'-------------------------- MAIN PROCESS -------------------------
		'================================================================
		Call F_LogOut("４．▼該当セクションの先頭ページから最終ページまでPage処理")

		' Pno_Offset turns document page numbers into section-relative numbers. Koma_suu counts
		' filled G_KomaAreaArray columns, and Current_Section tracks section changes for
		' G_OutSection.
		Pno_Offset = 0
		Koma_suu = 0
		Current_Section = ""

		For Pno = 1 To G_Pages_suu
			SectionName = G_B2Doc.PageStructure.GetSection(Pno)
			' Each page outside the wanted section moves Pno_Offset to itself, so S_PageBangou
			' restarts at 1 on the next matching page. Example: section pages begin at 4, so page
			' 3 sets 3 and page 4 gives 1. With no section filter, S_PageBangou equals Pno.
			If (SectionName <> G_section) And (G_section <> "") Then

				Pno_Offset = Pno
			Else

				S_PageBangou = Pno - Pno_Offset
				' Master-page data is read only on the section's first page, and later pages reuse
				' these G_ values. If several master pages share the name, the last one wins. If
				' none matches, the run stops.
				If S_PageBangou = 1 Then

					MasterName = G_B2Doc.PageStructure.GetMasterName(Pno)
					Call F_LogOut("MasterPage情報取得(" & MasterName & ")")
					InfoGetOK_Flg = False  '' 項目をMasterPageから取得するためのフラグを初期化。

					For mp = 0 To (G_B2Doc.Masterpages.Count - 1)
						With G_B2Doc.Masterpages(0 + mp)
							If MasterName = .Name Then
								G_CompDir = .CompDir  ''組方向
								G_FontName = .FontName '' Font種
								' The G_Hanmen values come from page size minus margins. Example:
								' PageW 210000 with Left and Right both 15000 gives G_HanmenW
								' 180000, G_HanmenX 15000 and G_HanmenXe 195000.
								G_HanmenH = G_PageH - .Top - .Bottom
								G_HanmenW = G_PageW - .Left - .Right
								G_HanmenX = .Left
								G_HanmenY = .Top
								G_HanmenXe = G_PageW - .Right
								G_HanmenYe = G_PageH - .Bottom

								InfoGetOK_Flg = True
							End If
						End With
					Next mp

					If InfoGetOK_Flg = False Then
						Call F_msg_quit("MasterPage情報取得Error")
					End If

				End If

				With G_B2Doc.Pages(Pno)
					.Activate()
					'Figure情報取得ループ
					For F = 0 To .Figures.Count - 1

						' Each figure gets the next column, starting at 1. F_SaveFigure receives
						' that index before this loop sets the name, page and text fields.
						Fig_Index = Fig_Index + 1
						ReDim Preserve G_FigureArray(C_Item_suu, Fig_Index)

						SaveRet = F_SaveFigure(Fig_Index, .Figures(0 + F))

						FigName = F_GetFigName(G_appMCB2, G_B2Doc, (0 + Pno), (0 + F))
						G_FigureArray(AN_FigName, Fig_Index) = FigName
						G_FigureArray(AN_PageNo, Fig_Index) = S_PageBangou

						If .Figures.Item(0 + F).FigType = 1 Then
							S_Text = F_GetText(.Figures(0 + F))
							G_FigureArray(AN_Text, Fig_Index) = S_Text
							' Only text figures can define a Koma. F_RenameIfSame is applied
							' before the ID is stored, and the Koma area is taken from the
							' figure's bounds.
							GridKomaID_ = F_SearchKomaID(S_Text, FigName)
							If GridKomaID_ <> "" Then

								GridKomaID_ = F_RenameIfSame(GridKomaID_, Fig_Index)
								G_FigureArray(AN_KomaID, Fig_Index) = GridKomaID_

								' The array is kept one column larger than Koma_suu, and the spare
								' column stays empty. Width and height are differences of bounds,
								' so Left 1000 and Right 4000 give KomaW 3000.
								ReDim Preserve G_KomaAreaArray(KomaFld, Koma_suu + 1)

								G_KomaAreaArray(KomaID, Koma_suu) = G_FigureArray(AN_KomaID, Fig_Index)
								G_KomaAreaArray(KomaX0, Koma_suu) = G_FigureArray(AN_Left, Fig_Index)
								G_KomaAreaArray(KomaY0, Koma_suu) = G_FigureArray(AN_Top, Fig_Index)
								G_KomaAreaArray(KomaW, Koma_suu) = G_FigureArray(AN_Right, Fig_Index) - G_FigureArray(AN_Left, Fig_Index)
								G_KomaAreaArray(KomaH, Koma_suu) = G_FigureArray(AN_Bottom, Fig_Index) - G_FigureArray(AN_Top, Fig_Index)
								G_KomaAreaArray(KomaP, Koma_suu) = G_FigureArray(AN_PageNo, Fig_Index)
								G_KomaAreaArray(KomaPDir, Koma_suu) = G_FigureArray(AN_CompDir, Fig_Index)
								Koma_suu = Koma_suu + 1

								' A section name is appended only when it differs from the
								' previous Koma's section. Sections A, B, A therefore give
								' "A｜B｜A".
								If G_OutSection = "" Then
									G_OutSection = SectionName
								ElseIf Current_Section <> SectionName Then
									G_OutSection = G_OutSection & "｜" & SectionName
								End If
								Current_Section = SectionName
							End If

							S_BoxID = F_SearchBoxID(S_Text)
							If S_BoxID <> "" Then
								G_FigureArray(AN_BoxID, Fig_Index) = S_BoxID
							End If
						Else
							' An image figure without a name takes the file name of its imported
							' image as its box name.
							If .Figures.Item(0 + F).FigType = 2 And FigName = "" Then

								wk_ImageFileName = F_GetFileName(.Figures.Item(0 + F).ImportImageFilePath)
								G_FigureArray(AN_BoxID, Fig_Index) = wk_ImageFileName
							End If
						End If

						' When no box name has been set yet, the figure name is used. A leading
						' "コマ名=" and a trailing "(列名=…)" are removed, so "コマ名=A1(列名=X)" becomes
						' "A1". A figure without a name falls back to its FigID.
						If G_FigureArray(AN_BoxID, Fig_Index) = "" Then
							If FigName <> "" Then
								If InStr(1, FigName, "コマ名=", vbTextCompare) = 1 Then
									FigName = Mid(FigName, Len("コマ名=") + 1)
								End If

								pt = InStr(1, FigName, "(列名=", vbTextCompare)

								If pt > 1 And Right(FigName, 1) = ")" Then
									FigName = Left(FigName, pt - 1)
								End If
								G_FigureArray(AN_BoxID, Fig_Index) = FigName

							Else
								G_FigureArray(AN_BoxID, Fig_Index) = .Figures.Item(0 + F).FigID
							End If
						End If
					Next F

					' Without /s:, the section of the first page that yields figures becomes the
					' filter. From then on, pages of other sections are skipped and reset the page
					' numbering.
					If G_section = "" And Fig_Index > 0 Then
						G_section = SectionName
					End If

					' Fig_Start stays 1, so every page pass rescans all figures so far. The
					' page-number test limits assignment to the current page, and only figures
					' without a cell ID inherit one.
					For Fy_i = Fig_Start To Fig_Index

						S_Koma = G_FigureArray(AN_KomaID, (0 + Fy_i))
						If S_Koma <> "" Then

							For Fy_j = Fig_Start To Fig_Index
								If (G_FigureArray(AN_PageNo, (0 + Fy_i)) = G_FigureArray(AN_PageNo, (0 + Fy_j))) And (G_FigureArray(AN_KomaID, (0 + Fy_j)) = "") Then
									If F_In_Range((0 + Fy_i), (0 + Fy_j)) = True Then
										G_FigureArray(AN_KomaID, (0 + Fy_j)) = S_Koma
									End If
								End If
							Next Fy_j
						End If
					Next Fy_i

				End With

			End If
		Next Pno


		Call F_LogOut("未定義コマIDと未登録コマ領域の検索＆保存")

		' Any figure still without a Koma ID gets "P" plus a four-digit page number. For page 7,
		' "00007" is cut to "0007", which gives P0007.
		For Fy_i = Fig_Start To Fig_Index
			If G_FigureArray(AN_KomaID, (0 + Fy_i)) = "" Then
				KomaID_wk = "0000" & G_FigureArray(AN_PageNo, (0 + Fy_i))
				G_FigureArray(AN_KomaID, (0 + Fy_i)) = "P" & Right(KomaID_wk, 4)
				' Only the first figure of a page compares unequal with its predecessor, so each
				' page creates at most one such area. The column-0 sentinel covers the very first
				' figure.
				If G_FigureArray(AN_PageNo, (0 + Fy_i) - 1) <> G_FigureArray(AN_PageNo, (0 + Fy_i)) Then

					If F_StoredKomaArea(G_FigureArray(AN_KomaID, Fy_i), Koma_suu) = False Then

						Max_Bottom = G_FigureArray(AN_Bottom, (0 + Fy_i))
						Max_Right = G_FigureArray(AN_Right, (0 + Fy_i))

						' The area spans from G_HanmenX/G_HanmenY to the largest right and bottom
						' among the page's figures without a Koma ID. Example: G_HanmenX 15000 and
						' Max_Right 120000 give KomaW 105000.
						For Fy_j = (0 + Fy_i) + 1 To Fig_Index
							If (G_FigureArray(AN_PageNo, (0 + Fy_i)) = G_FigureArray(AN_PageNo, (0 + Fy_j))) And (G_FigureArray(AN_KomaID, (0 + Fy_j)) = "") Then
								If G_FigureArray(AN_Bottom, (0 + Fy_j)) > Max_Bottom Then
									Max_Bottom = G_FigureArray(AN_Bottom, (0 + Fy_j))
								End If

								If G_FigureArray(AN_Right, (0 + Fy_j)) > Max_Right Then
									Max_Right = G_FigureArray(AN_Right, (0 + Fy_j))
								End If
							End If
						Next Fy_j

						ReDim Preserve G_KomaAreaArray(KomaFld, Koma_suu + 1)

						G_KomaAreaArray(KomaID, Koma_suu) = G_FigureArray(AN_KomaID, (0 + Fy_i))
						G_KomaAreaArray(KomaX0, Koma_suu) = G_HanmenX
						G_KomaAreaArray(KomaY0, Koma_suu) = G_HanmenY
						G_KomaAreaArray(KomaW, Koma_suu) = Max_Right - G_HanmenX
						G_KomaAreaArray(KomaH, Koma_suu) = Max_Bottom - G_HanmenY
						G_KomaAreaArray(KomaP, Koma_suu) = G_FigureArray(AN_PageNo, (0 + Fy_i))
						G_KomaAreaArray(KomaPDir, Koma_suu) = G_FigureArray(AN_CompDir, (0 + Fy_i))
						Koma_suu = Koma_suu + 1

					End If

				End If
			End If
		Next Fy_i

		' Without /cl, the document stays open and the application is made visible with alerts on
		' again. It is then quit unless /st was given, and the reference is dropped in either
		' case.
		If G_doc_close = True Then
			G_appMCB2.Documents.CloseAll()
			Call F_LogOut("MC-Smart文書を全て閉じる")

		Else
			G_appMCB2.Visible = True
			G_appMCB2.DisplayAlerts = True
			Call F_LogOut("MC-Smartの表示・エラーメッセージ表示をセット")

		End If

		If G_stay_b2 = False Then
			G_appMCB2.Quit()
		Else
			Call F_LogOut("MC-Smart起動のままSmart-Auto終了")
		End If

		G_appMCB2 = Nothing

		' ------------------
		' 未定義コマID修正
		' ------------------
		Call F_FindInvalidKoma()

		' ------------------
		' ------------ コマクイック
		' ------------------
		Call QSort_FigureArray(Fig_Index)

		' Without an ini file, the start position is the G_Hanmen origin with zero spacing.
		' G_CompDir True maps to direct type 0 and False maps to 2.
		If G_CreateS_file = "" Then
			If G_CompDir = True Then
				G_CS_DirectType = 0
			Else
				G_CS_DirectType = 2
			End If

			G_CS_StartPosX = G_HanmenX
			G_CS_StartPosY = G_HanmenY
			G_CS_SpaceW = 0
			G_CS_SpaceH = 0
		End If

		' Save Array to text file
		Call F_LogOut("中間ファイルの出力")
		' True creates the file if missing.
		Ret = G_fso.OpenTextFile(G_BoxTextWork, ForWriting, True, C_Unicode)

		' Rows 0 to Fig_Index are written, so the empty column-0 record comes first. Fields are
		' separated by tabs, and only the last field of a record ends the line.
		For Row_ = 0 To Fig_Index
			For Col_ = 0 To C_Item_suu
				If Col_ < C_Item_suu Then

					Ret.Write(G_FigureArray((0 + Col_), (0 + Row_)) & vbTab)
				Else
					Ret.Write(G_FigureArray((0 + Col_), (0 + Row_)) & vbNewLine)
				End If
			Next Col_
		Next Row_
		Ret.Write(vbNewLine)
		Ret.Write("コマID" & vbTab & "Ｘ０" & vbTab & "Ｙ０" & vbTab & "幅" & vbTab & "高さ" & vbTab & "頁" & vbTab & "組方向" & vbNewLine)

		' Only the Koma_suu filled area columns are written, and the spare column is left out.
		For Row_ = 0 To Koma_suu - 1
			Ret.Write(G_KomaAreaArray(KomaID, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaX0, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaY0, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaW, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaH, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaP, (0 + Row_)) & vbTab)
			Ret.Write(G_KomaAreaArray(KomaPDir, (0 + Row_)) & vbNewLine)
		Next Row_

		Ret.Close()
		Call F_QuitIfError("Main")
		' ======================================================================
		'-- Save parameter data  10-1-2． パラメータヘッダーの出力　------------------
		' ======================================================================
		Call F_LogOut("10-1-2．パラメータヘッダーの出力")
		Call F_OutPara("")
		Call F_QuitIfError("Main")
		' The [Source], [BaseDef] and [PageDef_1] blocks below are written only when G_Modify is
		' False.
		If G_Modify = True Then
			Call F_OutPara(wk_StartP)
		Else
			Call F_OutParaLF("[Source]")
			Call F_OutParaLF("BXP_Ver=" & G_BXP_Ver)
			Call F_OutParaLF("ファイル=" & SS_(C_FileName))
			Call F_OutParaLF("作成日=" & SS_(C_CreatedDate))
			Call F_OutParaLF("サイズ=" & SS_(C_FileSize))
			Call F_OutParaLF("セクション名=" & G_OutSection)
			Call F_OutParaLF("")
			Call F_LogOut("10-2．頁体裁定義タグの出力")
			Call F_OutParaLF("[BaseDef]")
			Call F_OutParaLF("代用段落名=<""LBox"">")
			Call F_OutParaLF("揃え=格子")
			Call F_OutParaLF("綴じ方向=" & G_Toji)
			Call F_OutParaLF(";単位=(star｜mm｜cm｜p｜jp｜i｜q), p=1/72inch(dtp), jp=0.3514mm(jis)")

			' Only the first letter of G_unit is used, without regard to case, to choose the label
			' and the divisor G_UnitBunbo. With "mm", a raw length of 1500000 is written as 150.
			Select Case LCase(Left(G_unit, 1))
				Case "s" : Call F_OutParaLF("単位=star") : G_UnitBunbo = 1.0
				Case "m" : Call F_OutParaLF("単位=mm") : G_UnitBunbo = 10000.0
				Case "c" : Call F_OutParaLF("単位=cm") : G_UnitBunbo = 100000.0
				Case "p" : Call F_OutParaLF("単位=p(DTP)") : G_UnitBunbo = 3527.777777777778
				Case "j" : Call F_OutParaLF("単位=jp(jis-point)") : G_UnitBunbo = 3514.0
				Case "i" : Call F_OutParaLF("単位=inch") : G_UnitBunbo = 254000.0
				Case "q" : Call F_OutParaLF("単位=q") : G_UnitBunbo = 2500.0
			End Select

			Call F_OutParaLF("")
			Call F_OutParaLF("[PageDef_1]")
			Call F_OutParaLF("頁体裁名=標準")


			StartPosX = G_CS_StartPosX / G_UnitBunbo
			StartPosY = G_CS_StartPosY / G_UnitBunbo
			Call F_OutParaLF(";(全｜奇｜偶)頁開始位置(横｜縦)=xy" & vbTab & vbTab & "偶数頁で異なる場合は双方記述。")
			Call F_OutParaLF("全頁開始位置横=" & StartPosX)
			Call F_OutParaLF("全頁開始位置縦=" & StartPosY)

			Call F_OutParaLF(";版面サイズ(横｜縦)=(x|y)")
			Call F_OutParaLF("版面サイズ横=" & G_HanmenW / G_UnitBunbo)
			Call F_OutParaLF("版面サイズ縦=" & G_HanmenH / G_UnitBunbo)

			If G_CreateS_file = "" Then
				'空いている左上コマを記述
				For G_CS_BaseNo = 0 To UBound(G_KomaAreaArray, 2)
					If Not IsNothing(G_KomaAreaArray(KomaW, (0 + G_CS_BaseNo))) Then
						GridKyori_W = G_KomaAreaArray(KomaW, (0 + G_CS_BaseNo))
						GridKyori_H = G_KomaAreaArray(KomaH, (0 + G_CS_BaseNo))
					End If

					If (G_KomaAreaArray(KomaID, (0 + G_CS_BaseNo)) = "格子基本サイズ") Or (G_KomaAreaArray(KomaID, (0 + G_CS_BaseNo)) = "基本格子サイズ") Or (G_KomaAreaArray(KomaID, (0 + G_CS_BaseNo)) = "先頭格子") Then

						Exit For
					End If

				Next G_CS_BaseNo
			Else

				' With an ini file, G_CS_BaseNo comes from its BaseNo entry, and the grid step is
				' the base size plus the configured spacing.
				GridKyori_W = F_GetGridSizeW(0 + G_CS_BaseNo) + G_CS_SpaceW
				GridKyori_H = F_GetGridSizeH(0 + G_CS_BaseNo) + G_CS_SpaceH
			End If

			' The origin is 左上 when the base Koma starts in the left half of the free width.
			' Example: G_HanmenW 180000 and KomaW 30000 give a limit of 75000, and KomaX0 15000
			' falls below it.
			If G_KomaAreaArray(KomaX0, (0 + G_CS_BaseNo)) <= (G_HanmenW - G_KomaAreaArray(KomaW, (0 + G_CS_BaseNo))) / 2 Then
				G_Origin = "左上"

			Else
				G_Origin = "右上"
			End If

			Dim GridSizeW As Object
			Dim GridSizeH As Object
			GridSizeW = GridKyori_W / G_UnitBunbo
			GridSizeH = GridKyori_H / G_UnitBunbo


			Call F_OutParaLF("格子サイズ横=" & GridSizeW)
			Call F_OutParaLF("格子サイズ縦=" & GridSizeH)
			Dim GridSuuW As Object
			Dim GridSuuH As Object

			GridSuuW = F_GetGridSuuM(G_HanmenW, GridKyori_W, G_CS_SpaceW, G_CS_MaxLineID)
			GridSuuH = F_GetGridSuuM(G_HanmenH, GridKyori_H, G_CS_SpaceH, 0)

			Call F_OutParaLF("格子数横=" & GridSuuW)
			Call F_OutParaLF("格子数縦=" & GridSuuH)

			Call F_OutParaLF("")

			' A grid step at least as tall as it is wide selects the 横組 wording, and otherwise the
			' 縦組 wording. Either way the corner matches G_Origin.
			If GridKyori_H >= GridKyori_W Then
				If G_Origin = "左上" Then
					Call F_OutParaLF("積木方向=左上から横組")
				Else
					Call F_OutParaLF("積木方向=右上から横組")
				End If
			Else

				If G_Origin = "右上" Then
					Call F_OutParaLF("積木方向=右上から縦組")
				Else
					Call F_OutParaLF("積木方向=左上から縦組")
				End If
			End If

			Call F_OutParaLF("")

		End If

		KomaNo = 0
		GridNo = 0

		' After sorting, a new [KomaDef_…] block starts whenever a figure's Koma ID differs from
		' the previous column's. BoxNo restarts at 0 in each block.
		For Fno = 1 To UBound(G_FigureArray, 2)
			S_KomaID = G_FigureArray(AN_KomaID, (0 + Fno))
			If (S_KomaID <> G_FigureArray(AN_KomaID, (0 + Fno) - 1)) Then
				KomaNo = KomaNo + 1
				Call F_OutParaLF(";コマ＝BOXの集合")
				Call F_OutParaLF("[KomaDef_1_" & KomaNo & "]")

				GridNo = F_SearchKomaArray(S_KomaID)
				' The name gets the $参考$ prefix in four cases: the ID is not found, the area has a
				' non-positive size, the ID is in the ●-delimited G_InvalidKoma list, or
				' F_SearchDefKoma reports it.
				If GridNo = -1 Then
					Call F_OutParaLF("コマ名=$参考$" & S_KomaID)
				ElseIf G_KomaAreaArray(KomaW, GridNo) <= 0 Or G_KomaAreaArray(KomaH, GridNo) <= 0 Then
					Call F_OutParaLF("コマ名=$参考$" & S_KomaID)
				ElseIf InStr(G_InvalidKoma, "●" & S_KomaID & "●") > 0 Then
					Call F_OutParaLF("コマ名=$参考$" & S_KomaID)
				ElseIf F_SearchDefKoma(GridNo) = True Then
					Call F_OutParaLF("コマ名=$参考$" & S_KomaID)
				Else
					Call F_OutParaLF("コマ名=" & S_KomaID)
				End If

				' An ID not found in G_KomaAreaArray uses column 1 for sizes and for the relative
				' positions of its boxes.
				If GridNo = -1 Then
					GridNo = 1
				End If

				Dim koma_w As Object
				Dim koma_h As Object
				koma_w = G_KomaAreaArray(KomaW, GridNo) / G_UnitBunbo
				koma_h = G_KomaAreaArray(KomaH, GridNo) / G_UnitBunbo
				Call F_OutParaLF("コマ幅=" & koma_w)
				Call F_OutParaLF("コマ高=" & koma_h)

				BoxNo = 0
			End If

			' Figures whose shape equals V_FigShape entries 0, 1 or 4, or whose type text after
			' the first character is "図形", get no [BoxDef_…] block. The blank line after them is
			' still written.
			If G_FigureArray(AN_FigShape, (0 + Fno)) = V_FigShape(0) Or G_FigureArray(AN_FigShape, (0 + Fno)) = V_FigShape(1) Or _
				G_FigureArray(AN_FigShape, (0 + Fno)) = V_FigShape(4) Or Mid(G_FigureArray(AN_FigType, (0 + Fno)), 2) = "図形" Then

			Else
				BoxNo = BoxNo + 1

				Call F_OutParaLF("")
				Call F_OutParaLF("[BoxDef_1_" & KomaNo & "_" & BoxNo & "]")
				Call F_OutParaLF("BOX名=" & G_FigureArray(AN_BoxID, Fno))
				Call F_OutParaLF("FigID=" & G_FigureArray(AN_FigID, Fno))
				Call F_OutParaLF("FigName=" & G_FigureArray(AN_FigName, Fno))
				' Type strings carry a leading digit that Mid removes, so "1テキスト" is written as
				' "テキスト".
				Call F_OutParaLF("タイプ=" & Mid(G_FigureArray(AN_FigType, Fno), 2))
				If (G_FigureArray(AN_ImportImageFilePath, Fno) <> "") Then
					Call F_OutParaLF("画像ファイル=""" & G_FigureArray(AN_ImportImageFilePath, Fno) & """")
				End If

				Dim koma_x As Object
				Dim koma_y As Object
				Dim komabox_w As Object
				Dim komabox_h As Object
				Dim FigRotate As Object
				' Positions are relative to the Koma's origin and scaled by the unit divisor. Left
				' 25000 with KomaX0 15000 and divisor 10000 gives 1.
				koma_x = (G_FigureArray(AN_Left, Fno) - G_KomaAreaArray(KomaX0, GridNo)) / G_UnitBunbo
				koma_y = (G_FigureArray(AN_Top, Fno) - G_KomaAreaArray(KomaY0, GridNo)) / G_UnitBunbo
				komabox_w = (G_FigureArray(AN_Right, Fno) - G_FigureArray(AN_Left, Fno)) / G_UnitBunbo
				komabox_h = (G_FigureArray(AN_Bottom, Fno) - G_FigureArray(AN_Top, Fno)) / G_UnitBunbo
				FigRotate = G_FigureArray(AN_FigRotate, Fno)

				Call F_OutParaLF("相対位置横=" & koma_x)
				Call F_OutParaLF("相対位置縦=" & koma_y)
				Call F_OutParaLF("BOX幅=" & komabox_w)
				Call F_OutParaLF("BOX高=" & komabox_h)
				Call F_OutParaLF("形状種=" & Mid(G_FigureArray(AN_FigShape, Fno), 2))

				Call F_OutParaStd(AN_LineID, Fno)
				Call F_OutParaStd(AN_LineColorID, Fno)
				Call F_OutParaPercent(AN_LineColorShade, Fno)
				Call F_OutParaStar(AN_LineThick, Fno)
				Call F_OutParaStd(AN_PaintColor, Fno)
				Call F_OutParaPercent(AN_PaintColorShade, Fno)
				Call F_OutParaStd(AN_AroundType, Fno)
				' The turn type is written only for the 四角 wrap type.
				If G_FigureArray(AN_AroundType, Fno) = "四角" Then
					Call F_OutParaStd(AN_TurnType, Fno)
				End If

				Call F_OutParaStar(AN_AkiOutTop, Fno)
				Call F_OutParaStar(AN_AkiOutBottom, Fno)
				Call F_OutParaStar(AN_AkiOutLeft, Fno)
				Call F_OutParaStar(AN_AkiOutRight, Fno)

				Call F_OutParaStar(AN_TopLeftR, Fno)
				Call F_OutParaStar(AN_TopRightR, Fno)
				Call F_OutParaStar(AN_BottomRightR, Fno)
				Call F_OutParaStar(AN_BottomLeftR, Fno)

				Call F_OutParaStd(AN_FigRotate, Fno)

				S_Text_f = False
				' Text and image figures are matched on their full type strings, including the
				' leading digit. Each adds its own field set, and images also get fixed 中央
				' placement lines.
				If G_FigureArray(AN_FigType, Fno) = "1テキスト" Then
					Call F_OutParaStd(AN_FontName, Fno)
					Call F_OutParaStar(AN_SizeW, Fno)
					Call F_OutParaStar(AN_SizeH, Fno)

					Call F_OutParaStd(AN_CompDir, Fno)
					Call F_OutParaStar(AN_LineVal, Fno)
					Call F_OutParaStar(AN_TopMargin, Fno)
					Call F_OutParaStar(AN_BottomMargin, Fno)
					Call F_OutParaStar(AN_LeftMargin, Fno)
					Call F_OutParaStar(AN_RightMargin, Fno)
					Call F_OutParaStd(AN_DanNum, Fno)
					Call F_OutParaStar(AN_DanVal, Fno)
					Call F_OutParaStd(AN_KumiMode, Fno)
					If G_FigureArray(AN_Text, Fno) <> "" Then
						Call F_OutParaStd(AN_Text, Fno)
					End If

				End If
				If G_FigureArray(AN_FigType, Fno) = "2画像" Then
					Call F_OutParaStar(AN_OffsetW, Fno)
					Call F_OutParaStar(AN_OffsetH, Fno)
					Call F_OutParaPercent(AN_RateW, Fno)
					Call F_OutParaPercent(AN_RateH, Fno)
					Call F_OutParaStd(AN_RotateImage, Fno)
					Call F_OutParaStd(AN_FitW, Fno)
					Call F_OutParaStd(AN_FitH, Fno)
					Call F_OutParaStd(AN_FlipH, Fno)
					Call F_OutParaStd(AN_FlipV, Fno)

					Call F_OutParaLF("画像横配置=中央")
					Call F_OutParaLF("画像縦配置=中央")
					Call F_OutParaStd(AN_SameRateFit, Fno)

					If G_FigureArray(AN_Gazou, Fno) <> "" Then
						Call F_OutParaStd(AN_Gazou, Fno)
					End If
				End If
			End If
			Call F_OutParaLF("")
		Next

		' =====================================================
		' ▲ BOX-parameter
		' =====================================================
		' ----------------------- 1-1. 結　果 -------------------------------------
		If G_visible = True Then

			Dim MsgTitle As Object = "MC-Smart Boxパラメータ作成　終了"
			Dim MsgStr As Object = "出力パラメータファイル＝" & G_out_param & vbCrLf & vbCrLf

			Call F_MsgBox(MsgStr, MsgBoxStyle.OkOnly, MsgTitle)
		End If

		Call F_LogOut("★★★ MC-Smart Boxパラメータ作成　正常終了 ★★★")
		Call F_Quit(100)

	End Sub
End Module
