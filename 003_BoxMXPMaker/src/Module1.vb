''' <summary>
''' Converts a layout document into a style-sheet XML file and hands that file to an external
''' program. Main reads the command-line switches, runs make_lbox_para.exe to turn the .smd input
''' into a .bxp parameter file, parses that file's sections and key=value lines into the G_KomaInfo
''' table through F_StoreKomaInfo, then writes the XML with one condition and one style entry per
''' table row. F_StoreKomaInfo shares module state with Main: the current tag prefix G_tag_out, the
''' /t: and border switches, the generation level, and the BOX名/FigName/タイプ values that a later
''' 画像ファイル line uses. F_Replace_Retumei, F_Search_Replace_Retumei and F_ReplaceGazouRetu rewrite
''' text and image paths into self-closing field tags. Failure paths end in F_Quit, which logs,
''' optionally writes the exit code to a file and ends the process.
''' </summary>
Module Module1
    ''' <summary>
    ''' Marks an input as a layout document. It also drives the default output name, because Main
    ''' replaces it with ".mss", while F_Exec_MakePara cuts the last three characters to form the
    ''' ".bxp" name.
    ''' </summary>
    Public Const LAYOUT_EXTENSION = ".smd"

    ':::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::
    'ソフトの起動、デバッグ用メッセージ出力関数、終了処理用関数、セクション原稿の作成
    '（解析・抽出）、スタイル定義用ファイル作成（書き出し）からなる。
    Const ForReading = 1, _
    ForWriting = 2, _
    ForAppending = 8
    ''' <summary>
    ''' Tristate value -1 makes OpenTextFile read and write the file as Unicode; every stream opened
    ''' in this module passes it.
    ''' </summary>
    Const C_Unicode = -1

    ''' <summary>
    ''' Late-bound WScript.Shell created in Main; F_Exec_MakePara uses its Run method to start the
    ''' parameter generator and wait for it.
    ''' </summary>
    Private WshShell
    ''' <summary>
    ''' Carry the last BOX名, タイプ and FigName values across F_StoreKomaInfo calls, so a later 画像ファイル
    ''' line can be rewritten from them; that line clears all three afterwards.
    ''' </summary>
    Public MyBoxName, MyType, MyFigName
    ''' <summary>
    ''' Late-bound FileSystemObject shared by Main, F_LogOut and F_Quit for every text file they
    ''' open.
    ''' </summary>
    Private G_fso
    ''' <summary>
    ''' Paths of the finished layout document and the tagged text that the generated XML names as
    ''' outputs; both are derived from G_out_mss just before they are written.
    ''' </summary>
    Private G_out_b2_file As String, _
            G_out_b2_tag As String

    ''' <summary>
    ''' U+201D, the right double quotation mark. Half-width double quotes in stored text become this
    ''' character, and ones already present get a ￥ in front so the two kinds can be told apart when
    ''' read back.
    ''' </summary>
    Private LDblQuart As String = ChrW(&H201D)

    ''' <summary>
    ''' G_gen_level picks the attribute list that filters stored lines: 5 or 8 pick their own list,
    ''' and any other value uses list 2. G_tag_out is put before each stored attribute line and is
    ''' replaced by the /t: value once a 代用段落名 line is stored. G_section keeps the /s: value; only
    ''' when it is empty is it taken from the parameter file.
    ''' </summary>
    Private G_gen_level As Short = 2, _
            G_param_file As String = "", _
            G_section As String = "",
            G_KomaBorder As String = "", _
            G_BoxBorder As String = "", _
            G_log_file As String = "", _
            G_return_value_file As String = "", _
            G_tag_out As String = "<""LBox"">", _
            G_tag_arg As String = "", _
            G_work_folder As String = "", _
            G_BaseFolder As String = "", _
            G_ExeFolder As String = "", _
            G_in_b2_file As String = "", _
            G_out_mss As String = ""

    ''' <summary>
    ''' Indexes into the first dimension of G_KomaInfo: 0 holds the style label, 1 the accumulated
    ''' style text and 2 the condition name. CA_JokenName and CA_KomaTSize share the value 2.
    ''' F_StoreKomaInfo also uses CA_KomaName as index 0 of a key=value split, that is, the key.
    ''' </summary>
    Private Const CA_KomaName = 0, _
        CA_KomaData = 1, _
        CA_JokenName = 2, _
        CA_KomaTSize = 2

    ''' <summary>
    ''' Keys kept at level 2. Each key sits between ● marks, so InStr on "●key●" finds only whole
    ''' keys. For example, "●幅●" is absent here but present in G_ZokuseiList8.
    ''' </summary>
    Private G_ZokuseiList2 As String = "●コマ定義ファイル●代用段落名●コマ名●Box名●BOX名●box名●横フィット状態●積木方向●単位●画像ファイル●台紙BOX●台紙本文●画像横配置●画像縦配置●縦フィット状態●縦横同比率調整●揃え●"
    ''' <summary>
    ''' Level 5 list: the level 2 keys plus the page-size, grid-size and grid-count keys.
    ''' </summary>
    Private G_ZokuseiList5 As String = "●コマ定義ファイル●代用段落名●コマ名●Box名●BOX名●box名●横フィット状態●積木方向●単位●版面サイズ横●版面サイズ縦●格子サイズ横●格子サイズ縦●格子数横●格子数縦●画像ファイル●台紙BOX●台紙本文●画像横配置●画像縦配置●縦フィット状態●縦横同比率調整●揃え●"
    ''' <summary>
    ''' Level 8 list, the widest of the three, with the same ● delimiting. The BOX keys appear in
    ''' three spellings of "BOX", so a key in any of those spellings matches.
    ''' </summary>
    Private G_ZokuseiList8 As String =
    "●BOX高●BOX内の右アキ●BOX内の下アキ●BOX内の左アキ●BOX内の天アキ●BOX幅●BOX名●" &
    "Box高●Box内の右アキ●Box内の下アキ●Box内の左アキ●Box内の天アキ●Box幅●Box名●" &
    "box高●box内の右アキ●box内の下アキ●box内の左アキ●box内の天アキ●box幅●box名●" &
    "コマ位置●コマ高●コマ定義ファイル●コマ幅●コマ名●セクション名●タイプ●" &
    "チェーン先Box名●マスター名●右下角丸半径●右上角丸半径●横フィット状態●横画像位置●横比率●画像●" &
    "画像ファイル●画像横配置●画像角度●画像縦配置●回り込み種類●回転角度●改行●" &
    "外周右アキ●外周下アキ●外周左アキ●外周上アキ●格子サイズ横●格子サイズ縦●格子数横●格子数縦●" &
    "奇数頁開始位置横●奇数頁開始位置縦●偶数頁開始位置横●偶数頁開始位置縦●形状種●罫線カラー濃度●罫線カラー名●罫線種名●罫線太さ●行送り量●" &
    "高さ●左下角丸半径●左上角丸半径●左上基準●縦フィット状態●縦横同比率調整●縦画像位置●縦比率●" &
    "重ね置き●書体名●垂直反転状態●水平反転状態●積木方向●積木方向●折り返し種類●組版モード名●組方向●" &
    "相対位置横●相対位置縦●揃え●代用段落名●単位●段間量●段数●" &
    "塗潰しカラー濃度●塗潰しカラー名称●版面サイズ横●版面サイズ縦●幅●文字高●文字幅●頁位置●頁●" &
    "台紙BOX●台紙本文●"

    ''' <summary>
    ''' Style table. The first index is the column (see the CA_ constants) and the second is the
    ''' row: row 0 holds the base attributes, and each further row holds a later page or a コマ.
    ''' </summary>
    Private G_KomaInfo(2, 1) As String '(２次元配列)

    '--------------------
    Public Sub Main(ByVal G_Arg() As String)
        ' The second dimension starts with entries 0 and 1. ReDim Preserve can grow only this last
        ' dimension, which is why rows are the second index.
        ReDim G_KomaInfo(2, 1)

        Dim G_Line As String                'コマ定義パラメータファイルの行
        Dim G_i As Long
        Dim isExecuted As Boolean           '引数の判定
        Dim G_nowtime As DateTime           'ログファイル出力時刻
        ' Late-bound streams: G_stm reads the parameter file and G_stm2 writes the XML.
        Dim G_stm, G_stm2
        Dim G_YMD As String
        Dim G_B2_tmp_line As String        'MXP設定ファイル出力ストリームへの出力文字列

        Dim current As String
        Dim scriptName As String

        ' Full path of the running executable; its file name is cut off below to get the folder,
        ' which keeps its trailing backslash.
        current = System.IO.Path.GetFullPath(System.Reflection.Assembly.GetExecutingAssembly().Location)

        scriptName = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        ''----------------------------------------------------------------------------
        '         ＯＢＪＥＣＴの生成

        WshShell = CreateObject("WScript.Shell")
        G_fso = CreateObject("Scripting.FileSystemObject")
        ''-----------------------------------------------------------------------------

        ' エラーハンドラー
        On Error Resume Next    'の後には必ずエラークリアする
        ' Errors are checked later by F_QuitIfError and F_QuitMsgIfError after risky calls;
        ' clearing here keeps a stale error from ending the run.
        Err.Clear()

        ' With no arguments, the usage message box is shown and the process exits with code 101.
        If G_Arg.Length <= 0 Then
            S_MsgStartUp_Quit()
        End If

        '引数解析

        G_ExeFolder = Replace(current, scriptName, "")
        G_work_folder = Replace(G_ExeFolder, "\sys\ext_exe", "\usr\work")
        G_BaseFolder = Replace(G_ExeFolder, "\sys\ext_exe\", "")

        G_nowtime = DateTime.Now
        ' Takes the two characters from position 6 of the date-time's string form. With a culture
        ' that writes yyyy/MM/dd, these are the MM digits.
        G_YMD = Mid(G_nowtime, 6, 2)
        ' Builds the log path with the placeholder "\\\\" and then swaps in G_YMD, giving
        ' monthlog_ followed by those two characters. A later /l: switch or .log argument replaces
        ' this path.
        G_log_file = Replace(G_ExeFolder, "\sys\ext_exe\", "\usr\log\monthlog_\\\\.txt")
        G_log_file = Replace(G_log_file, "\\\\", G_YMD)

        F_LogOut("EXE版 BoxMXP_Maker")

        ' Arguments are read left to right, so a later switch overrides an earlier one of the same
        ' kind. Each argument is logged before it is applied, so a /l: argument is itself logged
        ' to the previous log path.
        For G_i = 0 To G_Arg.Length - 1

            F_LogOut("引数" & G_i & "：" & G_Arg(G_i))

            isExecuted = True
            ' Switches are recognised by their first three characters; F_GetName returns the text
            ' after the colon.
            Select Case Left(G_Arg(G_i), 3)
                Case "/d:"
                    ' F_GetName returns a string that is compared here with numbers; "/d:5" gives
                    ' "5", which matches Case 5. Any value other than 5, 8 or -9 falls back to
                    ' level 2.
                    Select Case F_GetName(G_Arg(G_i))
                        Case 5
                            G_gen_level = 5
                        Case 8
                            G_gen_level = 8
                        Case -9
                            G_gen_level = F_GetName(G_Arg(G_i))
                        Case Else
                            G_gen_level = 2
                    End Select

                Case "/i:"
                    G_in_b2_file = F_GetName(G_Arg(G_i))

                Case "/o:"
                    G_out_mss = F_GetName(G_Arg(G_i))

                Case "/s:"
                    G_section = F_GetName(G_Arg(G_i))

                Case "/k:"
                    G_KomaBorder = F_GetName(G_Arg(G_i))

                Case "/b:"
                    G_BoxBorder = F_GetName(G_Arg(G_i))

                Case "/l:"
                    G_log_file = F_GetName(G_Arg(G_i))
                Case "/w:"
                    G_work_folder = F_GetName(G_Arg(G_i))
                Case "/t:"
                    G_tag_arg = F_GetName(G_Arg(G_i))
                    ' "&wquot:" stands for a double quote, so a tag such as <"見出し"> can be passed
                    ' on the command line as /t:<&wquot:見出し&wquot:>.
                    G_tag_arg = Replace(G_tag_arg, "&wquot:", """")
                Case "/r:"
                    G_return_value_file = F_GetName(G_Arg(G_i))

                Case Else
                    isExecuted = False
            End Select

            ' An argument that is not a switch is classified by its last four characters. Anything
            ' other than .smd, .mss or .log shows usage and exits.
            If Not isExecuted Then
                Select Case Right(G_Arg(G_i), 4)
                    Case LAYOUT_EXTENSION '".smd"
                        G_in_b2_file = G_Arg(G_i)

                    Case ".mss"
                        G_out_mss = G_Arg(G_i)

                    Case ".log"
                        G_log_file = G_Arg(G_i)

                    Case Else
                        S_MsgStartUp_Quit()
                End Select
            End If

        Next G_i

        ' Ensures a trailing backslash before the folder is handed to F_Exec_MakePara as the /w:
        ' value.
        If Right(G_work_folder, 1) <> "\" Then
            G_work_folder = G_work_folder & "\"
        End If

        F_LogOut("★★★ コマ割り用MSS自動生成　開始 ★★★")

        ' An input is required; without /i: or a .smd argument the run stops with the usage
        ' message.
        If G_in_b2_file = "" Then
            S_MsgStartUp_Quit()
        End If

        F_LogOut("２．コマ定義パラメータ未作成なら、パラメータ作成（make_lbox_para.vbs）の呼び出し")
        ' Only .smd inputs get a parameter file. For any other input G_param_file stays empty, and
        ' the run ends below with code 101.
        If Right(G_in_b2_file, 4) = LAYOUT_EXTENSION Then
            G_param_file = F_Exec_MakePara(G_in_b2_file, G_work_folder, G_log_file)
        Else
            ':（ex.  .mcd ファイルを直接変換する場合）
        End If

        If G_param_file = "" Then
            F_LogOut("コマ定義ファイル（" & G_in_b2_file & "）を開かずに、処理中断")
            F_Quit(101)
        End If

        F_LogOut("３．コマ定義パラメータからスタイル文名称とデータの格納")

        '◆コマ定義パラメータファイルのオープン

        On Error Resume Next
        Err.Clear()
        ' The third argument, True, creates the file if it is missing, so a missing parameter file
        ' gives an empty read rather than an open error.
        G_stm = G_fso.OpenTextFile(G_param_file, ForReading, True, C_Unicode)
        F_QuitMsgIfError(G_param_file)

        Dim G_seg_line As String
        Dim G_seg_array() As String
        Dim G_IsTargetKomaInfo As String
        Dim G_KomaDefTag As String
        Dim G_KomaTblCnt As Long
        Dim G_Arg2() As String

        ' A row counter of -1 means no BaseDef section has been seen yet; lines before it are
        ' scanned only for セクション名. The value 必要 means lines belong to a wanted コマ and are stored.
        G_KomaTblCnt = -1
        G_KomaDefTag = "LBox"
        G_IsTargetKomaInfo = "必要"

        While Not (G_stm.AtEndOfStream)
            Err.Clear()                 '時によって必要なのだが・・
            ' Err is cleared before each read so F_QuitMsgIfError reports only a failure of this
            ' ReadLine.
            G_Line = G_stm.ReadLine
            F_QuitMsgIfError(G_param_file)
            ' Lines starting with ";" and empty lines are skipped.
            If Left(G_Line, 1) = ";" Or G_Line = "" Then
                ':行頭が ； 先頭行の場合や空行の場合
            Else

                ' A "[...]" line opens a section. Its name up to the first underscore picks the
                ' action; for example, "[PageDef_2]" gives the tag PageDef and the part "2".
                If Left(G_Line, 1) = "[" And Right(G_Line, 1) = "]" Then
                    G_seg_line = Mid(G_Line, 2, Len(G_Line) - 2)
                    G_seg_array = Split(G_seg_line, "_")

                    G_KomaDefTag = G_seg_array(0)
                    Select Case G_KomaDefTag
                        Case "BaseDef"
                            ' BaseDef resets the row counter to 0 and seeds row 0. That row's
                            ' condition name is 先頭行, and the input path and the 台紙本文=削除 and
                            ' 台紙BOX=削除 lines go through F_StoreKomaInfo like any other attribute.
                            G_KomaTblCnt = 0

                            G_KomaInfo(2, G_KomaTblCnt) = "先頭行"
                            G_KomaInfo(0, G_KomaTblCnt) = "コマ定義ファイル＆基本属性"
                            F_StoreKomaInfo("コマ定義ファイル=""" & G_in_b2_file & """", G_KomaTblCnt)

                            F_StoreKomaInfo("台紙本文=削除", G_KomaTblCnt)
                            F_StoreKomaInfo("台紙BOX=削除", G_KomaTblCnt)

                        Case "PageDef"                                      '別頁の指定に備えて
                            ' The page-number string is compared with 2. Page 1 adds no row; each
                            ' later page adds a row whose label is the raw section text and whose
                            ' condition name stays empty.
                            If G_seg_array(1) >= 2 Then
                                G_KomaTblCnt += 1
                                ReDim Preserve G_KomaInfo(2, G_KomaTblCnt)

                                G_KomaInfo(0, G_KomaTblCnt) = G_seg_line
                            End If
                    End Select

                Else
                    ' Splits on every "=", so G_Arg2(1) holds only the text up to a second "=" if
                    ' there is one; F_StoreKomaInfo still receives the whole line.
                    G_Arg2 = Split(G_Line, "=")

                    If G_KomaTblCnt >= 0 Then                          ': 第１頁目以降の設定から仕事始めろ の印

                        ' A コマ名 whose value contains "$参考$" turns storage off until the next コマ名.
                        ' Otherwise a new row is opened, with the name as the condition and
                        ' "コマ「name」属性" as the label, before the コマ名 line itself is stored into it.
                        If (G_Arg2(0) = "コマ名") Then
                            If (InStr(G_Arg2(1), "$参考$") > 0) Then
                                G_IsTargetKomaInfo = "不要"
                            Else
                                G_IsTargetKomaInfo = "必要"

                                G_KomaTblCnt = G_KomaTblCnt + 1
                                ReDim Preserve G_KomaInfo(2, G_KomaTblCnt)

                                G_KomaInfo(2, G_KomaTblCnt) = G_Arg2(1)
                                G_KomaInfo(0, G_KomaTblCnt) = "コマ「" & G_Arg2(1) & "」属性"
                            End If
                        End If

                        ' Lines in a skipped コマ are dropped. Base and page lines go into the
                        ' current row.
                        If (G_IsTargetKomaInfo = "必要") Then
                            F_StoreKomaInfo(G_Line, G_KomaTblCnt)
                        End If

                    Else
                        ' 頁指定の情報　もしくは　セクション名の取得（取得済の場合には何もしない）
                        If (G_section = "") Then
                            ' Before BaseDef only the section name is taken, keeping the part
                            ' before "｜"; for example, "セクション名=本文｜2" gives "本文". A /s: value takes
                            ' precedence, because this runs only while G_section is empty.
                            If (G_Arg2(0) = "セクション名") Then
                                G_seg_array = Split(G_Arg2(1), "｜")
                                G_section = G_seg_array(0)
                            End If
                        End If
                    End If
                End If
            End If
        End While

        ' Clearing before Close makes F_QuitMsgIfError report only a Close failure.
        Err.Clear()                 '時によって必要なのだが・・
        G_stm.Close()
        F_QuitMsgIfError(G_param_file)


        F_LogOut("４．MXP設定ファイルの出力")

        Dim G_iKomaNo As Long

        '◆ＭＸＰ設定ファイルの新規オープン

        If G_out_mss = "" Then
            ' The default output name replaces ".smd" with ".mss" in the input path; for example,
            ' "D:\doc\a.smd" becomes "D:\doc\a.mss".
            G_out_mss = Replace(G_in_b2_file, LAYOUT_EXTENSION, ".mss")
        End If

        Err.Clear()
        ' ForWriting with create set overwrites any existing .mss file.
        G_stm2 = G_fso.OpenTextFile(G_out_mss, ForWriting, True, C_Unicode)
        F_QuitMsgIfError(G_out_mss)

        G_stm2.WriteLine("<?xml version=""1.0"" encoding=""UTF-16""?>")
        G_stm2.WriteLine("<morisawa_style_sheet ver=""2.00"" edition=""SMART"">")
        G_stm2.WriteLine("	<!--★★ 注意事項：xml化前の変換 ★★-->")
        ' These comment lines describe the escaping that F_StoreKomaInfo has already applied to
        ' the style text.
        G_B2_tmp_line = "	<!--★ １）既存の全角「＜＞" & LDblQuart & "＆￥」 は前に￥を付加 ★-->"
        G_stm2.WriteLine(G_B2_tmp_line)
        G_B2_tmp_line = "	<!--★ ２）メタ文字（半角の「＜＞" & LDblQuart & "＆」）を全角に、改行を「￥ｎ」に変換。 ★-->"
        G_stm2.WriteLine(G_B2_tmp_line)

        G_stm2.WriteLine("	<!--★★ 注意事項：xmlから読み出し後の変換 ★★-->")
        G_B2_tmp_line = "	<!--★ １）前に￥のない全角「＜＞" & LDblQuart & "＆」を半角に、前に￥のない「￥ｎ」を改行に変換。 ★-->"
        G_stm2.WriteLine(G_B2_tmp_line)
        G_B2_tmp_line = "	<!--★ ２）￥の後に全角「＜＞" & LDblQuart & "＆￥」があれば、￥を削除 ★-->"
        G_stm2.WriteLine(G_B2_tmp_line)

        G_stm2.WriteLine("	<!--★★★ ファイル ★★★-->")
        G_stm2.WriteLine("	<file_process>")
        G_stm2.WriteLine("		<!--★★ 入力ファイル ★★-->")
        G_stm2.WriteLine("		<org_db format=""csv"" title_rec=""1"" first_rec=""2""/>")
        G_stm2.WriteLine("		<!--★ ＤＢフィールド定義、MSS での使用順序/不要、組版での使用順序/不要 ★-->")
        G_stm2.WriteLine("		<fld_format/>")
        G_stm2.WriteLine("		<!--★ サンプルＤＢ ★-->")
        G_stm2.WriteLine("		<sample_db fname=""""/>")

        G_stm2.WriteLine("		<!--★ サンプル文書作成 ★-->")
        G_stm2.WriteLine("		<sample_doc fname="""" section="""">")
        G_stm2.WriteLine("			<section name=""""/></sample_doc>")
        G_stm2.WriteLine("		<!--★★ スタイル文自動生成 ★★-->")
        G_stm2.WriteLine("		<mss_auto_doc fname="""" section="""">")
        G_stm2.WriteLine("			<section name=""""/></mss_auto_doc>")
        G_stm2.WriteLine("		<!--★★ サンプル作成条件 ★★-->")
        G_stm2.WriteLine("		<sample_record ave=""yes"" min=""yes"" max=""yes"" num=""""/>")
        G_stm2.WriteLine("		<layout_file output=""over_write""/>")
        G_stm2.WriteLine("		<in_field null=""ignored""/>")
        G_stm2.WriteLine("		<ave value=""ave""/>")
        G_stm2.WriteLine("		<excel return=""￥ｎ""/></file_process>")

        G_stm2.WriteLine("	<!--★★★ レコード（行）抽出 ★★★-->")
        G_stm2.WriteLine("	<record_selection logical_operator=""and""/>")

        G_stm2.WriteLine("	<!--★★★ ソートキー設定 ★★★-->")
        G_stm2.WriteLine("	<sort_keys/>")

        G_stm2.WriteLine("	<!--★★★ 列データ加工 ★★★-->")
        G_stm2.WriteLine("	<!--★★ 処理内容一覧 ★★-->")
        G_stm2.WriteLine("	<text_process>")
        G_stm2.WriteLine("		<!--★ 加工列名の命名ルール ★-->")
        G_stm2.WriteLine("		<new_name suffix=""~""/>")
        G_stm2.WriteLine("		<!--★ 単列テスト ★-->")
        G_stm2.WriteLine("		<test_one_field test_db=""original_db"" record=""1"" out_field=""""/>")

        G_stm2.WriteLine("		<!--★★ 全列テスト ★★-->")
        G_stm2.WriteLine("		<test_all_field test_db=""sample_db"" record=""ave""/></text_process>")

        G_stm2.WriteLine("	<!--★★★スタイル処理（メイン）／フォルダウィンドウ ★★★-->")

        '------------------- 上記トップレベル記述以降のボックスの定型部分記述開始

        G_stm2.WriteLine("	<procedure_flow>")

        ' Writes one condition per table row, numbered from 1, and each condition calls the style
        ' entry with the same number. Names pass through SecurityElement.Escape because they sit
        ' inside XML attributes. With row 0 plus two コマ, contents 1, 2 and 3 are written.
        For G_iKomaNo = 0 To UBound(G_KomaInfo, 2)
            G_stm2.WriteLine("		<if name=""" & System.Security.SecurityElement.Escape(G_KomaInfo(2, G_iKomaNo)) & """ contents=""" & G_iKomaNo + 1 & """>")
            G_stm2.WriteLine("			<style_bun name=""" & System.Security.SecurityElement.Escape(G_KomaInfo(0, G_iKomaNo)) & """ contents=""" & G_iKomaNo + 1 & """/></if>")
        Next G_iKomaNo

        G_stm2.WriteLine("	</procedure_flow>")

        G_stm2.WriteLine("	<!--★★★ スタイル処理終了 ★★★-->")

        G_stm2.WriteLine("	<!--★★★ スタイル文 ★★★-->")

        G_stm2.WriteLine("	<style_definitions return_right=""yes"">")
        G_stm2.WriteLine("		<!--★ スタイル名の命名ルール ★-->")
        G_stm2.WriteLine("		<copy suffix=""のコピー""/>")
        G_stm2.WriteLine("		<!--★ スタイル文の内容 ★-->")

        G_B2_tmp_line = "		<!--★ フィールド名は ＜C xF=" & LDblQuart & "フィールド名" & LDblQuart & " /＞ に変換。タグ（field_xml_comment）参照 ★-->"
        G_stm2.WriteLine(G_B2_tmp_line)

        For G_iKomaNo = 0 To UBound(G_KomaInfo, 2)
            G_stm2.WriteLine("		<!--style_bun name=""" & G_KomaInfo(0, G_iKomaNo) & """ contents=""" & G_iKomaNo + 1 & """-->")
            G_stm2.WriteLine("		<style_bun contents=""" & G_iKomaNo + 1 & """>")
            ' The style text is written as it is. F_StoreKomaInfo has already turned every
            ' half-width < > " & in it into full-width characters, which keeps them out of the
            ' markup.
            G_stm2.WriteLine("			" & G_KomaInfo(1, G_iKomaNo) & "</style_bun>")
        Next G_iKomaNo

        G_stm2.WriteLine("	</style_definitions>")

        G_stm2.WriteLine("	<!--★★★ 条件設定 ★★★-->")
        G_stm2.WriteLine("	<if_definitions>")
        ' Condition 1 matches output record number 1, so the row 0 style applies to the first
        ' record. Conditions from 2 onward get an empty group.
        G_stm2.WriteLine("		<if contents=""1"">")
        G_stm2.WriteLine("			<!--★ 比較文のグループ化、比較文の論理演算（and/or）指定 ★-->")
        G_stm2.WriteLine("			<group logical_operator=""and"">")
        G_stm2.WriteLine("				<field name=""#出力レコード番号"" object1=""の数字が"" object2=""数字：1"" relational_operator=""と等しい""/></group></if>")
        ' Starts at 1 because condition 1 was written above.
        For G_iKomaNo = 1 To UBound(G_KomaInfo, 2)
            G_stm2.WriteLine("		<if contents=""" & G_iKomaNo + 1 & """>")
            G_stm2.WriteLine("			<!--★ 比較文のグループ化、比較文の論理演算（and/or）指定 ★-->")
            G_stm2.WriteLine("			<group logical_operator=""and""/></if>")
        Next G_iKomaNo
        G_stm2.WriteLine("	</if_definitions>")

        G_stm2.WriteLine("	<!--★★★ テスト実行・一括実行 ★★★-->")
        G_stm2.WriteLine("	<execution>")

        G_stm2.WriteLine("		<!--★ サンプルＤＢ ★-->")
        G_stm2.WriteLine("		<sample_db input=""yes""/>")
        G_stm2.WriteLine("		<!--★★ オリジナルＤＢ ★★-->")
        G_stm2.WriteLine("		<org_db num=""0""/>")
        G_stm2.WriteLine("		<!--★ サンプルレコード ★-->")
        G_stm2.WriteLine("		<sample_record ave=""yes"" min=""yes"" max=""yes"" num=""""/>")
        G_stm2.WriteLine("		<!--★ 使用するテンプレート ★-->")
        G_stm2.WriteLine("		<test_template_doc fname="""" section="""">")
        G_stm2.WriteLine("			<section name=""""/></test_template_doc>")

        ' The output names follow the .mss name; for example, "a.mss" gives "a_完成.smd" and
        ' "a.txt".
        G_out_b2_file = Replace(G_out_mss, ".mss", "_完成.smd")
        G_out_b2_tag = Replace(G_out_mss, ".mss", ".txt")
        ' The input document serves as the template, and G_section names its section.
        G_stm2.WriteLine("		<template_doc fname=""" & System.Security.SecurityElement.Escape(G_in_b2_file) & """ section=""" & System.Security.SecurityElement.Escape(G_section) & """>")
        G_stm2.WriteLine("			<section name=""" & System.Security.SecurityElement.Escape(G_section) & """/></template_doc>")
        G_stm2.WriteLine("		<!--★ タグ付きテキスト（成果物） ★-->")
        G_stm2.WriteLine("		<test_output_text fname=""" & G_BaseFolder & "\usr\work\テスト用tag付き.txt"" encoding=""Unicode"" open=""no""/>")
        G_stm2.WriteLine("		<output_text fname=""" & System.Security.SecurityElement.Escape(G_out_b2_tag) & """ encoding=""Unicode"" open=""no""/>")

        G_stm2.WriteLine("		<!--★ 文書ファイル（成果物） ★-->")
        G_stm2.WriteLine("		<test_output_doc output=""no"" fname=""" & G_BaseFolder & "\usr\work\プレビュー.smd"" open=""no""/>")
        G_stm2.WriteLine("		<output_doc output=""yes"" fname=""" & System.Security.SecurityElement.Escape(G_out_b2_file) & """ open=""yes""/>")

        G_stm2.WriteLine("		<!--★ 中間ファイル ★-->")
        G_stm2.WriteLine("		<intermediate process=""record_selection"" output=""yes"" fname=""" & G_BaseFolder & "\usr\work\行抽出後.tsv"" encoding=""Unicode""/>")
        G_stm2.WriteLine("		<intermediate process=""sort_file"" output=""yes"" fname=""" & G_BaseFolder & "\usr\work\ソート後.tsv"" encoding=""Unicode""/>")
        G_stm2.WriteLine("		<intermediate process=""string_conversion"" output=""yes"" fname=""" & G_BaseFolder & "\usr\work\列加工後.tsv"" encoding=""Unicode""/></execution>")

        G_stm2.WriteLine("	<!--★ システム初期値 ★-->")
        G_stm2.WriteLine("	<initial>")
        G_stm2.WriteLine("		<!--★ 使用フォルダ ★-->")
        G_stm2.WriteLine("		<folder_definition>")
        G_stm2.WriteLine("			<sys_folder dname=""" & G_BaseFolder & "\sys""/>")
        G_stm2.WriteLine("			<usr_folder dname=""" & G_BaseFolder & "\usr""/>")
        G_stm2.WriteLine("			<sys_table_folder dname=""" & G_BaseFolder & "\sys\table""/>")
        G_stm2.WriteLine("			<usr_table_folder dname=""" & G_BaseFolder & "\usr\table""/></folder_definition>")
        G_stm2.WriteLine("		<!--★ 字数分布表 ★-->")
        G_stm2.WriteLine("		<frequency_table fname=""" & G_BaseFolder & "\usr\work\字数分布表.mxpj""/>")

        G_stm2.WriteLine("		<!--★ スタイル文自動生成 ★-->")
        G_stm2.WriteLine("		<style_name prefix=""Rec_no_"" suffix=""_""/>")

        G_B2_tmp_line = "		<mss_comment max_length=""100"" suffix=""..."" db_data=""＜C xD=" & LDblQuart & "%db_data%" & LDblQuart & "/＞"" user_data=""＜C xT=" & LDblQuart & "%user_data%" & LDblQuart & "/＞""/>"
        G_stm2.WriteLine(G_B2_tmp_line)

        G_stm2.WriteLine("		<!--★ サンプル文書作成用タグ付きテキスト ★-->")
        G_stm2.WriteLine("		<sample_text fname=""" & G_BaseFolder & "\usr\work\サンプル文書用tag付き.txt""/>")

        G_B2_tmp_line = "		<sample_record comment=""＜C xR=" & LDblQuart & "%rc_no%" & LDblQuart & "/＞""/>"
        G_stm2.WriteLine(G_B2_tmp_line)
        G_B2_tmp_line = "		<sample_field comment=""＜C xF=" & LDblQuart & "%field_name%" & LDblQuart & "＞%field_data%＜C /xF＞""/>"
        G_stm2.WriteLine(G_B2_tmp_line)

        G_B2_tmp_line = "		<xml_field comment=""＜C xF=" & LDblQuart & "%field_name%" & LDblQuart & "/＞""/>"

        G_stm2.WriteLine(G_B2_tmp_line)

        G_stm2.WriteLine("		<!--★ レイアウトソフト別設定 ★-->")
        G_stm2.WriteLine("		<layout_soft name=""MC-B2""/>")
        G_stm2.WriteLine("		<preview_text fname=""" & G_BaseFolder & "\usr\work\プレビュー用tag付き.txt""/>")
        G_stm2.WriteLine("		<!--★ ログファイル ★-->")
        ' "%02d" is written literally for the reading program to fill in.
        G_stm2.WriteLine("		<log fname=""" & G_BaseFolder & "\usr\log\monthlog_%02d.txt""/>")
        G_stm2.WriteLine("		<!--★ 処理結果メッセージ ★-->")
        G_stm2.WriteLine("		<csg fname=""" & G_BaseFolder & "\usr\log\CSG変換結果.txt""/>")
        G_stm2.WriteLine("		<back_up fname=""" & G_BaseFolder & "\usr\log\ファイル収集結果.txt""/>")
        G_stm2.WriteLine("		<check_up fname=""" & G_BaseFolder & "\usr\log\入力データ出力分布表.mxpr""/>")

        G_stm2.WriteLine("		<max_length style_name=""50"" if_name=""50""/>")

        G_stm2.WriteLine("		<show_dialog field_palette=""on_edit"" confirmation=""no""/></initial>")

        G_stm2.WriteLine("</morisawa_style_sheet>")

        G_stm2.Close()

        ' The quotes keep a path with spaces as one argument.
        G_out_mss = """" & G_out_mss & """"
        Dim exePath As String
        exePath = G_BaseFolder & "\MXP.exe"
        F_LogOut("５．プロセススタート（" & exePath & " " & G_out_mss & "）")
        ' Starts the program without waiting for it; this process then exits with code 100.
        Process.Start(exePath, G_out_mss)


        F_LogOut("★★★ コマ割り用MSS自動生成　正常終了 ★★★")

        F_Quit(100)
    End Sub
    '------------------- 上記ボックス生成定型部分記述終わり ---------------
    Function F_Exec_MakePara(ByVal A_param_file, ByVal A_work_folder, ByVal A_log_file)          'コマ定義ファイル名 → コマ定義パラメータファイル名
        '引数　：　コマ定義ファイル名
        'コマ定義ファイルをもとに、コマ定義パラメータファイルを生成する
        Dim G_ExecuteStr As String
        ' Runs make_lbox_para.exe hidden (window style 0) and waits for it (True). The parameter
        ' file name is then made by replacing the last three characters of the input name; for
        ' example, "a.smd" gives "a.bxp". Exit code 101 or a Run error gives an empty string,
        ' which Main treats as failure.
        Dim G_RetValue As Long
        Dim G_param_file

        On Error Resume Next
        Err.Clear()

        ' The opening quote of the executable path is added below; the quote in this piece closes
        ' it after the file name.
        G_ExecuteStr = "make_lbox_para.exe"" /alert /keep_open "
        On Error Resume Next
        Err.Clear()
        ' Every path is quoted, so spaces stay inside it. The command starts from G_ExeFolder,
        ' which ends in a backslash. The work folder ends in one too, doubled before its closing
        ' quote so that it does not escape the quote.
        G_ExecuteStr = """" & G_ExeFolder & G_ExecuteStr & """" & A_param_file & """ /w:""" & A_work_folder & "\"" /l:""" & A_log_file & """"
        F_LogOut("★★ パラメター作成の起動 ★★")
        F_LogOut("ExecuteStr = " & G_ExecuteStr)
        G_RetValue = WshShell.Run(G_ExecuteStr, 0, True)                '◆コマ定義ファイルからのコマ定義パラメータファイルの生成

        Select Case G_RetValue
            Case 101
                G_param_file = ""
            Case Else
                If Err.Number <> 0 Then
                    F_LogOut("パラメター作成の起動エラー　エラー番号 " & Err.Number & " " & Err.Description)
                    G_param_file = ""
                Else
                    G_param_file = Left(A_param_file, Len(A_param_file) - 3) & "bxp"
                End If
        End Select
        F_QuitIfError("F_Exec_MakePara")

        If (G_param_file = "") Then
            F_LogOut("★★ パラメター作成失敗 ★★")
            F_Exec_MakePara = G_param_file
        Else
            F_LogOut("★★ パラメター作成の完了 ★★")
            F_Exec_MakePara = G_param_file
        End If

    End Function

    ''' <summary>
    ''' Converts one parameter line into style text and appends it to the data column of row
    ''' A_KomaTblCnt, returning True when something was appended. Other lines get the tag prefix and
    ''' a trailing ￥ｎ, are escaped, and are kept only if their key is in the list for G_gen_level.
    ''' テキスト初期値 lines keep only their converted value.
    ''' </summary>
    Function F_StoreKomaInfo(ByVal A_Text, ByVal A_KomaTblCnt)
        Dim G_Line As String
        Dim G_seg_array() As String
        Dim G_KomaTblCnt As Long
        Dim G_tmpquart As String

        G_Line = A_Text
        G_KomaTblCnt = A_KomaTblCnt
        On Error Resume Next
        Err.Clear()

        'コマ定義ファイルの構成用語を参照し、変換要件に適合したコマを対象とする
        If InStr(G_Line, "代用段落名=") = 1 Then
            If G_tag_arg = "" Then
                G_Line = "▼" & G_Line
            Else
                G_Line = "代用段落名=" & G_tag_arg
            End If
        End If

        Dim G_TextLine As String
        ' The value holds several lines joined by ￥ｎ; each is converted separately and then
        ' rejoined.
        If InStr(G_Line, "テキスト初期値=") = 1 Then

            ' 複数行のテキスト初期値を一行データにまとめて出力する。
            G_Line = Mid(G_Line, Len("テキスト初期値=") + 1)

            G_seg_array = Split(G_Line, "￥ｎ")
            G_Line = ""
            For Each G_TextLine In G_seg_array

                ' Segments that start with the <"LBox"> tag are left out.
                If InStr(G_TextLine, "<""LBox"">") <> 1 Then
                    ' Field tags are converted first, while their angle brackets are still
                    ' half-width. xT pairs become field references, and then field-content spans
                    ' collapse to self-closing tags.
                    G_TextLine = F_Search_Replace_Retumei(G_TextLine)
                    G_TextLine = F_Replace_Retumei(G_TextLine)
                    ' The order matters. Existing ￥ is doubled first, then existing full-width ＜ ＞
                    ' ” ＆ get a ￥, and only then do half-width < > " & become full-width. In the
                    ' reverse order, converted characters would be escaped as if they had been
                    ' there already. Example: a<b＜c becomes a＜b￥＜c.
                    G_TextLine = Replace(G_TextLine, "￥", "￥￥")
                    G_TextLine = Replace(G_TextLine, "＜", "￥＜")
                    G_TextLine = Replace(G_TextLine, "＞", "￥＞")
                    G_tmpquart = "￥" & LDblQuart
                    G_TextLine = Replace(G_TextLine, LDblQuart, G_tmpquart)
                    G_TextLine = Replace(G_TextLine, "＆", "￥＆")
                    G_TextLine = Replace(G_TextLine, "<", "＜")
                    G_TextLine = Replace(G_TextLine, ">", "＞")
                    G_TextLine = Replace(G_TextLine, """", LDblQuart)
                    G_TextLine = Replace(G_TextLine, "&", "＆")
                    G_Line = G_Line & G_TextLine & "￥ｎ"
                End If              'その行がタグ行であれば無視
            Next

            ' Each kept segment adds a trailing ￥ｎ. If no segment was kept, the line is empty and
            ' the run stops.
            If Right(G_Line, 2) = "￥ｎ" Then
                G_Line = Left(G_Line, Len(G_Line) - 2)                                          '末尾の行区切りを削除
            Else
                F_msg_quit("Contradiction at F_StoreKomaInfo()")
            End If

        Else
            ' The limit of 2 keeps any further "=" inside the value.
            G_seg_array = Split(G_Line, "=", 2)
            If G_seg_array(CA_KomaName) = "BOX名" Then
                MyBoxName = G_seg_array(1)
            End If

            If G_seg_array(CA_KomaName) = "FigName" Then
                MyFigName = G_seg_array(1)
            End If

            If G_seg_array(CA_KomaName) = "タイプ" Then
                MyType = G_seg_array(1)
            End If

            ' 画像ファイル uses the BOX名, タイプ and FigName seen since the last image line. The path is
            ' rewritten only if a FigName came first, and all three are cleared either way.
            If G_seg_array(CA_KomaName) = "画像ファイル" Then
                If MyFigName <> "" Then
                    G_Line = "画像ファイル=" & F_ReplaceGazouRetu(G_seg_array(1), MyBoxName, MyType, MyFigName)
                End If
                MyBoxName = ""
                MyFigName = ""
                MyType = ""
            End If

            ' A border string puts a separate tagged line before the attribute. Example with
            ' border ■ and line コマ名=A: after the prefix below, the text is
            ' <"LBox">■￥ｎ<"LBox">コマ名=A￥ｎ, and escaping turns it into ＜”LBox”＞■￥ｎ＜”LBox”＞コマ名=A￥ｎ.
            If G_seg_array(CA_KomaName) = "コマ名" And G_KomaBorder <> "" Then
                G_Line = G_KomaBorder & "￥ｎ" & G_tag_out & G_Line
            End If

            If G_seg_array(CA_KomaName) = "BOX名" And G_BoxBorder <> "" Then
                ' Same as above for BOX名, with a full-width space before the border.
                G_Line = "　" & G_BoxBorder & "￥ｎ" & G_tag_out & G_Line
            End If

            G_Line = G_tag_out & G_Line & "￥ｎ"

            ' ￥ｎ is switched to CR LF around the escaping so that its ￥ is not doubled, and it is
            ' switched back afterwards.
            G_Line = Replace(G_Line, "￥ｎ", vbCrLf)

            G_Line = Replace(G_Line, "￥", "￥￥")
            G_Line = Replace(G_Line, "＜", "￥＜")
            G_Line = Replace(G_Line, "＞", "￥＞")
            G_tmpquart = "￥" & LDblQuart
            G_Line = Replace(G_Line, LDblQuart, G_tmpquart)
            G_Line = Replace(G_Line, "＆", "￥＆")
            G_Line = Replace(G_Line, "<", "＜")
            G_Line = Replace(G_Line, ">", "＞")
            G_Line = Replace(G_Line, """", LDblQuart)
            G_Line = Replace(G_Line, "&", "＆")

            G_Line = Replace(G_Line, vbCrLf, "￥ｎ")

            ' The filter runs after the border was added, so a dropped key loses its border line
            ' too. Example: the key 幅 is kept at level 8 but dropped at levels 2 and 5.
            If (G_gen_level = 8) Then
                If (InStr(G_ZokuseiList8, "●" & G_seg_array(CA_KomaName) & "●") = 0) Then
                    G_Line = ""
                End If
            Else
                If (G_gen_level = 5) Then
                    If (InStr(G_ZokuseiList5, "●" & G_seg_array(CA_KomaName) & "●") = 0) Then
                        G_Line = ""
                    End If
                Else
                    If (InStr(G_ZokuseiList2, "●" & G_seg_array(CA_KomaName) & "●") = 0) Then
                        G_Line = ""
                    End If
                End If
            End If
        End If

        ' 代用段落名が指定されていれば、以降のタグ文字列として採用する。
        If (G_seg_array(CA_KomaName) = "代用段落名" And G_tag_arg <> "") Then
            G_tag_out = G_tag_arg                                                               ':ここでは何回評価してもタグ文字列上書きする、と言う方針
            G_tag_arg = ""
        End If

        If G_Line <> "" Then
            ' Attribute lines end in ￥ｎ, but a テキスト初期値 value does not, so the next appended line
            ' follows it directly.
            G_KomaInfo(CA_KomaData, G_KomaTblCnt) = G_KomaInfo(CA_KomaData, G_KomaTblCnt) & G_Line
            F_StoreKomaInfo = True
        Else
            F_StoreKomaInfo = False
        End If

        F_QuitMsgIfError("F_StoreKomaInfo")

    End Function

    ''' <summary>
    ''' Strips a switch prefix. Mid from 3 drops "/x" and leaves ":value"; the quote check runs
    ''' next, and then the leading colon is removed. Example: "/s:本文" gives ":本文" and then "本文".
    ''' </summary>
    Function F_GetName(ByVal Wquot_name)
        Dim G_Wquot_name As String

        Const DblQuart = """"
        Const EmptyWqName = """"""

        On Error Resume Next
        Err.Clear()
        G_Wquot_name = Mid(Wquot_name, 3)                                                       'コマンドライン引数の ： 以降の文字列

        F_GetName = G_Wquot_name

        If Left(G_Wquot_name, 1) = DblQuart And Right(G_Wquot_name, 1) = DblQuart Then          '（条件） 先頭の１文字と末尾の１文字がＷquot
            F_GetName = Mid(G_Wquot_name, 2, Len(G_Wquot_name) - 2)
        Else
            F_GetName = G_Wquot_name
        End If

        If Left(F_GetName, 1) = ":" Then
            F_GetName = Mid(F_GetName, 2)
        End If

        F_QuitIfError("F_GetName")
    End Function

    '--------------------
    Sub S_MsgStartUp_Quit()

        '   起動方法のメッセージを出力して終了する
        Dim G_message As String
        Dim G_return_value
        Const C_title As String = "MC-Smart用Box_Layoutソフト起動エラー"

        ' The message describes drag-and-drop and command-line use; after the box is closed, the
        ' run ends with code 101.
        G_message = "このソフトはコマ定義文書ファイルからMXP用設定ファイルを生成します。" & vbCrLf
        G_message = G_message & vbCrLf
        G_message = G_message & "下記のいずれかの形式で起動してください。"
        G_message = G_message & vbCrLf
        G_message = G_message & vbCrLf
        G_message = G_message & "1) エキスプローラ上でコマ定義ファイルをこのプログラムにドラッグする。"
        G_message = G_message & vbCrLf
        G_message = G_message & vbCrLf
        G_message = G_message & "2) コマンドプロンプトから下記書式で実行(ファイル名はフルパス指定)"
        G_message = G_message & vbCrLf
        G_message = G_message & "　BoxMXP_Maker.vbs コマ定義ファイル.mcd [/s:セクション名] [MXP設定ファイル.mss] [/d:変換レベル(2|5|8)]"
        G_message = G_message & vbCrLf

        G_return_value = MsgBox(G_message, , C_title)

        F_LogOut(C_title)
        F_Quit(101)
    End Sub
    '--------------------
    Function F_QuitIfError(ByVal A_ErrorPlace)
        ' Reads the shared Err object, so it sees only errors left by code running under On Error
        ' Resume Next. Any positive error number is shown with the place name, and the process
        ' ends with code 101.
        F_QuitIfError = True
        If Err.Number > 0 Then
            F_msg_quit("The unknown event occured after (" & A_ErrorPlace & "). Num.=" & Err.Number & ":" & Err.Description)
        End If
    End Function
    '--------------------
    Function F_QuitMsgIfError(ByVal A_ErrorMsg)
        ' Like F_QuitIfError, but shows the caller's text, usually a file path, instead of the
        ' "unknown event" wording.
        F_QuitMsgIfError = True
        If Err.Number > 0 Then
            F_msg_quit("(" & A_ErrorMsg & "). Num.=" & Err.Number & ":" & Err.Description)
        End If
    End Function
    '--------------------
    Function F_msg_quit(ByVal arg_msg)
        ' Logs the message, shows it in a message box and exits with code 101. Because F_Quit ends
        ' the process, no caller ever reads the return value.
        Dim G_message As String
        Const C_title As String = "MC-Smart Box Layout 　中断メッセージ"

        F_LogOut("MC-Smart Box Layout 　中断メッセージ")
        F_LogOut(arg_msg)

        G_message = vbCrLf & arg_msg & vbCrLf
        F_msg_quit = MsgBox(G_message, , C_title)               ' 任意のメッセージボックスを出力
        F_Quit(101)
    End Function

    'ログ
    Public Function F_LogOut(ByVal message)
        ' Errors are swallowed so that a logging failure does not stop the run. The file is opened
        ' for appending, created if missing and closed after each line. Nothing is written while
        ' G_log_file is empty.
        On Error Resume Next
        Err.Clear()
        Dim G_stm
        Dim G_log_line As String
        Dim G_nowtime As DateTime

        F_LogOut = True

        If G_log_file <> "" Then
            G_stm = G_fso.OpenTextFile(G_log_file, ForAppending, True, C_Unicode)
            G_nowtime = DateTime.Now()
            ' Each line is stamped with the fixed format yyyy/MM/dd HH:mm:ss, followed by "
            ' (MakeMSS)-> " and the message.
            G_log_line = G_nowtime.ToString("yyyy/MM/dd HH:mm:ss") & " (MakeMSS)-> " & message
            G_stm.WriteLine(G_log_line)
            G_stm.Close()
        End If
        Err.Clear()
    End Function

    '--------------------
    Function F_Quit(ByVal return_value)
        ' Used with 100 on success and 101 on failure. If /r: named a file, the code is written
        ' there first, replacing the file's contents, and then Environment.Exit ends the process.
        F_Quit = True
        F_LogOut("Quit with return_value = " & return_value & vbCrLf)
        If G_return_value_file <> "" Then
            Dim G_rrstream
            G_rrstream = G_fso.OpenTextFile(G_return_value_file, ForWriting, True, C_Unicode)
            G_rrstream.WriteLine(return_value)
            G_rrstream.Close()
        End If
        System.Environment.Exit(return_value)
    End Function

    ''' <summary>
    ''' Collapses each &lt;C xF="name"&gt;data&lt;C /xF&gt; span into &lt;C xF="name"/&gt;, dropping
    ''' the data. Example: A&lt;C xF="価格"&gt;100&lt;C /xF&gt;円 becomes A&lt;C xF="価格"/&gt;円. Text
    ''' before each match is copied from G_next_i, and once no complete match remains, the rest is
    ''' copied after the loop.
    ''' </summary>
    Function F_Replace_Retumei(ByVal A_Text)
        Dim G_dst_text
        Dim G_i, G_next_i
        Dim X, Y, G_Z, G_W

        G_dst_text = ""
        G_i = 1

        Do
            ' G_next_i marks where the uncopied text starts. It is set before each search, so an
            ' incomplete tag is copied unchanged.
            G_next_i = G_i
            If G_i > Len(A_Text) Then
                Exit Do
            End If
            G_i = InStr(G_i, A_Text, "<C xF=""")
            If G_i = 0 Then
                ':マッチせず
                Exit Do
            End If
            X = G_i + Len("<C xF=""")
            ' The name ends at the first "> found from the start of the tag.
            Y = InStr(G_i, A_Text, """>")
            If Y = 0 Then
                ': 未知終端
                Exit Do
            End If
            Dim GX_Name As String
            GX_Name = Mid(A_Text, X, Y - X)             'GX = Fieldname
            G_Z = Y + Len(""">")
            G_W = InStr(Y, A_Text, "<C /xF>")
            If G_W = 0 Then
                ':未知終端
                Exit Do
            End If
            Dim GN_Data As String
            GN_Data = Mid(A_Text, G_Z, G_W - G_Z)       'GN = Field Data

            G_dst_text = G_dst_text & Mid(A_Text, G_next_i, G_i - G_next_i)
            G_dst_text = G_dst_text & "<C xF=""" & GX_Name & """/>"
            ' Searching resumes after the closing tag, so the field data is never copied.
            G_i = G_W + Len("<C /xF>")
        Loop

        If G_next_i <= Len(A_Text) Then
            G_dst_text = G_dst_text & Mid(A_Text, G_next_i)
        End If

        F_Replace_Retumei = G_dst_text

    End Function

    ''' <summary>
    ''' For each &lt;C ...&gt; tag holding both xT="search" and xF="field", the tag is removed and
    ''' every occurrence of search in the result becomes &lt;C xF="field"/&gt;. Tags without such a
    ''' pair are copied unchanged. Example: &lt;C xT="ABC" xF="品名"&gt;ABCです becomes &lt;C
    ''' xF="品名"/&gt;です.
    ''' </summary>
    Function F_Search_Replace_Retumei(ByVal A_Text)
        'テキストから　<C>タグ（xT= と xF= を含む）を集め、順に文字列を置き換える。
        Dim G_i
        Dim G_j As Integer, G_k As Integer
        Dim i As Integer
        Dim G_dst_text As String

        Dim G_tag_char1 As String = "<C ", G_tag_char1_len As Integer = Len(G_tag_char1)
        Dim G_tag_char2 As String = ">", G_tag_char2_len As Integer = Len(G_tag_char2)
        Dim G_tag_char3 As String = "xT=""", G_tag_char3_len As Integer = Len(G_tag_char3)
        Dim G_tag_char4 As String = """", G_tag_char4_len As Integer = Len(G_tag_char4)
        Dim G_tag_char5 As String = "xF=""", G_tag_char5_len As Integer = Len(G_tag_char5)
        Dim G_tag_char6 As String = """", G_tag_char6_len As Integer = Len(G_tag_char6)

        Dim G_PairCnt As Long
        Dim G_SearchReplace(2, 0) As String
        ReDim G_SearchReplace(2, 0)
        G_PairCnt = 0
        ' Row 0 is a header; pairs start at row 1, matching C_FirstPair.
        G_SearchReplace(0, G_PairCnt) = "SearchStr"
        G_SearchReplace(1, G_PairCnt) = "ReplaceStr"

        G_dst_text = ""
        G_i = 1

        Do While G_i <= Len(A_Text)
            G_j = InStr(G_i, A_Text, G_tag_char1)
            If G_j = 0 Then
                ':マッチせず
                Exit Do
            End If
            ' The tag ends at the first > after "<C ". A self-closing tag such as <C xF="a"/>
            ' holds no xT, so it is kept whole.
            G_k = InStr(G_j, A_Text, G_tag_char2)
            If G_k = 0 Then
                ': 未知終端
                Exit Do
            End If
            Dim G_Xstr As String
            G_Xstr = Mid(A_Text, G_j, G_k - G_j)            'G_Xstr = タグの開始から終端直前まで

            Dim G_II As Integer
            Dim G_inner_match As Integer
            Dim G_lt_search As Integer, G_gt_search As Integer
            Dim G_xf_start As Integer, G_xf_end As Integer
            G_II = 1
            G_inner_match = 0

            ' A tag may hold several pairs. Each xT value is paired with the next xF value found
            ' from the same start, in either order, and the search resumes after whichever of the
            ' two ends later.
            Do While True
                G_lt_search = InStr(G_II, G_Xstr, G_tag_char3)         'xT= の文字列
                If G_lt_search = 0 Then
                    Exit Do
                End If
                G_lt_search = G_lt_search + G_tag_char3_len

                G_gt_search = InStr(G_lt_search, G_Xstr, G_tag_char4)
                If G_gt_search = 0 Then
                    Exit Do
                End If
                Dim G_lt_data As String
                G_lt_data = Mid(G_Xstr, G_lt_search, G_gt_search - G_lt_search) '#####SearchStr#####

                G_xf_start = InStr(G_II, G_Xstr, G_tag_char5)                          ' xF= の文字列
                If G_xf_start = 0 Then
                    ' マッチせず
                    Exit Do
                End If
                G_xf_start = G_xf_start + G_tag_char5_len

                G_xf_end = InStr(G_xf_start, G_Xstr, G_tag_char6)
                If G_xf_end = 0 Then
                    ':未知並び
                    Exit Do
                End If
                Dim G_rt_data As String
                G_rt_data = Mid(G_Xstr, G_xf_start, G_xf_end - G_xf_start)         '#####ReplaceStr#####

                G_PairCnt = G_PairCnt + 1
                ReDim Preserve G_SearchReplace(2, G_PairCnt)
                G_SearchReplace(0, G_PairCnt) = G_lt_data
                G_SearchReplace(1, G_PairCnt) = "<C xF=""" & G_rt_data & """/>"

                G_inner_match = G_inner_match + 1
                If (G_gt_search > G_xf_end) Then
                    G_II = G_gt_search + G_tag_char4_len
                Else
                    G_II = G_xf_end + G_tag_char6_len
                End If
            Loop

            ' For a matched tag, the text before it is copied and the tag is dropped; an unmatched
            ' tag is copied through its closing >.
            If G_inner_match > 0 Then
                G_dst_text = G_dst_text & Mid(A_Text, G_i, G_j - G_i)
            Else
                G_dst_text = G_dst_text & Mid(A_Text, G_i, G_k + G_tag_char2_len - G_i)              ':内部にマッチ文字列なし
            End If
            G_i = G_k + G_tag_char2_len
        Loop

        If G_i <= Len(A_Text) Then
            G_dst_text = G_dst_text & Mid(A_Text, G_i)
        End If

        Const C_FirstPair = 1

        ' Replacements run over the whole text, in the order the pairs were found.
        For i = C_FirstPair To UBound(G_SearchReplace, 2)
            G_dst_text = Replace(G_dst_text, G_SearchReplace(0, i), G_SearchReplace(1, i))
        Next

        F_Search_Replace_Retumei = G_dst_text
    End Function

    ''' <summary>
    ''' Replaces the file-name part of a quoted image path with a field tag. A_File is returned
    ''' unchanged, with the reason logged, when the box name is empty, the path is not quoted, the
    ''' type is 図形 or テキスト, the box name is ShapeN or FN with a numeric N, or the path has no folder
    ''' or no extension.
    ''' </summary>
    Function F_ReplaceGazouRetu(ByVal A_File, ByVal A_BoxName, ByVal A_Type, ByVal A_FigName)
        Dim G_work_str As String
        Dim G_segary() As String, G_segary2() As String, G_segary3() As String, G_preseg As Integer, G_Retumei As Integer
        Dim G_ga_kazu As Integer
        Dim G_TrueName As String
        F_ReplaceGazouRetu = A_File
        Const S_retumei = "(列名=", E_retumei = ")"

        ' G_preseg takes N only when the name splits into exactly two parts with a numeric second
        ' part. "Shape3" and "F2" give 3 and 2, while "Shape3-1" and "写真" give 0.
        G_preseg = 0
        G_segary2 = Split(A_BoxName, "Shape")                   'Shapen-m に対しても BoxName = n の上書き仕様に合わせる。
        If UBound(G_segary2, 1) = 1 Then
            If IsNumeric(G_segary2(1)) Then G_preseg = G_segary2(1)
        End If
        G_segary2 = Split(A_BoxName, "F")
        If UBound(G_segary2, 1) = 1 Then
            If IsNumeric(G_segary2(1)) Then G_preseg = G_segary2(1)
        End If

        If ((A_BoxName = "") Or                                                        '＜Box名なし
            (Left(A_File, 1) <> """") Or (Right(A_File, 1) <> """") Or                 '＜画像ファイル指定なし
            (A_Type = "図形") Or (A_Type = "テキスト") Or                                 '＜適用対象外
            (G_preseg > 0)) Then                                                       '＜分冊Fx指定
            F_LogOut("関数（F_ReplaceGazouRetu）引数エラー1")
            F_LogOut("画像名：" & A_File)
            F_LogOut("Box 名：" & A_BoxName)
            F_LogOut("タイプ：" & A_Type)
        Else
            '画像枠BoxのBOX名（または列名指定）に応じて画像ファイル名を置き換える。
            G_Retumei = InStr(1, A_FigName, S_retumei, vbTextCompare)
            ' A FigName that ends in ")" and contains "(列名=" after its first character names the
            ' field explicitly. Example: 図1(列名=写真A) gives 写真A; otherwise the box name is used.
            If (G_Retumei > 1) And Right(A_FigName, 1) = ")" Then                 '列名を指定して使う場合
                G_TrueName = Mid(A_FigName, G_Retumei + Len(S_retumei))
                G_TrueName = Left(G_TrueName, Len(G_TrueName) - Len(E_retumei))
            Else                                                                '既定のBox名を使う場合
                G_TrueName = A_BoxName
            End If

            ' Example: "C:\img\old.jpg" with the name 写真A becomes "C:\img\<C xF="写真A"/>.jpg". Only
            ' the part before the first dot is replaced, so a.b.jpg keeps .b.jpg.
            G_segary = Split(Mid(A_File, 2, Len(A_File) - 2), "\")                              '先頭文字の" と末尾の" を削って、＼記号で分割
            G_ga_kazu = UBound(G_segary, 1)
            G_segary3 = Split(G_segary(G_ga_kazu), ".")
            G_segary3(0) = "<C xF=""" & G_TrueName & """/>"
            G_segary(G_ga_kazu) = Join(G_segary3, ".")
            G_work_str = Join(G_segary, "\")                                    'フォルダ区切りで再結合
            ' Checked after the path is built: a bare file name, or one without a dot, keeps the
            ' original path.
            If (G_ga_kazu = 0) Or UBound(G_segary3, 1) = 0 Then
                F_LogOut("関数（F_ReplaceGazouRetu）引数エラー2")
                F_LogOut("画像名：" & A_File)
            Else
                F_ReplaceGazouRetu = """" & G_work_str & """"
            End If

        End If
    End Function

End Module
