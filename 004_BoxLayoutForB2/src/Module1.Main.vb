' Runs one batch layout job from start to finish. It reads command-line switches and parses the
' definition file into page, koma and box tables. It then reads the tagged text line by line into
' layout tables and gives every koma a position by searching for free space, adding pages when a
' page is full. Next it writes a tab-separated dump of every table and a script of area and page
' records, saves the layout document, runs the script in the automated layout application and
' saves again. All state lives in module-level G_ tables shared with the F_ helpers, so the order
' matters: positions are fixed before chain info is built, area numbers are assigned in the area
' section before page records use them, and real-time composition stays off from template load
' until the script has run.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading


Partial Module Module1

    '---------------------------------------------------------------------------------------------------------
    '  Sub Main
    Sub Main(ByVal G_Arg As String())
        ' With Resume Next active for the whole routine, a failing statement is skipped silently.
        ' Errors are noticed only where Err is checked explicitly or where F_QuitIfError is
        ' called, so any new step that can fail needs its own check.
        On Error Resume Next
        Dim i, j, n, e As Integer
        ' Most of these locals are Object, so arithmetic and comparisons on them use late binding
        ' and run-time conversion. For example, area_serial + 0 at the progress check forces a
        ' numeric value before Mod.
        Dim KomaLayTblCnt, GyouRemain, KomaKey, TmpArr, BoxTagNo As Object
        Dim Comp_to_EndX, Comp_to_EndY As Integer
        Dim targetPage As Object
        Dim p, TagF, CompXY, f As Object
        Dim PageFlame As Boolean
        Dim str As String
        Dim G_Docu_AreaNo, G_PageAreaNo, G_saved_PageNo As Integer
        Dim tmp_pageno, tmp_boxname, tmp_komaname, tmp_type As Object
        Dim Pre_Section, Post_Section, ShizenKaiPage, LayoutPageNum, SectionStartPageNo As Object
        Dim MaxPage As Integer
        Dim G_BoxDelFlag As Boolean
        Dim OldPageNum, lastDanNo, G_IniPageNo, G_IniBoxNo, G_IniKomaNo As Integer
        Dim IsPageHead, OtherSecPageNo, tmpOldFigX As Object
        Dim G_KomaLayTblCnt, G_BoxLayTblCnt, lastTopleftFigXPlus As Integer
        Dim area_serial, RecordX, RecordY, Yoko_Komi, MumBoxNo, KidBoxNo, JyoukyouNO, DelResult As Object

        '-- Boxタイプのテーブルへ突っ込み--
        BoxTypeTb(CA_BoxPgTNo) = C_Int
        ' BoxTypeTb pairs each box-table column index with a type code. This first group gets
        ' C_Int: the page and koma table references, the shapes, flags and counts, the image
        ' ratios and angle, the chain links and both area numbers.
        BoxTypeTb(CA_BoxKomaTNo) = C_Int
        BoxTypeTb(CA_FigShape) = C_Int
        BoxTypeTb(CA_BoxLineColorShade) = C_Int
        BoxTypeTb(CA_BoxPaintColorShade) = C_Int
        BoxTypeTb(CA_BoxAroundType) = C_Int
        BoxTypeTb(CA_BoxTurnType) = C_Int
        BoxTypeTb(CA_BoxFigRotate) = C_Int
        BoxTypeTb(CA_BoxDanNum) = C_Int
        BoxTypeTb(CA_BoxRateW) = C_Int
        BoxTypeTb(CA_BoxRateH) = C_Int
        BoxTypeTb(CA_BoxRotateImage) = C_Int
        BoxTypeTb(CA_BoxFitCenter) = C_Int
        BoxTypeTb(CA_BoxMumNo) = C_Int
        BoxTypeTb(CA_BoxKidNo) = C_Int
        BoxTypeTb(CA_DocuAreaNo) = C_Int
        BoxTypeTb(CA_PageAreaNo) = C_Int

        ' Sizes, offsets (current and pre-rotation), margins, outer spacing, corner radii, the
        ' text metrics and the justification values are tagged C_Lng.
        BoxTypeTb(CA_BoxOffX) = C_Lng
        BoxTypeTb(CA_BoxOffY) = C_Lng
        BoxTypeTb(CA_BoxWidth) = C_Lng
        BoxTypeTb(CA_BoxHeight) = C_Lng
        BoxTypeTb(CA_BoxOffX_old) = C_Lng
        BoxTypeTb(CA_BoxOffY_old) = C_Lng
        BoxTypeTb(CA_BoxWidth_old) = C_Lng
        BoxTypeTb(CA_BoxHeight_old) = C_Lng
        BoxTypeTb(CA_BoxLineThick) = C_Lng
        BoxTypeTb(CA_BoxAkiOutTop) = C_Lng
        BoxTypeTb(CA_BoxAkiOutBottom) = C_Lng
        BoxTypeTb(CA_BoxAkiOutLeft) = C_Lng
        BoxTypeTb(CA_BoxAkiOutRight) = C_Lng
        BoxTypeTb(CA_BoxTopLeftR) = C_Lng
        BoxTypeTb(CA_BoxTopRightR) = C_Lng
        BoxTypeTb(CA_BoxBottomRightR) = C_Lng
        BoxTypeTb(CA_BoxBottomLeftR) = C_Lng
        BoxTypeTb(CA_BoxSizeW) = C_Lng
        BoxTypeTb(CA_BoxSizeH) = C_Lng
        BoxTypeTb(CA_BoxLineVal) = C_Lng
        BoxTypeTb(CA_BoxTopMargin) = C_Lng
        BoxTypeTb(CA_BoxBottomMargin) = C_Lng
        BoxTypeTb(CA_BoxLeftMargin) = C_Lng
        BoxTypeTb(CA_BoxRightMargin) = C_Lng
        BoxTypeTb(CA_BoxDanVal) = C_Lng
        BoxTypeTb(CA_BoxOffsetW) = C_Lng
        BoxTypeTb(CA_BoxOffsetH) = C_Lng
        BoxTypeTb(CA_BoxJustH) = C_Lng
        BoxTypeTb(CA_BoxJustV) = C_Lng

        ' Later assignments overwrite earlier ones, so a field named in two groups takes the
        ' type assigned last.
        BoxTypeTb(CA_FigType) = C_Moj
        BoxTypeTb(CA_BoxName) = C_Moj
        BoxTypeTb(CA_BoxFigID) = C_Moj
        BoxTypeTb(CA_BoxFigName) = C_Moj
        BoxTypeTb(CA_BoxLineID) = C_Moj
        BoxTypeTb(CA_BoxLineColorID) = C_Moj
        BoxTypeTb(CA_BoxPaintColor) = C_Moj
        BoxTypeTb(CA_BoxFontName) = C_Moj
        BoxTypeTb(CA_BoxCompDir) = C_Moj
        BoxTypeTb(CA_BoxKumiMode) = C_Moj
        BoxTypeTb(CA_BoxText) = C_Moj
        BoxTypeTb(CA_BoxFitW) = C_Moj
        BoxTypeTb(CA_BoxFitH) = C_Moj
        BoxTypeTb(CA_BoxFlipH) = C_Moj
        BoxTypeTb(CA_BoxFlipV) = C_Moj
        BoxTypeTb(CA_BoxSameRate) = C_Moj
        BoxTypeTb(CA_BoxGazou) = C_Moj
        BoxTypeTb(CA_BoxTopLeft) = C_Moj
        BoxTypeTb(CA_BoxChain) = C_Moj
        BoxTypeTb(CA_BoxChainKey) = C_Moj

        ' Both objects are created through late-bound COM. G_fso is used below for every delete,
        ' open, read and write of the work, definition and tagged files.
        WshShell = CreateObject("WScript.Shell")
        G_fso = CreateObject("Scripting.FileSystemObject")

        '-- なにも引数がなければメッセージ出して終了
        If G_Arg.Count <= 0 Then
            ' G_alert is set before the call, so the start-up message runs with alerts switched on
            ' when the program is started with no arguments at all.
            G_alert = True
            S_MsgStartUp_Quit()
        End If

        '-----------------------------------------------------------------------------------------//
        '------------ 2017/7/4 ------------------------//
        Dim strFullPath As String = Path.GetFullPath(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim strFileName As String = Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location)
        ' GetFullPath and GetFileName both take the same assembly location, so removing the file
        ' name leaves the folder with its trailing backslash. G_ExeFolder is later concatenated
        ' directly with file names such as hMsgBox.exe.
        G_ExeFolder = Replace(strFullPath, strFileName, "")
        G_work_folder = Replace(G_ExeFolder, "\sys\ext_exe", "\usr\work")

        '--- 初期化 ---
        G_MsgExeObj = Nothing
        G_ProcObj = Nothing
        G_ExeMsgBox = G_ExeFolder & "hMsgBox.exe"

        Dim DATE_NOW As Date = Date.Now, G_ThisMonth As String
        ' Takes two characters starting at position 6 of the date's string form. That string
        ' follows the current culture, and for a yyyy/MM/dd layout those two characters are the
        ' month digits.
        G_ThisMonth = Mid(DATE_NOW, 6, 2)


        G_log_file = Replace(G_ExeFolder, "\sys\ext_exe\", "\usr\log\monthlog_\\\\.txt")
        G_log_file = Replace(G_log_file, "\\\\", G_ThisMonth)
        '-----------------------------------------------------------------------------------------//


        '-------------------------------------------------------
        '--- 引数解析
        For i = 0 To G_Arg.Count - 1

            ' Only the first three characters are compared, so /vi, /visible and /view all set the
            ' same flag, and a value switch must carry its colon in the third position.
            p = True

            Select Case Left(G_Arg(i), 3)
                Case "/i:"
                    G_TagTextFile = F_GetName(G_Arg(i))
                Case "/t:"
                    G_b2_template = F_GetName(G_Arg(i))
                Case "/s:"
                    G_b2_section = F_GetName(G_Arg(i))
                Case "/o:"
                    G_out_b2_doc = F_GetName(G_Arg(i))
                Case "/p:"
                    G_param_file = F_GetName(G_Arg(i))
                Case "/l:"
                    G_log_file = F_GetName(G_Arg(i))
                Case "/w:"
                    G_work_folder = F_GetName(G_Arg(i))
                Case "/r:"
                    G_return_value_file = F_GetName(G_Arg(i))
                Case "/vi"
                    G_visible = True
                Case "/al"
                    G_alert = True
                Case "/ov"
                    G_overwrite = True
                Case "/ke"
                    G_keep_open = True
                Case "/cl"
                    G_doc_close = True
                Case "/de"
                    G_Debug = True
                Case Else
                    ' An argument that matches no switch is classified by its last four
                    ' characters. Only a four-character extension such as .bxp or .log can match,
                    ' and anything else ends the run through S_MsgStartUp_Quit.
                    Select Case Right(G_Arg(i), 4)
                        Case LAYOUT_EXTENSION
                            G_out_b2_doc = G_Arg(i)
                        Case ".bxp"
                            G_param_file = G_Arg(i)
                        Case ".log"
                            G_log_file = G_Arg(i)
                        Case Else
                            S_MsgStartUp_Quit()
                    End Select
            End Select
        Next i
        '------------------------------------------------------

        If G_overwrite = True Then
            ' The single /ov switch drives both deletion flags. Only G_Delete_QText is read in
            ' this routine, and it decides whether the section's body text is removed before
            ' import.
            G_Delete_QText = True
            G_Delete_QBox = True
        Else
            G_Delete_QText = False
            G_Delete_QBox = False
        End If

        F_LogOut("★★★ MC-Smart Box Layout　開始 ★★★")
        '-- フォルダ名の制御と、ワークファイル名決定--
        If Right(G_work_folder, 1) <> "\" Then
            ' A folder given with /w: may lack the trailing backslash, and every work file name
            ' below is built by plain concatenation.
            G_work_folder = G_work_folder & "\"
        End If
        ' All work files share the Wrk prefix. The cleanup below deletes only the .txt ones, so
        ' WrkDebug.vbs and WrkDebug.smd are left in place and simply overwritten later.
        G_BoxTxtF = G_work_folder & "WrkMyScript.txt"
        G_MainTxtF = G_work_folder & "WrkMainPage.txt"
        G_WorkDatF = G_work_folder & "WrkInside.txt"
        G_DebugVbsF = G_work_folder & "WrkDebug.vbs"
        G_Debug_b2_doc = G_work_folder & "WrkDebug.smd"

        F_LogOut("G_BoxTxtF=" & G_BoxTxtF)
        F_LogOut("G_MainTxtF=" & G_MainTxtF)
        F_LogOut("G_WorkDatF=" & G_WorkDatF)

        '-- 一旦全部ワークファイルを削除してからの開始
        On Error Resume Next

        ' FileSystemObject.DeleteFile raises an error when the wildcard matches nothing, so a
        ' fresh work folder also lands in this branch. The error is only logged, and Err is
        ' cleared so the next check starts clean.
        G_fso.DeleteFile(G_work_folder & "Wrk*.txt")
        If Err.Number <> 0 Then
            F_LogOut("前回のワークファイル削除エラー　エラー番号 " & Err.Number & " " & Err.Description)
        End If
        Err.Clear()


        '-- 引数の内容を一覧で表示（デバッグ用）--
        For i = 0 To G_Arg.Count - 1
            F_LogOut("引数" & i & "：" & G_Arg(i))
        Next i

        '-- 引数としてテンプレートファイル名とテキストファイル名とコマ定義ファイル名がないと中止する。
        If G_b2_template = "" Or G_TagTextFile = "" Or G_out_b2_doc = "" Then
            ' The template, the tagged text and the output document are all required. The
            ' definition file is not checked here because it may still be found inside the tagged
            ' text.
            S_MsgStartUp_Quit()
        End If

        '-- テンプレートファイル名を出力先のファイル名とする ------ 6/25 -----
        If G_b2_template = "" Then
            G_b2_template = G_out_b2_doc
        End If

        ' The chain flag starts False and is read only after chain info has been built. Box
        ' sorting by chain order happens only if something during processing sets it True.
        G_BoxChain = False

        '--------------------------------------------------------------------
        '---------- 1), コマ定義ファイル解析 ------------------^^^^^^^^^^^^^^^
        '--------------------------------------------------------------------

        S_MsgBoxEndStart("コマ定義ファイルの解析中(1/5)")

        If G_param_file = "" Then
            ' With no definition file from /p: or a .bxp argument, the name is looked up in the
            ' tagged text under the first key. If that yields empty, the second key is tried.
            G_param_file = F_GetParamFromTagFile(G_TagTextFile, "コマ定義ファイル")
            If G_param_file = "" Then
                G_param_file = F_GetParamFromTagFile(G_TagTextFile, "パラメータ名")
            End If
            ' Surrounding double quotes are stripped only when both ends have one. For example,
            ' "C:\a.bxp" in quotes becomes C:\a.bxp, while a value with a single quote is kept as
            ' it is.
            If Left(G_param_file, 1) = Chr(34) And Right(G_param_file, 1) = Chr(34) Then
                G_param_file = Mid(G_param_file, 2, Len(G_param_file) - 2)
            End If
            ' This keyword makes the template itself serve as the definition file. Its extension
            ' then goes through the conversion step just below.
            If G_param_file = "テンプレートと兼用" Then
                If G_b2_template = "" Then
                    F_msg_quit("「コマ定義ファイル=テンプレートと兼用」指定に対し、テンプレート未指定")
                Else
                    G_param_file = G_b2_template
                End If
            End If
            F_LogOut("タグ付きテキスト内のコマ定義ファイル名＝" & G_param_file)
        Else
            F_LogOut("パラメータファイル内のコマ定義ファイル名＝" & G_param_file)
        End If

        '-------------------------------------------------
        ''--- コマ定義ファイルが拡張子.smdの場合は.ini形式に変換
        If Right(G_param_file, 4) = LAYOUT_EXTENSION Or Right(G_param_file, 4) = ".ini" Then
            ' Definition files ending in LAYOUT_EXTENSION or .ini are passed to F_Exec_MakePara
            ' together with the work folder, the log path and all arguments. Its return value
            ' replaces G_param_file, and an empty result is caught by the next check.
            G_param_file = F_Exec_MakePara(G_param_file, G_work_folder, G_log_file, G_Arg)
        End If
        '-------------------------------------------------

        If G_param_file = "" Then
            F_msg_quit("コマ定義ファイル（" & G_param_file & "）が開けません。")
        End If


        G_PageInfoTblNo = 0
        G_KomaInfoTblNo = 0
        G_BoxInfoTblNo = 0
        G_ShizenKaiPage = 1

        On Error Resume Next
        Err.Clear()
        ' The third argument creates a missing file, so a wrong path gives an empty
        ' read rather than an error, and the fourth opens the file as Unicode.
        ParaF = G_fso.OpenTextFile(G_param_file, ForReading, True, True)   '-- 念の為オープンリトライ付き
        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_param_file=" & G_param_file & ")" & Err.Description)
        End If

        F_LogOut("コマ定義ファイルの読み込み。頁／コマ／Box情報テーブルの作成")
        ' Lines starting with ";" are skipped. A [name] line picks the current section, and the
        ' part before the first underscore chooses which table grows, so [KomaDef_2] counts as
        ' KomaDef. Every following key=value line goes into the newest row.
        Do Until ParaF.AtEndOfStream              '-- パラメータファイルの最終行まで繰り返し
            ParaRec = ParaF.ReadLine
            If Left(ParaRec, 1) = ";" Then
                '--- コメントスキップ☆
            ElseIf Left(ParaRec, 1) = "[" And Right(ParaRec, 1) = "]" Then
                '--- セクション処理 ---
                ParaSection = Mid(ParaRec, 2, Len(ParaRec) - 2)
                ' The section name keeps working after the loop moves on: key lines that follow
                ' are routed by ParaSectionBase until the next bracket line changes it.
                ParaSectionParts = Split(ParaSection, "_")
                ParaSectionBase = ParaSectionParts(0)

                ' Each F_ReDim call returns the new row count of its table. A koma row is linked
                ' to the latest page row, and a box row to the latest page and koma rows, so
                ' definitions must appear in page, koma, box order.
                Select Case ParaSectionBase
                    Case "PageDef"
                        G_PageInfoTblNo = F_ReDimPageInfo(G_PageInfoTblNo)

                    Case "KomaDef"

                        G_KomaInfoTblNo = F_ReDimKomaInfo(G_KomaInfoTblNo, G_PageInfoTblNo)

                    Case "BoxDef"

                        G_BoxInfoTblNo = F_ReDimBoxInfo(G_BoxInfoTblNo, G_PageInfoTblNo, G_KomaInfoTblNo)

                End Select
            Else
                e = InStr(1, ParaRec, "=")
                ' The test e >= 2 needs at least one character before "=". Lines without "=", or
                ' starting with it, are ignored. The value keeps any further "=" signs because Mid
                ' takes everything after the first one.
                If e >= 2 Then
                    '--- キー（変数名）と値（データ＆引数）に分離
                    KomaKey = Left(ParaRec, e - 1) : TmpArr = Mid(ParaRec, e + 1)
                    Select Case ParaSectionBase
                        Case "BaseDef" ' Ver 8.6 以降
                            ' BaseDef holds settings that apply to the whole job rather than to a
                            ' table row. A key not listed here is ignored.
                            Select Case KomaKey
                                Case "代用段落名" : G_LBoxTag = TmpArr
                                Case "単位"
                                    ' The unit is chosen by the first letter of the value alone,
                                    ' so "mm" and "m" both give 10000. A letter not listed leaves
                                    ' G_Unit at its earlier value.
                                    Select Case Left(TmpArr, 1)
                                        Case "s" : G_Unit = 1.0#
                                        Case "m" : G_Unit = 10000.0#
                                        Case "c" : G_Unit = 100000.0#
                                        Case "p" : G_Unit = 3527.7777777777778#
                                        Case "j" : G_Unit = 3514.0#
                                        Case "i" : G_Unit = 254000.0#
                                        Case "q" : G_Unit = 2500.0#
                                    End Select
                                ' G_Toji is compared later with the two binding strings to decide,
                                ' by page parity, whether a koma that still finds no space after a
                                ' page advance is forced to the page origin.
                                Case "綴じ方向" : G_Toji = TmpArr
                            End Select
                        Case "PageDef"
                            F_StorePageInfo(KomaKey, TmpArr, G_PageInfoTblNo)

                        Case "KomaDef"

                            F_StoreKomaInfo(KomaKey, TmpArr, G_KomaInfoTblNo)

                        Case "BoxDef"
                            F_StoreBoxInfo(KomaKey, TmpArr, G_BoxInfoTblNo)

                    End Select
                End If
            End If
        Loop
        ParaF.Close()

        '-------------------------------------------------------------------------
        '------------ 2), ベース部高速開示処理 -----------^^^^^^^^^^^^^
        '-------------------------------------------------------------------------

        S_MsgBoxEndStart("テンプレートファイル解析中(2/5)")
        ' The template is opened here and becomes G_B2Doc. Every later document call, save and
        ' removal of body text goes through that object.
        CreateB2Object()

        F_LogOut("組版を一時ストップ")
        ' Real-time composition stays off while body text is removed and imported and the document
        ' is saved and reopened. It is switched back on only after the box script has run.
        G_B2Doc.RealTimeComp = False
        G_PrePageNum = F_GetPrePageNum()

        ' The page height and width are read once from the template and kept for the layout
        ' helpers.
        G_MaxPageH = G_B2Doc.PageH
        G_MaxPageW = G_B2Doc.PageW


        '--------------------------------------------------------
        '------------ 3), コマ割り演算 -----------^^^^^^
        '--------------------------------------------------------
        S_MsgBoxEndStart("コマ割り演算中(3/5)")

        ' Reading and layout run in a fixed order. Each tagged line is split into the pending koma
        ' and box line buffers, a koma name or box name moves the current row, and the line is
        ' then saved into the current koma and box rows.
        G_PagePos = 1                          ' 現在のタグ付きテキスト原稿位置

        On Error Resume Next
        Err.Clear()
        TagF = G_fso.OpenTextFile(G_TagTextFile, ForReading, True, True)   '-- 念の為オープンリトライ付き
        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_TagTextFile=" & G_TagTextFile & ")" & Err.Description)
        End If

        G_HonbunFlag = True
        ' Both counters start at row 1, so row 0 of each table is never the target of a tagged
        ' line. The stacking pass below relies on that when it reads row n-1.
        G_KomaLayTbCnt = 1
        G_BoxLayTbCnt = 1

        F_LogOut("タグ付きテキストを行単位で入力")
        G_LineNo = 0
        Do Until TagF.AtEndOfStream
            '-- 1) タグ付きテキスト読み込み
            TaggedText = TagF.ReadLine
            G_LineNo += 1
            If G_LineNo Mod 5000 = 0 Then
                S_MsgBoxEndStart("コマ割り演算中(3/5)" & vbCrLf & "読み込み済みタグ付きテキスト＝" & G_LineNo & "行")
            End If

            '-- 2) タグの分解と、タグからコマ定義テーブル、Box定義テーブル、Box流し込み用テーブルへのコピー
            F_Split_ParameterToBuffer(TaggedText)

            '-- 3) コマの追加
            If G_KomaLayLine(CA_KmL_KomaName) <> "" Then
                ' A new koma name opens a new koma row. The pending text of the current box is
                ' flushed before G_BoxLayTbCnt moves to a fresh box row tied to that koma, so text
                ' is never written into the wrong row.
                G_KomaLayTbCnt = F_Extend_KomaLayTbl(G_KomaLayLine(CA_KmL_KomaName))
                F_SaveText_BoxLayTb(G_BoxLayTbCnt)
                G_BoxLayTbCnt = F_Extend_BoxLayTbl(G_KomaLayTbCnt)
            End If

            '-- 3-2)Box有り情報かFalse設定もしくは新Box追加
            If G_BoxLayLine(CA_BoxName) = "￥全Ｂｏｘ￥" Then
                ' The all-boxes marker flags every box row belonging to the current koma for
                ' output and does not change the current box row.
                For n = 1 To UBound(G_BoxLayTb, 2)
                    If G_BoxLayTb(CA_BoxKomaTNo, n) = G_KomaLayTbCnt Then
                        G_BoxLayTb(CA_BoxOutputFlag, n) = True
                    End If
                Next n
            ElseIf G_BoxLayLine(CA_BoxName) <> "" Then
                ' A named box also flushes pending text first. F_Find_BoxLayTbl then returns the
                ' row of that box name within the current koma, and the row is marked for output.
                F_SaveText_BoxLayTb(G_BoxLayTbCnt)
                ' Only boxes marked here or by the all-boxes marker pass the output-flag test in
                ' the page loop, so an unmarked box gets an area record but no placement.
                G_BoxLayTbCnt = F_Find_BoxLayTbl(G_KomaLayTbCnt, G_BoxLayLine(CA_BoxName))
                G_BoxLayTb(CA_BoxOutputFlag, G_BoxLayTbCnt) = True
            End If


            ' When the current koma counter is 0, a layout direction given on the line is copied
            ' into the latest page row's direction column.
            If G_KomaLayTbCnt = 0 Then
                '-- 3-3)コマ割り用頁数更新
                If G_KomaLayLine(CA_KmL_LayoutDir) <> "" Then
                    G_PageInfo(CA_PgLayDir, G_PageInfoTblNo) = G_KomaLayLine(CA_KmL_LayoutDir)
                End If
            End If

            '-- 4) 現在行をコマ配置テーブルへ保存
            F_Save_KomaLayTbl(G_KomaLayTbCnt)
            '-- 5) 現在行をBox流し込み用テーブルへ保存
            F_Save_BoxLayTbl(G_BoxLayTbCnt)

        Loop
        ' The last box's text is still in the buffer when the file ends, because text is flushed
        ' only when the koma or box changes. The explicit flush after the loop covers that final
        ' box.
        TagF.Close()

        G_LineNo = 0
        F_SaveText_BoxLayTb(G_BoxLayTbCnt)

        '-- 6) コマサイズ縮小
        F_Reduce_KomaHW()


        '-- 7) 積木処理　
        F_LogOut("５．積木処理")
        ' Page number and alignment are inherited from the previous row when a row leaves them
        ' unset. For example, rows 1 to 3 with page 2, 0 and 0 all end up with page 2, and a blank
        ' alignment after an equal-spacing row stays equal-spacing. Row 1 reads row 0 as its
        ' predecessor.
        For KomaLayTblCnt = 1 To UBound(G_KomaLayTb, 2)
            G_KomaLayTbCnt = KomaLayTblCnt
            GyouRemain = G_KomaLayTb(CA_KmL_PageNo, G_KomaLayTbCnt - 1)
            KomaKey = G_KomaLayTb(CA_Kml_Align, G_KomaLayTbCnt - 1)
            ' A previous page below 1 becomes 0, and an unset alignment falls back to the grid
            ' alignment string.
            If GyouRemain < 1 Then GyouRemain = 0 '行頭コマなら０
            If KomaKey = "" Then KomaKey = "格子"  '初期設定
            ' These assignments fill only rows where the column is 0 or empty, so values given in
            ' the tagged text are never overwritten.
            If G_KomaLayTb(CA_KmL_PageNo, G_KomaLayTbCnt) = 0 Then G_KomaLayTb(CA_KmL_PageNo, G_KomaLayTbCnt) = GyouRemain
            If G_KomaLayTb(CA_Kml_Align, G_KomaLayTbCnt) = "" Then G_KomaLayTb(CA_Kml_Align, G_KomaLayTbCnt) = KomaKey
        Next KomaLayTblCnt

        '-----------------------------------------------------------------------------------------
        '--- コマ情報テーブル情報から全コマの座標位置を決定して行く--
        '-----------------------------------------------------------------------------------------
        n = 0 : str = "" : Comp_to_EndX = 0 : Comp_to_EndY = 0 : PageFlame = False
        ' Comp_to_EndX and Comp_to_EndY hold the end point of the last placed koma, and each
        ' free-space search starts from there. PageFlame records that a page was just advanced, so
        ' a koma that still has no space can be forced onto that page.
        F_LogOut("5-2．コマ配置テーブル内をScan")
        Do
            ' 座標位置がすでに設定されているコマでは飛ばす
            Do While G_KomaLayTb(CA_KmL_Status, n) = "$位置確定済み$" Or IsNothing(G_KomaLayTb(CA_KmL_W, n)) = True
                ' Rows already fixed, and rows whose width is Nothing, are skipped. Provisional
                ' equal-spacing rows are not skipped and can be revisited.
                n += 1
                If n > UBound(G_KomaLayTb, 2) Then Exit Do
            Loop
            ' The outer loop ends once the scan passes the last row; every exit from this loop
            ' leaves through this check or through the bounds checks below.
            If n > UBound(G_KomaLayTb, 2) Then Exit Do  'よって終了

            ' SetTmpArrayNo4TateGumi is called with the current row index before every space
            ' search for that row.
            SetTmpArrayNo4TateGumi(n)

            ' A koma marked for a page break resets the search start to the page origin, so the
            ' next search begins at 0,0.
            If G_KomaLayTb(CA_KmL_KaiPage, n) <> "" Then    '折り返し設定コマの場合
                Comp_to_EndX = 0 : Comp_to_EndY = 0                                    ' 折り返し後。x,yレジスタクリア
            End If

            '-- E点の座標をCompXY()に入れておいて、空space検索へ
            CompXY = F_FindSpace(n, Comp_to_EndX, Comp_to_EndY)
            ' CompXY carries the found x in index 0, y in index 1 and the free width in index 2. A
            ' width of 0 or less means no space on this page.
            F_QuitIfError("配置可能空間検索1")                                                ' Error の場合は終了
            '-- 空き無，もしくはスペースX値 <> End_X or スペースY値 <> End_Y の場合にはコマ位置を修正・・・
            '-- F_KomaJust(汲残，スペースY) をコールして確定してからもう一度空き検索 ----
            If G_KomaLayTb(CA_Kml_Align, n) = "均等" And (Comp_to_EndX <> CompXY(0) Or Comp_to_EndY <> CompXY(1)) Then
                '-- 残り汲み幅を均等割りで再セット
                F_KomaJust(GyouRemain, Comp_to_EndY)
                ' For an equal-spacing row, a found point different from the previous end point
                ' means the row wrapped. The leftover width is spread over the finished row,
                ' positions are fixed, and the search is repeated.
                F_FixKomaPos()
                CompXY = F_FindSpace(n, Comp_to_EndX, Comp_to_EndY)
                F_QuitIfError("配置可能空間検索2")                                                        ' Error の場合は終了
            End If

            ' A positive free width means the koma fits. Equal-spacing komas are kept provisional
            ' so the later spreading step can still move them.
            If CompXY(2) > 0 Then

                ' 空があった場合
                If G_KomaLayTb(CA_Kml_Align, n) = "均等" Then
                    '-- 均等割りで配置できると判断した場合
                    G_KomaLayTb(G_KmL_X, n) = CompXY(0)
                    G_KomaLayTb(G_KmL_Y, n) = CompXY(1)      '-- コマ位置を保存。
                    G_KomaLayTb(CA_KmL_Status, n) = "$均等用暫定位置$"
                    ' The leftover width after this koma is the free width minus its own width.
                    ' For example, a free width of 9000 and a koma width of 3000 leave 6000 for
                    ' the spreading step.
                    GyouRemain = CompXY(2) - G_KomaLayTb(G_KmL_W, n)
                Else
                    '-- 通常のコマ（均等割りでない）場合、コマ位置を確定。
                    G_KomaLayTb(G_KmL_X, n) = CompXY(0)
                    G_KomaLayTb(G_KmL_Y, n) = CompXY(1)      '-- コマ位置を保存。
                    G_KomaLayTb(CA_KmL_Status, n) = "$位置確定済み$"
                End If

                ' The next search starts right after this koma on the same row. For example, x
                ' 2000 with width 3000 gives a start of 5000 at the same y.
                Comp_to_EndX = CompXY(0) + G_KomaLayTb(G_KmL_W, n)
                Comp_to_EndY = CompXY(1)

                ' 折り返し有り
                BoxTagNo = G_KomaLayTb(CA_KmL_LF_Suu, n)

                ' An unset line-feed count is Nothing, which would fail the string conversion, so
                ' it is mapped to "" here and means no line feed.
                If IsNothing(BoxTagNo) Then
                    str = ""
                Else
                    str = BoxTagNo        '折り返し対象コマ名称（文字）
                End If

                ' With a line-feed count, an equal-spacing row is spread again first, because the
                ' line feed ends that row.
                If str = "" Then
                    '-- 折り返し設定なしはここで終了 -----
                Else
                    ' 折り返しのある場合、均等割りの場合、コマ位置を再度修正。
                    If G_KomaLayTb(CA_Kml_Align, n) = "均等" Then
                        '-- 均等割りで配置できると判断した場合
                        F_KomaJust(GyouRemain, G_KomaLayTb(G_KmL_Y, n))
                        F_FixKomaPos()
                        CompXY = F_FindSpace(n, Comp_to_EndX, Comp_to_EndY)
                        F_QuitIfError("配置可能空間検索2")                                                        ' Error の場合は終了
                    End If
                    Comp_to_EndX = 0
                    ' A line feed moves the search down by the page's grid height times the count
                    ' and back to x 0. For example, y 1000, grid height 500 and a count of 2 give
                    ' 0,2000. A negative count that would push y below 0 is clamped at 0.
                    Comp_to_EndY = Comp_to_EndY + G_PageInfo(G_PgGridH, G_KomaLayTb(CA_KmL_PgTNo, n)) * BoxTagNo

                    If Comp_to_EndY < 0 Then Comp_to_EndY = 0
                End If

                ' n advances only after a successful placement. When no space is found, the same
                ' row is tried again on the next page.
                n += 1
                If n > UBound(G_KomaLayTb, 2) Then
                    Exit Do
                Else
                    PageFlame = False
                End If

            Else
                '--------------------------------------------------------------
                ' 空きがなくなったため改頁処理。
                ' 頁と段を１つづつ進める。（積木処理はページが変わってもつづく）

                If PageFlame = True Then
                    '-- 上段で段飛ばした場合、Ｘレジスタを０に・・
                    G_KomaLayTb(G_KmL_X, n) = 0      '-- コマ位置を保存。
                    ' A koma that already triggered a page advance and still finds no space is
                    ' pinned to the origin and fixed, instead of advancing pages forever.
                    G_KomaLayTb(G_KmL_Y, n) = 0      '-- コマ位置を保存。
                    G_KomaLayTb(CA_KmL_Status, n) = "$位置確定済み$"
                    PageFlame = False
                Else
                    '------------------------------------------
                    ' 空きメモリが残っていない場合

                    ' 改頁処理
                    Do While CompXY(2) <= 0
                        '-- ページの再採番
                        RenumPageSuu = F_RenumPageNo(1, n)
                        ' F_RenumPageNo moves the rows from n onward by one page, and the search
                        ' restarts from the origin. The inner loop stops as soon as F_EmptyPage
                        ' reports that the koma's page is empty.
                        CompXY = F_FindSpace(n, 0, 0)
                        If F_EmptyPage(n) Then Exit Do     '　探しててスペース発生したらExit Do
                    Loop
                    Comp_to_EndX = 0
                    Comp_to_EndY = 0
                    '-----------------------------------------
                    ' 上段／下段 判定
                    TmpArr = G_KomaLayTb(CA_KmL_PageNo, n) Mod 2
                    ' Whether to pin next time depends on binding and page parity: right binding
                    ' with an odd page, or left binding with an even page, sets PageFlame.
                    PageFlame = False

                    If G_Toji = "右綴じ" And TmpArr = 1 Then
                        PageFlame = True
                    End If
                    If G_Toji = "左綴じ" And TmpArr = 0 Then
                        PageFlame = True
                    End If

                    ' A page count of 0 or less from F_RenumPageNo leaves the whole placement
                    ' loop, so the rows that remain keep no fixed position. Page numbers above
                    ' 10000 end the run.
                    If RenumPageSuu > 0 Then
                        '-- 頁追加成功
                        If G_KomaLayTb(CA_KmL_PageNo, n) <= 10000 Then
                        Else
                            ' 規定頁数( 10000 )を越えた場合、エラー終了
                            F_msg_quit("頁配置エラー（10,000ページ超過）。エラー終了")
                        End If
                    Else
                        '-- 頁追加不能 Loopから抜ける。
                        Exit Do
                    End If
                End If
            End If
        Loop

        '-----------------------------------------------------------------------------------------
        '--- 全コマの座標位置が確定してから、修正でチェーン関係
        '-----------------------------------------------------------------------------------------

        F_FixKomaPos()

        F_LogOut("チェーン情報生成")
        ' Chain order is cleared before it is built, so building twice gives the same result.
        F_ClearChainOrder()
        ' The chain links stored in the box table are row numbers of other box rows, and the page
        ' loop uses them as indexes into G_BoxLayTb.
        F_MakeChainInfo()
        '-----------------------------------------------------------------------------------------
        '--- チェーン情報生成後、ある場合Box情報テーブルをチェーン順に並べ替える
        '-----------------------------------------------------------------------------------------
        If G_BoxChain = True Then
            F_LogOut("チェーン順にBoxをソート")

            ' Sorting moves box rows, so the row-number links built a moment ago are cleared and
            ' rebuilt to match the new row order.
            F_SortBoxByChainOrder()
            F_ClearChainOrder()
            F_MakeChainInfo()
        End If

        ' The page loop below adds the pre-rotation offsets (the _old columns) to the koma
        ' position, so those columns must be in place before any records are written.
        F_OldRectangle_Rotatated()                  '-- 2nd シュート縦組用の旧座標 
        '--------------------------------------------------------------------------------------
        '---------- 4),  原稿に記された通りにMC-Smartの文書を生成 -----------
        '--------------------------------------------------------------------------------------
        S_MsgBoxEndStart("MC-Smart向けボックスデータ作成中(4/5)")
        Err.Clear()

        ' 該当本文を無くす
        If G_Delete_QText = True Then
            ' Body text of the target section is removed only when /ov was given. Otherwise the
            ' imported body adds to what the template already holds.
            DelResult = G_B2Doc.RemoveBodyText(G_b2_section)
            F_LogOut("セクションクリア「" & G_b2_section & "」")

        End If

        ' Err was cleared at the start of this stage, so an error raised by the removal or left
        ' over from chain building stops the run here.
        F_QuitIfError("本文テキスト削除エラー")

        ' The body import runs after the positions are fixed and before the page information is
        ' read back, so ShizenKaiPage reflects the document after import.
        F_ImportHonbun()                        ' 本文Import　

        ' ⑩データの出力--

        ShizenKaiPage = F_GetPageInfo_DelBox()
        ' Every table is dumped to WrkInside.txt as tab-separated rows: the row index followed by
        ' columns 0 through the table's size constant. Each row ends with vbCrLf, and a blank line
        ' separates the tables.
        F_LogOut("全コマの位置確定。そして、内部データの出力開始")

        On Error Resume Next
        Err.Clear()
        ' Writing truncates or creates the file. With no format argument it is written in the
        ' default non-Unicode format, unlike the debug VBS, which is opened as Unicode.
        G_WorkF = G_fso.OpenTextFile(G_WorkDatF, ForWriting, True) ' 初期化をした上で、データ格納ファイルを開ける
        ' The file is reopened for writing on every run, so its earlier content is replaced.
        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_WorkDatF=" & G_WorkDatF & ")" & Err.Description)
        End If

        ' Each block begins with the table's name and a heading line whose column titles follow
        ' the column order of the values written below it.
        G_WorkF.WriteLine("G_PageInfo" & vbTab & "★★★　内部データ　★★★")
        G_WorkF.WriteLine("★★　０）ページ情報テーブル：パラメータより読み込み　★★")
        G_WorkF.WriteLine("No." & vbTab & "頁体裁名" & vbTab & "奇数頁開始位置横" & vbTab & "偶数頁開始位置横" & vbTab & "奇数頁開始位置縦" & vbTab & "偶数頁開始位置縦" & vbTab & _
            "版面サイズ横" & vbTab & "版面サイズ縦" & vbTab & "格子サイズ横" & vbTab & "格子サイズ縦" & vbTab & "格子数横" & vbTab & "格子数縦" & vbTab & "積木方向")
        ' Row 0 of each table is included in the dump even though the layout pass writes tagged
        ' data only from row 1 onward.
        For i = 0 To UBound(G_PageInfo, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_PgTSize
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_PageInfo(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        '-----------------------------------------------------------
        G_WorkF.WriteLine("G_KomaInfo" & vbTab & "★★　１）コマ定義テーブル：パラメータより読み込んだ、コマ情報の配列　★★")
        G_WorkF.WriteLine("No." & vbTab & "頁情報番号" & vbTab & "コマ名" & vbTab & "コマ幅" & vbTab & "コマ高")
        For i = 0 To UBound(G_KomaInfo, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_KomTSize
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_KomaInfo(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        G_WorkF.WriteLine("G_BoxInfo" & vbTab & "★★　２）Box定義テーブル：パラメータより読み込んだ、Box情報の配列　★★")
        G_WorkF.WriteLine("No." & vbTab & "頁情報番号" & vbTab & "コマ情報番号" & vbTab & "タイプ" & vbTab & "BOX名" & vbTab & "形状種" & vbTab & "相対位置横" & vbTab & "相対位置縦" & vbTab & "幅" & vbTab & "高さ" & vbTab & "罫線種名" & vbTab & _
            "罫線カラー名" & vbTab & "罫線カラー濃度" & vbTab & "罫線太さ" & vbTab & "塗潰しカラー名称" & vbTab & "塗潰しカラー濃度" & vbTab & "回り込み種類" & vbTab & "折り返し種類" & vbTab & "外周上アキ" & vbTab & "外周下アキ" & vbTab & "外周左アキ" & vbTab & "外周右アキ" & vbTab & _
            "左上角丸半径" & vbTab & "右上角丸半径" & vbTab & "右下角丸半径" & vbTab & "左下角丸半径" & vbTab & "回転角度" & vbTab & _
            "書体名" & vbTab & "文字幅" & vbTab & "文字高" & vbTab & "組方向" & vbTab & "行送り量" & vbTab & "BOX内の天アキ" & vbTab & "BOX内の地アキ" & vbTab & "BOX内の左アキ" & vbTab & "BOX内の右アキ" & vbTab & "段数" & vbTab & "段間量" & vbTab & "組版モード名" & vbTab & _
            "テキスト初期値" & vbTab & _
            "横画像位置" & vbTab & "縦画像位置" & vbTab & "横比率" & vbTab & "縦比率" & vbTab & "画像角度" & vbTab & "横フィット状態" & vbTab & "縦フィット状態" & vbTab & "水平反転状態" & vbTab & "垂直反転状態" & vbTab & _
            "画像センター配置" & vbTab & "画像横配置" & vbTab & "画像縦配置" & vbTab & "縦横同比率調整" & vbTab & "画像ファイル" & vbTab & _
            "左上基準" & vbTab & "チェーン先のBOX名" & vbTab & "チェーン元のBOX番号" & vbTab & "チェーン先のBOX番号" & vbTab & "ソート用チェーンキー" & vbTab & "ドキュメント先頭からのエリア番号" & vbTab & "ページ先頭からのエリア番号" & vbTab & _
            "回転前の相対位置横" & vbTab & "回転前の相対位置縦" & vbTab & "回転前の幅" & vbTab & "回転前の高さ" & vbTab & _
            "Box出力フラグ" & vbTab & "BoxID" & vbTab & "BoxName")


        ' Box definitions and box layout rows share CA_BoxTSize as the last column index, so both
        ' tables have the same column layout.
        For i = 0 To UBound(G_BoxInfo, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_BoxTSize
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_BoxInfo(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        G_WorkF.WriteLine("G_KomaLayTb" & vbTab & "★★　３）コマ配置テーブル：タグ付きテキストより読み込まれ配置計算用配列。　★★")
        G_WorkF.WriteLine("No." & vbTab & "マスター名" & vbTab & "セクション名" & vbTab & "積木方向" & vbTab & "頁番号" & vbTab & "コマ配置位置Ｘ" & vbTab & "コマ配置位置Ｙ" & vbTab & "コマサイズＷ" & vbTab & "コマサイズＨ" & vbTab & "コマ可変Ｗ" & vbTab & "コマ可変Ｈ" & vbTab & _
            "コマ名" & vbTab & "揃え" & vbTab & "改行" & vbTab & "改頁" & vbTab & "重ね置き" & vbTab & "頁情報番号" & vbTab & "配置状況")
        For i = 0 To UBound(G_KomaLayTb, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_KmL_Size
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_KomaLayTb(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        G_WorkF.WriteLine("G_BoxLayTb" & vbTab & "★★　４）Box 流し込み用テーブル：タグ付きテキストより読み込まれたテキストや画像ファイル　★★")
        G_WorkF.WriteLine("No." & vbTab & "頁情報番号" & vbTab & "コマ配置番号" & vbTab & "タイプ" & vbTab & _
            "BOX名" & vbTab & "形状種" & vbTab & "相対位置横" & vbTab & "相対位置縦" & vbTab & "幅" & vbTab & "高さ" & vbTab & "罫線種名" & vbTab & _
            "罫線カラー名" & vbTab & "罫線カラー濃度" & vbTab & "罫線太さ" & vbTab & "塗潰しカラー名称" & vbTab & "塗潰しカラー濃度" & vbTab & "回り込み種類" & vbTab & "折り返し種類" & vbTab & "外周上アキ" & vbTab & "外周下アキ" & vbTab & "外周左アキ" & vbTab & "外周右アキ" & vbTab & _
            "左上角丸半径" & vbTab & "右上角丸半径" & vbTab & "右下角丸半径" & vbTab & "左下角丸半径" & vbTab & "回転角度" & vbTab & _
            "書体名" & vbTab & "文字幅" & vbTab & "文字高" & vbTab & "組方向" & vbTab & "行送り量" & vbTab & "BOX内の天アキ" & vbTab & "BOX内の地アキ" & vbTab & "BOX内の左アキ" & vbTab & "BOX内の右アキ" & vbTab & "段数" & vbTab & "段間量" & vbTab & "組版モード名" & vbTab & _
            "テキスト初期値" & vbTab & _
            "横画像位置" & vbTab & "縦画像位置" & vbTab & "横比率" & vbTab & "縦比率" & vbTab & "画像角度" & vbTab & "横フィット状態" & vbTab & "縦フィット状態" & vbTab & "水平反転状態" & vbTab & "垂直反転状態" & vbTab & _
            "画像センター配置" & vbTab & "画像横配置" & vbTab & "画像縦配置" & vbTab & "縦横同比率調整" & vbTab & "画像ファイル" & vbTab & _
            "左上基準" & vbTab & "チェーン先Box名" & vbTab & "チェーン先BOX番号" & vbTab & "チェーン元BOX番号" & vbTab & "ソート用チェーンキー" & vbTab & "絶対エリア番号" & vbTab & "頁内エリア番号" & vbTab & _
            "回転前X" & vbTab & "回転前Y" & vbTab & "回転前W" & vbTab & "回転前H" & vbTab & _
            "出力フラグ" & vbTab & "BoxID" & vbTab & "BoxName")


        For i = 0 To UBound(G_BoxLayTb, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_BoxTSize
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_BoxLayTb(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        G_WorkF.WriteLine("G_PageInfoTbl" & vbTab & "★★　６）頁情報情報テーブル　★★")
        G_WorkF.WriteLine("No." & vbTab & "マスター名" & vbTab & "セクション名" & vbTab & "Y_Start" & vbTab & "Y_End" & vbTab & "X_Start" & vbTab & "X_End")
        ' G_PageInfoTbl maps absolute page numbers to master and section names. The page records
        ' below use it to pick the master for each page.
        For i = 0 To UBound(G_PageInfoTbl, 2)
            G_WorkF.Write(i)
            For j = 0 To CA_STblSize
                G_WorkF.Write(vbTab)
                G_WorkF.Write(G_PageInfoTbl(j, i))
            Next
            G_WorkF.Write(vbCrLf)
        Next
        G_WorkF.Write(vbCrLf)

        ' The last two lines record the current master name and the odd-page, even-page and
        ' vertical origins that are added to every area position.
        G_WorkF.WriteLine("G_b2_master" & vbTab & "G_KisuuPageX" & vbTab & "G_GusuuPageX" & vbTab & "G_PageY")
        G_WorkF.WriteLine(G_b2_master & vbTab & G_KisuuPageX & vbTab & G_GusuuPageX & vbTab & G_PageY)

        G_WorkF.Close()
        G_WorkF = Nothing


        ''-------------------------------------------------------------------
        ''---- 5), Box流し込み用ファイル出力 --------------
        ''-------------------------------------------------------------------

        F_LogOut("７．Box流し込み用ファイル出力")

        On Error Resume Next
        Err.Clear()

        ' WrkMyScript.txt becomes the script passed to ExecuteMyScript. Lines starting with # are
        ' comment lines for the reader of the script, and data lines are tab-separated.
        G_WorkF = G_fso.OpenTextFile(G_BoxTxtF, ForWriting, True) ' 初期化をした上で、データ格納ファイルを開ける
        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_BoxTxtF=" & G_BoxTxtF & ")" & Err.Description)
        End If

        strFullPath = Path.GetFullPath(Reflection.Assembly.GetExecutingAssembly.Location)
        strFileName = Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location)

        ' The header line is stamped with the executable's last-modified time, taken through
        ' FileSystemObject.
        f = G_fso.GetFile(strFullPath)                                                           ' 実行ファイルオブジェクトの作成
        G_WorkF.WriteLine("#Created by BoxLayoutForB2 V1.00 (" & f.DateLastModified & ")")         ' 制作日を表示

        G_WorkF.WriteLine("#-------------------------------------------------")
        G_WorkF.WriteLine("# バージョン部")                                              '--  ⑨ヘッダーセクション-------
        G_WorkF.WriteLine("#-------------------------------------------------")

        ' A line with V and 5 is written before any area or page record.
        G_WorkF.WriteLine("V" & vbTab & "5")
        G_WorkF.WriteLine("#")

        F_LogOut("7-2．エリア定義部出力。Box定義テーブルより出力")

        G_WorkF.WriteLine("#-------------------------------------------------")
        G_WorkF.WriteLine("# エリア部")                                    '--  ⑪本文，エリア生成     ----
        G_WorkF.WriteLine("#-------------------------------------------------")
        G_WorkF.WriteLine("# T(テキストBOX)" & vbTab & "形状種" & vbTab & "幅" & vbTab & "高さ" & vbTab & "罫線種名" & vbTab & "罫線カラー名" & vbTab & "罫線カラー濃度" & vbTab & "罫線太さ" & vbTab & "塗潰しカラー名称" & vbTab & "塗潰しカラー濃度" & vbTab & "回り込み種類" & vbTab & "折り返し種類" & vbTab & "外周上アキ" & vbTab & "外周下アキ" & vbTab & "外周左アキ" & vbTab & "外周右アキ" & vbTab & _
            "左上角丸半径" & vbTab & "右上角丸半径" & vbTab & "右下角丸半径" & vbTab & "左下角丸半径" & vbTab & "回転角度" & vbTab & _
            "書体名" & vbTab & "文字幅" & vbTab & "文字高" & vbTab & "組方向" & vbTab & "行送り量" & vbTab & "BOX内の天アキ" & vbTab & "BOX内の地アキ" & vbTab & "BOX内の左アキ" & vbTab & "BOX内の右アキ" & vbTab & "段数" & vbTab & "段間量" & vbTab & "組版モード名")
        G_WorkF.WriteLine("# I(画像BOX)" & vbTab & "形状種" & vbTab & "幅" & vbTab & "高さ" & vbTab & "罫線種名" & vbTab & "罫線カラー名" & vbTab & "罫線カラー濃度" & vbTab & "罫線太さ" & vbTab & "塗潰しカラー名称" & vbTab & "塗潰しカラー濃度" & vbTab & "回り込み種類" & vbTab & "折り返し種類" & vbTab & "外周上アキ" & vbTab & "外周下アキ" & vbTab & "外周左アキ" & vbTab & "外周右アキ" & vbTab & _
            "左上角丸半径" & vbTab & "右上角丸半径" & vbTab & "右下角丸半径" & vbTab & "左下角丸半径" & vbTab & "回転角度" & vbTab & _
            "横画像位置" & vbTab & "縦画像位置" & vbTab & "横比率" & vbTab & "縦比率" & vbTab & "画像角度" & vbTab & "横フィット状態" & vbTab & "縦フィット状態" & vbTab & "水平反転状態" & vbTab & "垂直反転状態" & vbTab & _
            "画像横配置" & vbTab & "画像縦配置" & vbTab & "縦横同比率調整")

        G_WorkF.WriteLine("# D(図形)" & vbTab & "形状種" & vbTab & "幅" & vbTab & "高さ" & vbTab & "罫線種名" & vbTab & "罫線カラー名" & vbTab & "罫線カラー濃度" & vbTab & "罫線太さ" & vbTab & "塗潰しカラー名称" & vbTab & "塗潰しカラー濃度" & vbTab & "回り込み種類" & vbTab & "折り返し種類" & vbTab & "外周上アキ" & vbTab & "外周下アキ" & vbTab & "外周左アキ" & vbTab & "外周右アキ" & vbTab & _
            "左上角丸半径" & vbTab & "右上角丸半径" & vbTab & "右下角丸半径" & vbTab & "左下角丸半径" & vbTab & "回転角度" & vbTab & "左上基準")


        ' Area numbers are assigned in this pass and read back later by page and chain records, so
        ' this loop must run before the page section.
        G_Docu_AreaNo = 0 : G_PageAreaNo = 0
        ' The page-area counter restarts whenever the box's page differs from the last one. For
        ' example, boxes on pages 1, 1 and 2 get document numbers 1, 2, 3 and page numbers 1, 2,
        ' 1. A first box on page 3 also gets 1.
        G_saved_PageNo = 1

        ' The loop starts at row 1, so row 0 never gets an area. Rows with an empty box name are
        ' skipped and get no area number.
        For i = 1 To UBound(G_BoxLayTb, 2)
            G_BoxLayTbCnt = i
            If G_BoxLayTb(CA_BoxName, G_BoxLayTbCnt) <> "" Then
                G_Docu_AreaNo = G_Docu_AreaNo + 1
                G_BoxLayTb(CA_DocuAreaNo, G_BoxLayTbCnt) = G_Docu_AreaNo        '-- エリア番号（MC-Smart用　連番）

                ' The page comes from the koma row that the box points to, not from the box row
                ' itself.
                tmp_pageno = G_KomaLayTb(CA_KmL_PageNo, G_BoxLayTb(CA_BoxKomaTNo, G_BoxLayTbCnt))
                If G_saved_PageNo <> tmp_pageno Then
                    G_saved_PageNo = tmp_pageno
                    G_PageAreaNo = 1
                Else
                    G_PageAreaNo = G_PageAreaNo + 1
                End If

                G_BoxLayTb(CA_PageAreaNo, G_BoxLayTbCnt) = G_PageAreaNo '-- エリア番号（章立て出力用　頁）

                G_WorkF.Write("#" & vbCrLf)
                G_WorkF.Write("#-- エリア番号:" & G_BoxLayTb(CA_DocuAreaNo, G_BoxLayTbCnt))
                G_WorkF.Write(", Box S/N:" & CStr(G_BoxLayTbCnt))
                tmp_boxname = G_BoxLayTb(CA_BoxName, G_BoxLayTbCnt)
                G_WorkF.Write(", Box名:" & tmp_boxname)
                tmp_komaname = G_KomaLayTb(CA_KmL_KomaName, G_BoxLayTb(CA_BoxKomaTNo, G_BoxLayTbCnt))
                G_WorkF.Write(", コマ名:" & tmp_komaname & vbCrLf)

                tmp_type = G_BoxLayTb(CA_FigType, G_BoxLayTbCnt)
                If tmp_type = "テキスト" Then
                    G_WorkF.Write("T")
                ElseIf tmp_type = "画像" Then
                    G_WorkF.Write("I")
                ElseIf tmp_type = "図形" Then
                    G_WorkF.Write("D")
                Else
                    F_msg_quit("コマ名「" & tmp_komaname & "」内のBox名「" & tmp_boxname & "」が不明です。" & vbCrLf & vbCrLf & "MXPの設定もしくはコマ定義ファイルを再確認ください。")
                End If

                G_WorkF.Write(vbTab)
                ' Only shape codes 1 to 3 are accepted; any other value ends the run.
                Select Case G_BoxLayTb(CA_FigShape, G_BoxLayTbCnt)
                    Case 1 ' Rectangle
                        G_WorkF.Write("1")
                    Case 2 ' 円/楕円
                        G_WorkF.Write("2")
                    Case 3 ' 図形
                        G_WorkF.Write("3")
                    Case Else
                        F_msg_quit("形状種エラー（" & G_BoxLayTb(CA_FigShape, G_BoxLayTbCnt) & "）。（矩形｜円/楕円｜図形）なし。コマ名=" & G_KomaLayTb(CA_KmL_KomaName, G_BoxLayTb(CA_BoxKomaTNo, G_BoxLayTbCnt)) & " BOX名=" & G_BoxLayTb(CA_BoxName, G_BoxLayTbCnt) & " エラー終了")
                End Select

                F_OutWorkF(CA_BoxWidth_old, G_BoxLayTbCnt, 1)       ' 幅
                F_OutWorkF(CA_BoxHeight_old, G_BoxLayTbCnt, 1)       ' 高さ
                F_OutWorkF(9, G_BoxLayTbCnt, 0)       ' 罫線種名
                F_OutWorkF(10, G_BoxLayTbCnt, 3)       ' 罫線カラー名
                F_OutWorkF(11, G_BoxLayTbCnt, 1)       ' 罫線カラー濃度
                F_OutWorkF(12, G_BoxLayTbCnt, 1)       ' 罫線太さ
                F_OutWorkF(13, G_BoxLayTbCnt, 3)       ' 塗潰しカラー名称
                F_OutWorkF(14, G_BoxLayTbCnt, 1)       ' 塗潰しカラー濃度
                F_OutWorkF(15, G_BoxLayTbCnt, 1)       ' 回り込み種類
                F_OutWorkF(16, G_BoxLayTbCnt, 1)       ' 折り返し種類

                F_OutWorkF(CA_BoxAkiOutTop, G_BoxLayTbCnt, 1)       ' 外周上アキ
                F_OutWorkF(CA_BoxAkiOutBottom, G_BoxLayTbCnt, 1)       ' 外周下アキ
                F_OutWorkF(CA_BoxAkiOutLeft, G_BoxLayTbCnt, 1)       ' 外周左アキ
                F_OutWorkF(CA_BoxAkiOutRight, G_BoxLayTbCnt, 1)       ' 外周右アキ
                F_OutWorkF(CA_BoxTopLeftR, G_BoxLayTbCnt, 1)       ' 左上角丸半径
                F_OutWorkF(CA_BoxTopRightR, G_BoxLayTbCnt, 1)       ' 右上角丸半径
                F_OutWorkF(CA_BoxBottomRightR, G_BoxLayTbCnt, 1)       ' 右下角丸半径
                F_OutWorkF(CA_BoxBottomLeftR, G_BoxLayTbCnt, 1)       ' 左下角丸半径
                F_OutWorkF(CA_BoxFigRotate, G_BoxLayTbCnt, 1)       ' 回転角度

                ' The common fields are followed by type-specific ones. Text adds font,
                ' composition, margin and column fields, images add placement, ratio, fit and flip
                ' fields, and figures add only the top-left flag.
                If tmp_type = "テキスト" Then
                    F_OutWorkF(CA_BoxFontName, G_BoxLayTbCnt, 0)       ' 書体名
                    F_OutWorkF(CA_BoxSizeW, G_BoxLayTbCnt, 1)       ' 文字幅
                    F_OutWorkF(CA_BoxSizeH, G_BoxLayTbCnt, 1)       ' 文字高
                    F_OutWorkF(CA_BoxCompDir, G_BoxLayTbCnt, 2)       ' 組方向
                    F_OutWorkF(CA_BoxLineVal, G_BoxLayTbCnt, 1)       ' 行送り量
                    F_OutWorkF(CA_BoxTopMargin, G_BoxLayTbCnt, 1)       ' 天マージン
                    F_OutWorkF(CA_BoxBottomMargin, G_BoxLayTbCnt, 1)       ' 地マージン
                    F_OutWorkF(CA_BoxLeftMargin, G_BoxLayTbCnt, 1)       ' 左マージン
                    F_OutWorkF(CA_BoxRightMargin, G_BoxLayTbCnt, 1)       ' 右マージン

                    F_OutWorkF(CA_BoxDanNum, G_BoxLayTbCnt, 1)       ' 段数
                    F_OutWorkF(CA_BoxDanVal, G_BoxLayTbCnt, 1)       ' 段間量
                    F_OutWorkF(CA_BoxKumiMode, G_BoxLayTbCnt, 0)       ' 組版モード名
                ElseIf tmp_type = "画像" Then
                    F_OutWorkF(CA_BoxOffsetW, G_BoxLayTbCnt, 1)       ' 横画像位置
                    F_OutWorkF(CA_BoxOffsetH, G_BoxLayTbCnt, 1)       ' 縦画像位置
                    F_OutWorkF(CA_BoxRateW, G_BoxLayTbCnt, 4)       ' 横比率※型式「4」はエクセルの関数用
                    F_OutWorkF(CA_BoxRateH, G_BoxLayTbCnt, 4)       ' 縦比率※型式「4」はエクセルの関数用
                    F_OutWorkF(CA_BoxRotateImage, G_BoxLayTbCnt, 1)       ' 画像角度
                    F_OutWorkF(CA_BoxFitW, G_BoxLayTbCnt, 2)       ' 横フィット状態
                    F_OutWorkF(CA_BoxFitH, G_BoxLayTbCnt, 2)       ' 縦フィット状態
                    F_OutWorkF(CA_BoxFlipH, G_BoxLayTbCnt, 2)       ' 水平反転状態
                    F_OutWorkF(CA_BoxFlipV, G_BoxLayTbCnt, 2)       ' 垂直反転状態
                    F_OutWorkF(CA_BoxJustH, G_BoxLayTbCnt, 1)       ' 画像横配置
                    F_OutWorkF(CA_BoxJustV, G_BoxLayTbCnt, 1)       ' 画像縦配置
                    F_OutWorkF(CA_BoxSameRate, G_BoxLayTbCnt, 2)       ' 縦横同比率調整

                ElseIf tmp_type = "図形" Then
                    F_OutWorkF(CA_BoxTopLeft, G_BoxLayTbCnt, 2)       ' 左上基準
                End If
                G_WorkF.Write(vbCrLf)
            End If
        Next

        F_LogOut("7-3．頁定義部出力。")

        G_WorkF.WriteLine("#")
        G_WorkF.WriteLine("#-------------------------------------------------")
        G_WorkF.WriteLine("# ページ部")                                    '--  ④ページ生成     ---- 
        G_WorkF.WriteLine("#-------------------------------------------------")

        ' Pre_Section is used as the count of pages before the layout pages. Adding it to a layout
        ' page number gives the page's absolute number in the document.
        Pre_Section = F_OutPreSections()        ' 先頭ページからコマ割り用ページの手前までに、文書から必須テキストをコマ割り用テンプレートから抽出

        ' MaxPage is the highest page number on any koma row, and at least 1. The page loop runs
        ' from 1 up to it.
        MaxPage = 1
        For i = 1 To UBound(G_KomaLayTb, 2)
            G_KomaLayTbCnt = i
            tmp_pageno = G_KomaLayTb(CA_KmL_PageNo, G_KomaLayTbCnt)
            If MaxPage < tmp_pageno Then
                MaxPage = tmp_pageno
            End If
        Next

        ' The layout master name is taken from the page-table row at Pre_Section plus
        ' ShizenKaiPage.
        LayoutPageNum = G_PageInfoTbl(CA_MstName, Pre_Section + ShizenKaiPage)

        Err.Clear()
        ' The document is saved to the output path and then reopened from that path, so
        ' F_SetSectionPages and the later script run work on the saved output file.
        G_B2Doc.SaveAs(G_out_b2_doc)
        F_QuitIfError("MC-Smart文書の別名保存エラー")
        F_LogOut("別名保存終了 for Debug1「" & G_out_b2_doc & "」")

        CreateB2ObjectByOutfileAgain()
        F_LogOut("MC-Smart文書再オープン for Debug1「" & G_out_b2_doc & "」")

        '--------------------------------------------------------
        SectionStartPageNo = F_SetSectionPages(Pre_Section, ShizenKaiPage, MaxPage, LayoutPageNum)

        '--- いよいよ頁割り終了後のMC-Smart文書＝b2_doc ，頁番号が１から最終番号までLoop
        F_LogOut("7-4．頁番号が１から最終番号までLoop")
        ' Pages are walked in order, then komas on each page in row order, then flagged boxes of
        ' each koma in row order. That is a pages × komas × boxes scan, and it decides the order
        ' of A records within each page.
        G_BoxDelFlag = True : OldPageNum = -1
        lastDanNo = -1 : G_IniPageNo = 0 : G_IniBoxNo = -1 : G_IniKomaNo = -1
        For G_saved_PageNo = 1 To MaxPage
            IsPageHead = True

            For G_KomaLayTblCnt = 1 To UBound(G_KomaLayTb, 2)
                G_KomaLayTbCnt = G_KomaLayTblCnt
                ' CInt is needed because the page column can hold a string or a number after the
                ' inheritance pass.
                If G_saved_PageNo = CInt(G_KomaLayTb(CA_KmL_PageNo, G_KomaLayTbCnt)) Then

                    G_PageInfoTblNo = G_KomaLayTb(CA_KmL_PgTNo, G_KomaLayTbCnt)
                    For G_BoxLayTblCnt = 1 To UBound(G_BoxLayTb, 2)
                        G_BoxLayTbCnt = G_BoxLayTblCnt
                        ' A box is written only if it belongs to the current koma and its output
                        ' flag is set, compared both as the string "True" and as a Boolean.
                        If G_KomaLayTbCnt = CInt(G_BoxLayTb(CA_BoxKomaTNo, G_BoxLayTbCnt)) And _
                            (G_BoxLayTb(CA_BoxOutputFlag, G_BoxLayTbCnt) = "True" Or G_BoxLayTb(CA_BoxOutputFlag, G_BoxLayTbCnt)) Then
                            ' The P record is written lazily, at the first flagged box on a page.
                            ' A page with komas but no flagged box gets no page record from this
                            ' loop.
                            If IsPageHead = True Then

                                targetPage = Pre_Section + G_saved_PageNo                                                                                      '-- PageNoの絶対アドレス
                                OtherSecPageNo = targetPage
                                ' The master name is switched only when the absolute page lies
                                ' inside the page table and belongs to the target section.
                                ' Otherwise the previous G_b2_master is reused.
                                If OtherSecPageNo <= UBound(G_PageInfoTbl, 2) Then
                                    If G_PageInfoTbl(CA_SecName, OtherSecPageNo) = G_b2_section Then                                                                         '-- 今回登録された頁情報がある場合
                                        G_b2_master = G_PageInfoTbl(CA_MstName, OtherSecPageNo)                                                               '-- 今回登録された頁情報でマスター名取得
                                    End If
                                End If
                                G_WorkF.Write("# === Page Nombre " & targetPage & " ===" & vbCrLf)
                                G_WorkF.Write("P" & vbTab & "1" & vbTab)
                                G_WorkF.Write("""" & G_b2_master & """" & vbTab)
                                G_WorkF.Write("""" & G_b2_section & """" & vbCrLf)
                                G_WorkF.WriteLine("#エリア" & vbTab & "番号" & vbTab & "左上Ｘ" & vbTab & "左上Ｙ" & vbTab & "前頁" & vbTab & "前エリア番号" & vbTab & "次頁" & vbTab & "次エリア番号" & vbTab & "本文の背面指定" & vbTab & "インポートファイル名")
                                IsPageHead = False
                                ' The first area number on the page is stored in
                                ' lastTopleftFigXPlus, and the previous page's value moves to
                                ' tmpOldFigX.
                                tmpOldFigX = lastTopleftFigXPlus
                                lastTopleftFigXPlus = G_BoxLayTb(CA_DocuAreaNo, G_BoxLayTbCnt)         '-- 今回の左上配置図形ボックス番号登録
                            End If

                            area_serial = G_BoxLayTb(CA_DocuAreaNo, G_BoxLayTbCnt)
                            G_WorkF.Write("A" & vbTab & area_serial & vbTab)                                                                                    '-- エリア情報の出力（横書き）

                            ' Every 2000th area number, for example 2000 and 4000, refreshes the
                            ' progress message.
                            If (area_serial + 0) Mod 2000 = 0 And area_serial > 0 Then
                                S_MsgBoxEndStart("MC-Smart向けボックスデータ作成中(4/5)" & vbCrLf & "作成済みデータ＝" & area_serial & "ボックス")
                            End If

                            ' 回り込み処理
                            RecordX = G_KomaLayTb(CA_KmL_X, G_KomaLayTbCnt)                                                                           '-- Ｘ座標値出力
                            RecordY = G_KomaLayTb(CA_KmL_Y, G_KomaLayTbCnt)                                                                           '-- Ｙ座標値出力

                            '-- 回り込み処理 2017/06/07--
                            '-- 横方向への回り込み処理
                            Yoko_Komi = G_KomaLayTb(CA_KmL_LayoutDir, G_KomaLayTbCnt)

                            Select Case Yoko_Komi
                                Case "逆横", "右上から横組", "縦", "右上から縦組", "右下から横組", "右下から縦組"
                                    ' For layouts that start from the right or are vertical, x is
                                    ' mirrored inside the type area. For example, width 10000 with
                                    ' koma x 1000 and width 2000 gives 10000 − 3000 = 7000.
                                    RecordX = G_PageInfo(CA_PgHanW, G_PageInfoTblNo) - (RecordX + G_KomaLayTb(CA_KmL_W, G_KomaLayTbCnt))
                                Case Else
                            End Select
                            Select Case Yoko_Komi
                                Case "左下から横組", "左下から縦組", "右下から横組", "右下から縦組"
                                    ' Layouts that start from the bottom mirror y the same way,
                                    ' using the type-area height and the koma height.
                                    RecordY = G_PageInfo(CA_PgHanH, G_PageInfoTblNo) - (RecordY + G_KomaLayTb(CA_KmL_H, G_KomaLayTbCnt))
                                Case Else
                            End Select

                            ' The box's pre-rotation offset is added to the koma's position, so
                            ' the box keeps its place inside the koma after mirroring.
                            RecordX = G_BoxLayTb(CA_BoxOffX_old, G_BoxLayTbCnt) + RecordX
                            RecordY = G_BoxLayTb(CA_BoxOffY_old, G_BoxLayTbCnt) + RecordY

                            ' Odd and even pages use separate horizontal origins, and parity is
                            ' taken from the absolute page. With Pre_Section 1, layout page 2
                            ' becomes page 3 and uses the odd origin. Int rounds down to a whole
                            ' number.
                            If (G_saved_PageNo + Pre_Section) Mod 2 = 1 Then                                                            ' 奇数頁の処理
                                G_WorkF.Write(Int(RecordX + G_KisuuPageX) & vbTab)
                            Else
                                G_WorkF.Write(Int(RecordX + G_GusuuPageX) & vbTab)
                            End If

                            G_WorkF.Write(Int(RecordY + G_PageY) & vbTab)
                            If G_BoxLayTb(CA_FigType, G_BoxLayTbCnt) = "テキスト" Then
                                ' For text boxes, the chain fields hold the page offset and the
                                ' page-area number of the previous and the next box. For example,
                                ' a next box on page 5 seen from page 4 is written as 1 and its
                                ' page-area number, and a missing link is written as -1, -1.
                                MumBoxNo = G_BoxLayTb(CA_BoxMumNo, G_BoxLayTbCnt)

                                If MumBoxNo >= 0 Then

                                    KomaLayTblCnt = G_KomaLayTb(CA_KmL_PageNo, G_BoxLayTb(CA_BoxKomaTNo, MumBoxNo))
                                    G_WorkF.Write(KomaLayTblCnt - G_saved_PageNo & vbTab)
                                    G_WorkF.Write(G_BoxLayTb(CA_PageAreaNo, MumBoxNo) & vbTab)
                                Else
                                    G_WorkF.Write("-1" & vbTab & "-1" & vbTab)
                                End If

                                KidBoxNo = G_BoxLayTb(CA_BoxKidNo, G_BoxLayTbCnt)
                                If KidBoxNo >= 0 Then
                                    KomaLayTblCnt = G_KomaLayTb(CA_KmL_PageNo, G_BoxLayTb(CA_BoxKomaTNo, KidBoxNo))
                                    G_WorkF.Write(KomaLayTblCnt - G_saved_PageNo & vbTab)
                                    G_WorkF.Write(G_BoxLayTb(CA_PageAreaNo, KidBoxNo) & vbTab)
                                    G_WorkF.Write("f" & vbTab)
                                Else
                                    G_WorkF.Write("-1" & vbTab & "-1" & vbTab & "f" & vbTab)
                                End If

                                ' Only a chain head, with no previous box but a next box, gets the
                                ' chained text file. A box with no links gets its own text file,
                                ' and boxes later in a chain get no import name because the head's
                                ' text flows into them.
                                If MumBoxNo <= 0 And KidBoxNo > 0 Then
                                    G_WorkF.Write(F_MakeChainedTextFile(G_BoxLayTbCnt))
                                End If
                                If MumBoxNo <= 0 And KidBoxNo <= 0 Then
                                    G_WorkF.Write(F_WriteTmpTextFile(G_BoxLayTbCnt))
                                End If

                            ElseIf G_BoxLayTb(CA_FigType, G_BoxLayTbCnt) = "画像" Then
                                ' Image boxes carry no chain links and name their image file in
                                ' quotes as the import field.
                                G_WorkF.Write("-1" & vbTab & "-1" & vbTab & "-1" & vbTab & "-1" & vbTab & "f" & vbTab)
                                G_WorkF.Write("""" & G_BoxLayTb(CA_BoxGazou, G_BoxLayTbCnt) & """")
                            Else
                                G_WorkF.Write("-1" & vbTab & "-1" & vbTab & "-1" & vbTab & "-1" & vbTab & "f")
                            End If

                            G_WorkF.Write(vbCrLf)
                        End If
                    Next G_BoxLayTblCnt                                                                                                 ' したでBoxの数だけ繰り返し
                End If                                                                                                  '-- 頁条件一致のときのみ
            Next G_KomaLayTblCnt                                                                                                    ' したでコマの数だけ繰り返し
        Next G_saved_PageNo                                                                                                         ' したでページを繰り返し

        F_LogOut("空ページの出力")
        F_LogOut("Ubound(G_PageInfoTbl,2)=" & UBound(G_PageInfoTbl, 2))
        ' After the For loop ends, G_saved_PageNo is MaxPage + 1, so the trailing empty pages
        ' start right after the last layout page.
        For targetPage = (Pre_Section + G_saved_PageNo) To UBound(G_PageInfoTbl, 2)
            ' Page records for empty pages are written only while the page table still belongs to
            ' the target section. The first page of another section ends the loop.
            If G_PageInfoTbl(CA_SecName, targetPage) <> G_b2_section Then Exit For    '-- b2_section＝コマ割の区間

            G_b2_master = G_PageInfoTbl(CA_MstName, targetPage)                       '-- 今回登録された頁情報でマスター名取得
            ' 頁開始指定

            G_WorkF.Write("# === Page Nombre " & targetPage & " ===" & vbCrLf)
            G_WorkF.Write("P" & vbTab & "1" & vbTab)
            G_WorkF.Write("""" & G_b2_master & """" & vbTab)
            G_WorkF.Write("""" & G_b2_section & """" & vbCrLf)

        Next

        F_LogOut("コマ割り用ページの前の後方ページを確保開始")
        ' F_OutPostSections runs while the script file is still open, before it is closed below.
        Post_Section = F_OutPostSections()

        G_WorkF.Close()
        G_WorkF = Nothing

        Err.Clear()
        ' Saving a separate debug copy before the script runs keeps a document that can be paired
        ' with the generated script to replay the import step by hand.
        G_B2Doc.SaveAs(G_Debug_b2_doc)
        F_QuitIfError("MC-Smart文書の別名保存エラー")
        F_LogOut("別名保存終了 for Debug2「" & G_Debug_b2_doc & "」")


        '-- デバッグ用VBS、Docファイルを生成　
        Err.Clear()
        ' The replay script opens the debug document, runs the same script file and exits with its
        ' status. Err is checked once after all the writes, so a failure in any of them reaches
        ' the quit branch.
        G_WorkVbsF = G_fso.OpenTextFile(G_DebugVbsF, ForWriting, True, True)   '-- 書込、オーバーライト=True、念の為オープンリトライ付き
        G_WorkVbsF.Write("Option Explicit" & vbCrLf)
        G_WorkVbsF.Write("Dim app" & vbCrLf)
        G_WorkVbsF.Write("Dim doc" & vbCrLf)
        G_WorkVbsF.Write("Dim MyStaus" & vbCrLf)
        G_WorkVbsF.Write("Set app = CreateObject(""MCSmart.Application"")" & vbCrLf)
        G_WorkVbsF.Write("app.Visible = TRUE" & vbCrLf)
        G_WorkVbsF.Write("app.DisplayAlerts = true" & vbCrLf)
        G_WorkVbsF.Write("Set doc = app.Documents.Open(""" & G_Debug_b2_doc & """)" & vbCrLf)
        G_WorkVbsF.Write("MyStaus = app.ExecuteMyScript(""" & G_BoxTxtF & """)" & vbCrLf)
        G_WorkVbsF.Write("Wscript.quit MyStaus" & vbCrLf)
        G_WorkVbsF.Close()
        G_WorkVbsF = Nothing
        If Err.Number <> 0 Then
            F_msg_quit("エラー番号 " & Err.Number & " (G_DebugVbsF=" & G_DebugVbsF & ")" & Err.Description)
        Else
            F_LogOut("Debug用VBSファイル「" & G_DebugVbsF & "」出力終了")
        End If

        '--------------------------------------------------------------------------
        '--- Smart向けボックスデータをMC-Smartへ流し込み --------------------------
        '--------------------------------------------------------------------------
        S_MsgBoxEndStart("MC-Smart組版実行中(5/5)")

        F_LogOut("ExecuteMyScript「" & G_BoxTxtF & "」開始")
        JyoukyouNO = G_appMCB2.ExecuteMyScript(G_BoxTxtF)
        ' ExecuteMyScript reports failure as False, and the run ends with a message without saving
        ' the output.
        If JyoukyouNO = False Then
            F_msg_quit("MC-Smartのボックス流し込みに失敗しました。(ExecuteMyScript Error)!")
        Else
            F_LogOut("Box用テキスト流し込み正常終了。")
        End If


        Err.Clear()
        F_LogOut("Box処理（MyScript）終了")

        '--- b2_doc の処理----------------------------------------
        F_LogOut("組版開始")
        ' Composition is switched back on only after all boxes exist. There is a one-second pause
        ' before the final save of the output document.
        G_B2Doc.RealTimeComp = True
        System.Threading.Thread.Sleep(1000)

        G_B2Doc.SaveAs(G_out_b2_doc)
        F_QuitIfError("MC-Smart文書の別名保存エラー")
        F_LogOut("別名保存終了「" & G_out_b2_doc & "」")
        ' The application is closed unless /vi was given without /cl. In that case it is left
        ' visible with alerts enabled, so the result can be inspected.
        If G_visible = False Or G_doc_close = True Then
            G_appMCB2.Documents.CloseAll()
            G_appMCB2.Quit()
            F_LogOut("MC-Smart文書を全て閉じる")
        Else
            G_appMCB2.Visible = True
            G_appMCB2.DisplayAlerts = True
            F_LogOut("MC-Smartの表示・エラーメッセージ表示をセット")
        End If

        G_appMCB2 = Nothing
        F_LogOut("★★★ MC-Smart Box Layout　正常終了 ★★★")


        ' The run ends by calling F_Quit with 100 on success.
        F_Quit(100) '-- 正常終了

    End Sub



End Module
