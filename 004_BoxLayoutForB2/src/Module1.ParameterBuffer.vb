' Parses one line of tagged layout text into shared layout buffers. A line that does not begin
' with G_LBoxTag is plain text, appended with a "￥ｎ" marker either to the current box's text or to
' the body text; G_HonbunFlag decides which. A tag line has its prefix and outer angle brackets
' removed and is split into space-separated name=value pairs. Each pair is matched by name and
' written to one of three places: page-wide globals (unit, page info table, current page), the
' frame record G_KomaLayLine, or the box record G_BoxLayLine. Tags such as コマ名, Box名 and コマ終了 flip
' G_HonbunFlag, so the order of lines in the source decides where later untagged text lands.
Option Strict Off
Option Explicit On

Partial Module Module1

    ''' <summary>
    ''' Takes one raw line, coerced to text, and returns True once it has been routed. All of its
    ''' output goes into globals shared with the rest of the module.
    ''' </summary>
    Public Function F_Split_ParameterToBuffer(ByVal A_TagText)
        ' Runtime errors inside the loop do not stop processing. The error left in Err is checked
        ' once, by F_QuitIfError at the end.
        On Error Resume Next
        Err.Clear()
        ' The line is converted to a string up front, so the InStr, Mid and Split calls below
        ' always work on text.
        Dim A_TagText2 As Object = CStr(A_TagText)
        Dim w_I
        Dim w_Start As Integer
        Dim w_Param(), w_KSize()
        Dim w_KMax, w_KMin
        Dim w_ParamData()
        Dim w_Value As String
        Dim w_Name, w_EvResult
        '--- テキスト先頭がタグで始まっているかどうか
        w_Start = InStr(1, A_TagText2, G_LBoxTag)
        ' A plain line goes to the box text while a frame or box is open (flag False), and to the
        ' body text after a frame end (flag True).
        If w_Start <> 1 Then
            '--- テキスト先頭がタグで始まっていない場合
            If G_HonbunFlag = False Then
                '--- BOX内のテキストである場合
                G_BoxLayLine(CA_BoxText) = G_BoxLayLine(CA_BoxText) & A_TagText2 & "￥ｎ"
            Else
                '--- BOX外のテキストである場合
                G_HonbunText = G_HonbunText & A_TagText2 & "￥ｎ"
            End If
        Else
            '--- ルール用タグ（<<<～>>>）を除去する
            A_TagText2 = Mid(A_TagText2, Len(G_LBoxTag) + 1)
            '--- 両端の < > を除去する
            If Left(A_TagText2, 1) = "<" And Right(A_TagText2, 1) = ">" Then
                ' Drops the first and last character, removing the brackets. For example, "<幅=10>"
                ' becomes "幅=10". This happens only when both ends are brackets.
                A_TagText2 = Mid(A_TagText2, 2, Len(A_TagText2) - 2)
            End If
            '--- テキスト中の、区切り用スペースの代わりの$■%を半角スペースへ戻す
            A_TagText2 = F_ReplaceSpace(A_TagText2, "$■%")
            '--- パラメータ部を空白で分割する
            w_Param = Split(A_TagText2, " ")
            '--- それぞれのデータ(パラメータ=データ)を処理する
            For w_I = 0 To UBound(w_Param)
                '--- パラメータ=データを「=」で分割
                w_ParamData = Split(w_Param(w_I), "=")

                w_Name = "null"
                w_Value = "null"
                w_EvResult = "null"
                ' UBound 0 means no "=" was found, so the name is set and the value stays "null".
                If UBound(w_ParamData) = 0 Then
                    w_Name = w_ParamData(0)
                ElseIf UBound(w_ParamData) > 0 Then
                    ' With an "=" present, the value is restored, unquoted and evaluated. The raw
                    ' text stays in w_Value and the evaluated result goes in w_EvResult, and the
                    ' branches below choose between them.
                    w_Name = w_ParamData(0)
                    'データ部に出現しうる半角スペースを戻す
                    w_Value = Replace(w_ParamData(1), "$■%", " ")
                    '--- 両端の” を除去する
                    w_Value = F_DelWquot(w_Value)
                    ' myEval may raise an error on text that is not an expression, such as a font
                    ' name. Clearing Err straight afterwards keeps that error from reaching
                    ' F_QuitIfError at the end.
                    w_EvResult = myEval(w_Value)
                    ' Only the evaluation error is cleared here. Errors from the store calls
                    ' further down remain in Err.
                    Err.Clear()
                End If
                '--- データがない場合のチェック
                If w_Value = "" Then
                    Select Case w_Name
                        ' These names act as markers, so an empty value is allowed for them.
                        Case "１コマ終了", "コマ終了", "本文開始", "改行", "C"
                        Case Else
                            ' The message includes the parameter name so the offending tag can be
                            ' found in the source text.
                            F_msg_quit("テキスト中のパラメータ（" & w_Name & "=？）に値なし。エラー終了")
                    End Select
                End If
                '-------------------------------------------------- ここから属性変換
                '--- Box管理用変数
                Dim w_Height ''' ＢＯＸの高さ（文字幅告示単位）
                ' Width and height are read from the box table row at G_BoxLayTbCnt for every
                ' pair. They serve as upper bounds for the inner margins and the column gap below.
                Dim w_Width ''' ＢＯＸの幅（文字幅告示単位）
                ' G_BoxLayTbCnt selects the table row. The values are read before this pair is
                ' stored.
                w_Height = G_BoxLayTb(CA_BoxHeight, G_BoxLayTbCnt)
                w_Width = G_BoxLayTb(CA_BoxWidth, G_BoxLayTbCnt)

                ' Names are matched exactly. A name not listed, including "null" from an empty
                ' segment, changes nothing.
                Select Case w_Name
                    '--------------------------------------------------------------------------------
                    '--- 段落属性
                    '--------------------------------------------------------------------------------
                    Case "代用段落名"
                        ' Replaces the tag prefix used by the InStr test at the top. This line is
                        ' already stripped, so the new prefix applies from the next call onward.
                        G_LBoxTag = w_Value
                    Case "自然改頁数"
                        '--- 1.3.1.0追加
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then
                            ' Stored only when the value evaluates to a number. Otherwise the
                            ' previous natural page-break count is kept.
                            G_ShizenKaiPage = w_EvResult
                        End If
                        '--------------------------------------------------------------------------------
                        '--- 単位の変更
                        '--- 大文字小文字を区別しない
                        '--------------------------------------------------------------------------------
                    Case "単位"
                        ' Only the first letter counts and case is ignored. For example, "mm" and
                        ' "M" both give 10000, and "Pt" gives 3527.777…. An unknown letter leaves
                        ' G_Unit unchanged.
                        Select Case LCase(Left(w_Value, 1))
                            Case "s"
                                G_Unit = 1#
                            Case "m"
                                G_Unit = 10000#
                            Case "c"
                                G_Unit = 100000#
                            Case "p"
                                ' G_Unit is a scale factor, and other code multiplies lengths by
                                ' it. Changing it affects every later length parameter.
                                G_Unit = 3527.777777777778#     'Pointでおけば、ポイント告示単位
                            Case "j"
                                G_Unit = 3514#
                            Case "i"
                                G_Unit = 254000#   ' inch
                            Case "q"
                                G_Unit = 2500#     '級

                        End Select

                        '--------------------------------------------------------------------------------
                        '--- 台紙本文の削除も可
                        '--------------------------------------------------------------------------------
                    Case "台紙本文"
                        ' Any value other than 削除 or 存続 leaves the current setting as it was.
                        Select Case w_Value
                            Case "削除"
                                G_Delete_QText = True
                            Case "存続"
                                G_Delete_QText = False
                        End Select

                    Case "台紙Box", "台紙BOX", "台紙box"
                        ' Matched in the same way as 台紙本文, but this one sets the flag for the
                        ' backing sheet's boxes.
                        Select Case w_Value
                            Case "削除"
                                G_Delete_QBox = True
                            Case "存続"
                                G_Delete_QBox = False
                        End Select
                        '--------------------------------------------------------------------------------
                        '--- 改行改頁のためのパラメータ。
                        '--- G_PageInfo(g_KeiRef,before_g_KeiNo)として保存しておく。
                        '--- g_kei = 1 :奇数頁開始位置横
                        '--- g_kei = 2 :偶数頁開始位置横
                        '--- g_kei = 3 :奇数頁開始位置縦
                        '--- g_kei = 4 :偶数頁開始位置縦
                        '--- g_kei = 5 :版面サイズ横
                        '--- g_kei = 6 :版面サイズ縦
                        '--- g_kei = 7 :格子サイズ横
                        '--- g_kei = 8 :格子サイズ縦
                        '--- g_kei = 9 :格子数横
                        '--- g_kei = 10:格子数縦
                        '--------------------------------------------------------------------------------
                    Case "奇数頁開始位置横"         '--- g_kei=1
                        ' The raw text, not the evaluated result, is passed with the slot number 1
                        ' to 8 listed above. F_UpdateLenPageInfo writes into G_PageInfo row
                        ' G_PageInfoTblNo.
                        F_UpdateLenPageInfo(1, G_PageInfoTblNo, w_Value)
                    Case "偶数頁開始位置横"         '--- g_kei=2
                        F_UpdateLenPageInfo(2, G_PageInfoTblNo, w_Value)
                    Case "奇数頁開始位置縦"         '--- g_kei=3
                        F_UpdateLenPageInfo(3, G_PageInfoTblNo, w_Value)
                    Case "偶数頁開始位置縦"         '--- g_kei=4
                        F_UpdateLenPageInfo(4, G_PageInfoTblNo, w_Value)
                    Case "版面サイズ横"             '--- g_kei=5
                        F_UpdateLenPageInfo(5, G_PageInfoTblNo, w_Value)
                    Case "版面サイズ縦"             '--- g_kei=6
                        F_UpdateLenPageInfo(6, G_PageInfoTblNo, w_Value)
                    Case "格子サイズ横"             '--- g_kei=7
                        F_UpdateLenPageInfo(7, G_PageInfoTblNo, w_Value)
                    Case "格子サイズ縦"             '--- g_kei=8
                        F_UpdateLenPageInfo(8, G_PageInfoTblNo, w_Value)
                    Case "格子数横"                 '--- g_kei=9
                        '--- 1.2.0.0 ひとまず整数化だけする
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then
                            ' Int rounds down, so 12.7 becomes 12 and -0.5 becomes -1. A value
                            ' that does not evaluate to a number leaves the grid count untouched.
                            G_PageInfo(CA_PgGridM, G_PageInfoTblNo) = Int(w_EvResult)
                        End If
                    Case "格子数縦"                 '--- g_kei=10
                        '--- 1.2.0.0 ひとまず整数化だけする
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then
                            ' Uses the same rule as the horizontal grid count, writing to the
                            ' vertical grid column of the same page info row.
                            G_PageInfo(CA_PgGridN, G_PageInfoTblNo) = Int(w_EvResult)
                        End If
                        '--------------------------------------------------------------------------------
                        '--- 改行改頁のためのパラメータ。
                        '--- コマの始まりに入れる。
                        '------------------------------
                        '--- マスター名
                    Case "マスター名"
                        ' The frame fields are held in G_KomaLayLine and stored as given, without
                        ' checks.
                        G_KomaLayLine(CA_KmL_MasterName) = w_Value
                        '------------------------------
                        '--- セクション名
                    Case "セクション名"
                        G_KomaLayLine(CA_KmL_SectionName) = w_Value
                        '------------------------------
                        '--- 積木方向
                    Case "積木方向"
                        ' The raw text is stored first. It is replaced by a direction name only
                        ' when the evaluated result matches 0 to 7, so "3" becomes "右上から縦組" and
                        ' any other text is kept as written.
                        G_KomaLayLine(CA_KmL_LayoutDir) = w_Value
                        Select Case w_EvResult
                            Case "0"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "左上から横組"   '#1   ''文字：文字送り－右方向、行送り－下方向
                            Case "1"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "左上から縦組"   '#2   ''文字：文字送り－下方向、行送り－左方向
                            Case "2"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "右上から横組"   ''#1の鏡像   ''文字：文字送り－左方向、行送り－下方向
                            Case "3"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "右上から縦組"   ''#2の鏡像   ''文字：文字送り－下方向、行送り－右方向
                            Case "4"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "左下から横組"   ''#1の上下逆   ''文字：文字送り－右方向、行送り－上方向
                            Case "5"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "左下から縦組"   ''#2の上下逆   ''文字：文字送り－上方向、行送り－左方向
                            Case "6"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "右下から横組"   ''#1の左右逆   ''文字：文字送り－左方向、行送り－上方向
                            Case "7"
                                G_KomaLayLine(CA_KmL_LayoutDir) = "右下から縦組"   ''#2の左右逆   ''文字：文字送り－上方向、行送り－右方向
                        End Select
                        '------------------------------
                        '--- 頁数の変更
                    Case "頁位置", "頁"
                        ' A numeric value makes an absolute page. Anything else is handed to
                        ' F_UpdateCurrPageNo together with the current page number, and the raw
                        ' text is kept as the page mode.
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            G_KomaLayLine(CA_KmL_KaiPage) = "絶対頁"
                            ' Pages start at 1, so 頁=0 or a negative value becomes page 1. Int
                            ' then drops any fraction, so 2.9 becomes 2.
                            If w_EvResult < 1 Then '--- 0.6.0.3
                                w_EvResult = 1
                            End If
                            G_CurrPageNo = Int(w_EvResult)
                            G_KomaLayLine(CA_KmL_PageNo) = CStr(G_CurrPageNo)
                        Else
                            ' Here the text itself is stored as the page-position mode, in place
                            ' of "絶対頁".
                            G_CurrPageNo = F_UpdateCurrPageNo(w_Value, G_CurrPageNo)
                            G_KomaLayLine(CA_KmL_PageNo) = G_CurrPageNo
                            G_KomaLayLine(CA_KmL_KaiPage) = w_Value '--- 頁位置指定パラメータ
                        End If

                        '------------------------------
                        '--- コマ名
                    Case "コマ名"
                        ' A frame name opens a frame, so the untagged lines that follow go to the
                        ' box text until a frame-end tag appears.
                        G_KomaLayLine(CA_KmL_KomaName) = w_Value
                        G_HonbunFlag = False
                        '------------------------------
                        '--- コマ位置
                    Case "コマ位置"
                        G_KomaLayLine(CA_KmL_X) = w_Value
                        ' Y is reset to the marker "$未計算$" whenever a position is given. Only the
                        ' given value is kept, in X.
                        G_KomaLayLine(CA_KmL_Y) = "$未計算$"
                        '------------------------------
                        '--- コマサイズＷ（コマ幅）
                    Case "コマサイズＷ", "コマ幅"
                        ' A range uses "～". For "100～300", W gets the first part and VW gets 300 −
                        ' 100 = 200, once both ends have been passed through F_MinMaxL with bounds
                        ' of ±2×G_MaxPageW.
                        w_KSize = Split(w_Value, "～")
                        G_KomaLayLine(CA_KmL_W) = F_MinMaxL(w_KSize(0), -2 * G_MaxPageW, 2 * G_MaxPageW)
                        If UBound(w_KSize) = 1 Then
                            w_KMin = F_MinMaxL(w_KSize(0), -2 * G_MaxPageW, 2 * G_MaxPageW)
                            w_KMax = F_MinMaxL(w_KSize(1), -2 * G_MaxPageW, 2 * G_MaxPageW)
                            If IsNumeric(w_KMax) And Not IsNothing(w_KMax) And IsNumeric(w_KMin) And Not IsNothing(w_KMin) Then
                                ' When the second end is not larger than the first, VW is not
                                ' written and keeps its earlier value.
                                If w_KMax > w_KMin Then
                                    G_KomaLayLine(CA_KmL_VW) = w_KMax - w_KMin
                                End If
                            End If
                        Else
                            ' With a single value VW is 0. With three or more parts neither branch
                            ' writes VW.
                            G_KomaLayLine(CA_KmL_VW) = 0
                        End If
                        '------------------------------
                        '--- コマサイズＨ（コマ高）
                    Case "コマサイズＨ", "コマ高"
                        w_KSize = Split(w_Value, "～")
                        ' Handled exactly like the width, but with height bounds of ±2×G_MaxPageH
                        ' and the H and VH fields.
                        G_KomaLayLine(CA_KmL_H) = F_MinMaxL(w_KSize(0), -2 * G_MaxPageH, 2 * G_MaxPageH)
                        If UBound(w_KSize) = 1 Then
                            w_KMin = F_MinMaxL(w_KSize(0), -2 * G_MaxPageH, 2 * G_MaxPageH)
                            w_KMax = F_MinMaxL(w_KSize(1), -2 * G_MaxPageH, 2 * G_MaxPageH)
                            If IsNumeric(w_KMax) And Not IsNothing(w_KMax) And IsNumeric(w_KMin) And Not IsNothing(w_KMin) Then
                                If w_KMax > w_KMin Then
                                    G_KomaLayLine(CA_KmL_VH) = w_KMax - w_KMin
                                End If
                            End If
                        Else
                            G_KomaLayLine(CA_KmL_VH) = 0
                        End If
                        '------------------------------
                        '--- 重ね置き     "許可"、で回り込み文字をＢＯＸに重ねず置く
                    Case "重ね置き"
                        ' Only the exact value 許可 is stored. Any other value leaves the earlier
                        ' setting in place, so this branch cannot switch it back off.
                        If w_Value = "許可" Then
                            G_KomaLayLine(CA_KmL_UpLayout) = w_Value
                        End If

                        '------------------------------
                        '--- 揃え
                    Case "揃え"
                        G_KomaLayLine(CA_Kml_Align) = w_Value
                        '------------------------------
                        '--- 改行
                    Case "改行"
                        ' A bare "改行" leaves w_EvResult as "null", which is not numeric, so it
                        ' counts as one line break. "改行=3" gives 3.
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            G_KomaLayLine(CA_KmL_LF_Suu) = Int(w_EvResult)
                        Else
                            G_KomaLayLine(CA_KmL_LF_Suu) = 1
                        End If
                        '------------------------------
                        '--- １コマ終了
                    Case "１コマ終了", "コマ終了", "本文開始"
                        ' Ends the frame, so later untagged lines are appended to G_HonbunText
                        ' until a frame or box name appears.
                        G_HonbunFlag = True         '【１コマ終了】

                        '--------------------------------------------------------------------------------
                        '--- BOX内レイアウト部
                        '--------------------------------------------------------------------------------
                        '------------------------------
                        '--- 改行改頁・Box名指定　パラメータ。
                        '--- Box名
                    Case "Box名", "BOX名"
                        ' Naming a box switches G_HonbunFlag off, so the untagged lines that
                        ' follow become this box's text.
                        G_BoxLayLine(CA_BoxName) = w_Value
                        G_HonbunFlag = False         '【Box名】
                        '--- 画像名
                    Case "画像"
                        G_BoxLayLine(CA_BoxGazou) = w_Value
                        '--- BOXレイアウト番号
                    Case "タイプ"
                        G_BoxLayLine(CA_FigType) = w_Value
                        '------------------------------
                        '--- チェーン先Box名
                    Case "チェーン先Box名", "チェーン先BOX名"
                        G_BoxLayLine(CA_BoxChain) = w_Value
                        ' The chain flag is only ever set here. Nothing in this function clears
                        ' it.
                        G_BoxChain = True
                        '------------------------------
                        '--- BOXの形状
                    Case "形状種"
                        '--- 文字指定、数値指定の一本化
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            w_Value = w_EvResult
                        End If
                        Select Case w_Value
                            Case "2", "円", "楕円", "円/楕円", "円／楕円", "円・楕円" '--- 1.8.6.0
                                G_BoxLayLine(CA_FigShape) = 2
                            Case Else
                                G_BoxLayLine(CA_FigShape) = 1
                        End Select

                        '---------------
                    Case "相対位置横"
                        ' Unlike most stores below, these use literal column numbers (5, 6, 7, 8,
                        ' 11, 14) instead of CA_ constants. The value is passed through F_MinMaxL
                        ' with page-size bounds.
                        F_StoreNumIntoBoxLL(5, F_MinMaxL(w_Value, -2 * G_MaxPageW, 2 * G_MaxPageW))
                        '---------------
                    Case "相対位置縦"
                        F_StoreNumIntoBoxLL(6, F_MinMaxL(w_Value, -2 * G_MaxPageH, 2 * G_MaxPageH))
                        '---------------
                    Case "幅", "Box幅", "BOX幅"
                        F_StoreNumIntoBoxLL(7, F_MinMaxL(w_Value, -2 * G_MaxPageW, 2 * G_MaxPageW))
                        '---------------
                    Case "高さ", "Box高", "BOX高"
                        F_StoreNumIntoBoxLL(8, F_MinMaxL(w_Value, -2 * G_MaxPageH, 2 * G_MaxPageH))
                        '--- 罫線の種類、色、濃度、太さ、塗りつぶし色、スクリーン
                        '--- 罫線種名
                    Case "罫線種名"
                        G_BoxLayLine(CA_BoxLineID) = w_Value
                        '--- 罫線カラー名
                    Case "罫線カラー名"
                        G_BoxLayLine(CA_BoxLineColorID) = w_Value
                        '--- 罫線カラー濃度
                    Case "罫線カラー濃度"
                        F_StoreNumIntoBoxLL(11, F_MinMaxP(w_Value, 0, 100))
                        '--- 罫線太さ
                    Case "罫線太さ"
                        ' The line thickness goes straight into G_BoxLayLine and is not passed
                        ' through F_StoreNumIntoBoxLL. Its bounds are 0 to 1000000.
                        G_BoxLayLine(CA_BoxLineThick) = F_MinMaxL(w_Value, 0, 1000000)
                        '--- 塗り潰しカラー名称
                    Case "塗潰しカラー名称"
                        G_BoxLayLine(CA_BoxPaintColor) = w_Value
                        '--- 塗り潰しカラー濃度
                    Case "塗潰しカラー濃度"
                        F_StoreNumIntoBoxLL(14, F_MinMaxP(w_Value, 0, 100))
                        '--- 回り込み種類
                    Case "回り込み種類"
                        '--- 文字指定、数値指定の一本化
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            w_Value = w_EvResult
                        End If
                        ' "外周" or 3 gives 3, "上下" or 2 gives 2, and "四角" or 1 gives 1. Any other
                        ' value, such as "なし", gives 0.
                        Select Case w_Value
                            Case "3", "外周"
                                G_BoxLayLine(CA_BoxAroundType) = 3
                            Case "2", "上下"
                                G_BoxLayLine(CA_BoxAroundType) = 2
                            Case "1", "四角"
                                G_BoxLayLine(CA_BoxAroundType) = 1
                            Case Else
                                G_BoxLayLine(CA_BoxAroundType) = 0
                        End Select
                        '--- 折り返し種類
                    Case "折り返し種類"
                        '--- 文字指定、数値指定の一本化
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            w_Value = w_EvResult
                        End If
                        ' "右側" or 2 gives 2 and "左側" or 1 gives 1. Anything else falls back to 0.
                        Select Case w_Value
                            Case "2", "右側"
                                G_BoxLayLine(CA_BoxTurnType) = 2
                            Case "1", "左側"
                                G_BoxLayLine(CA_BoxTurnType) = 1
                            Case Else
                                G_BoxLayLine(CA_BoxTurnType) = 0
                        End Select

                        '--- 外周アキ（外周上アキ、外周下アキ、外周左アキ、外周右アキ）
                    Case "外周上アキ"
                        ' All four outer margins use the same bounds, 0 to 3000000.
                        F_StoreNumIntoBoxLL(CA_BoxAkiOutTop, F_MinMaxL(w_Value, 0, 3000000))
                    Case "外周下アキ"
                        F_StoreNumIntoBoxLL(CA_BoxAkiOutBottom, F_MinMaxL(w_Value, 0, 3000000))
                    Case "外周左アキ"
                        F_StoreNumIntoBoxLL(CA_BoxAkiOutLeft, F_MinMaxL(w_Value, 0, 3000000))
                    Case "外周右アキ"
                        F_StoreNumIntoBoxLL(CA_BoxAkiOutRight, F_MinMaxL(w_Value, 0, 3000000))
                        '--- 四隅（左上角丸、右上角丸、右下角丸、左下角丸）
                        '---  左上角丸
                    Case "左上角丸半径"
                        ' The corner radii allow negative values, down to -1000000.
                        F_StoreNumIntoBoxLL(CA_BoxTopLeftR, F_MinMaxL(w_Value, -1000000, 1000000))
                        '---  右上角丸
                    Case "右上角丸半径"
                        F_StoreNumIntoBoxLL(CA_BoxTopRightR, F_MinMaxL(w_Value, -1000000, 1000000))
                        '---  右下角丸
                    Case "右下角丸半径"
                        F_StoreNumIntoBoxLL(CA_BoxBottomRightR, F_MinMaxL(w_Value, -1000000, 1000000))
                        '---  左下角丸
                    Case "左下角丸半径"
                        F_StoreNumIntoBoxLL(CA_BoxBottomLeftR, F_MinMaxL(w_Value, -1000000, 1000000))
                        '--- 回転
                    Case "回転角度"
                        '--- テキストボックス
                        If G_BoxLayTb(CA_FigType, G_BoxLayTbCnt) = "テキスト" Then
                            '--- 1.7.0.2 追加
                            w_Value = myEval(w_Value)
                            ' The evaluated result is matched against 0, 90, 180 and 270. For
                            ' example, 45 raises the alert and is then stored as 0.
                            Select Case w_Value
                                Case 0, 90, 180, 270
                                Case Else
                                    ' The alert is shown only when a source line number is known
                                    ' (G_LineNo > 0). The value is forced to 0 either way.
                                    If G_LineNo > 0 Then
                                        F_Alert("この属性値は「0, 90, 180, 270」のいずれかで指定してください。" & vbCrLf & vbCrLf & G_TagTextFile & vbCrLf & "行番号=" & G_LineNo & "、属性値=" & w_Value & vbCrLf & "テキスト=" & TaggedText)
                                    End If
                                    w_Value = 0
                            End Select
                        End If
                        ' The rotation is passed through F_MinMaxEVal with bounds 0 to 360.
                        F_StoreNumIntoBoxLL(CA_BoxFigRotate, F_MinMaxEVal(w_Value, 0, 360))
                        '------------------------------
                        '--- 書体関連
                    Case "書体名"
                        G_BoxLayLine(CA_BoxFontName) = w_Value
                        '------------------------------
                        '--- 字幅
                    Case "文字幅"
                        F_StoreNumIntoBoxLL(CA_BoxSizeW, F_MinMaxL(w_Value, 2500, 2500000))
                        '------------------------------
                        '--- 字高
                    Case "文字高"
                        F_StoreNumIntoBoxLL(CA_BoxSizeH, F_MinMaxL(w_Value, 2500, 2500000))
                        '------------------------------
                        '--- 組方向
                    Case "組方向"
                        ' The name is passed along with both the raw and the evaluated value, so
                        ' F_StoreBool2G_BoxLayLine can read either one and name the parameter in
                        ' its messages.
                        F_StoreBool2G_BoxLayLine("組方向", CA_BoxCompDir, w_Value, w_EvResult)
                        '------------------------------
                        '--- 行送り量
                    Case "行送り量"
                        ' The line pitch's upper bound is the maximum page height G_MaxPageH, not
                        ' the box height.
                        F_StoreNumIntoBoxLL(CA_BoxLineVal, F_MinMaxL(w_Value, 100, G_MaxPageH))
                        '--- Box内仕切り（天アキ、地アキ（下アキ）、左アキ、右アキ（段数、段間量））
                        '--- 天アキ
                    Case "BOX内の天アキ"
                        F_StoreNumIntoBoxLL(CA_BoxTopMargin, F_MinMaxL(w_Value, 0, w_Height))
                        '--- 地アキ
                    Case "BOX内の地アキ", "BOX内の下アキ"
                        F_StoreNumIntoBoxLL(CA_BoxBottomMargin, F_MinMaxL(w_Value, 0, w_Height))
                        '--- 左アキ
                    Case "BOX内の左アキ"
                        F_StoreNumIntoBoxLL(CA_BoxLeftMargin, F_MinMaxL(w_Value, 0, w_Width))
                        '--- 右アキ
                    Case "BOX内の右アキ"
                        F_StoreNumIntoBoxLL(CA_BoxRightMargin, F_MinMaxL(w_Value, 0, w_Width))
                        '--- 段数
                    Case "段数"
                        F_StoreNumIntoBoxLL(CA_BoxDanNum, F_MinMaxEVal(w_Value, 0, CA_BoxAkiOutRight))
                        '--- 段間量
                    Case "段間量"
                        F_StoreNumIntoBoxLL(CA_BoxDanVal, F_MinMaxL(w_Value, 0, w_Width))
                        '--- 組版モード名
                    Case "組版モード名"
                        G_BoxLayLine(CA_BoxKumiMode) = w_Value
                        '--- テキスト初期値
                    Case "テキスト初期値"
                        G_BoxLayLine(CA_BoxText) = w_Value
                        '--- 画像横位置
                    Case "横画像位置"
                        ' Image offsets use the same page-size bounds as the box's relative
                        ' position.
                        F_StoreNumIntoBoxLL(CA_BoxOffsetW, F_MinMaxL(w_Value, -2 * G_MaxPageW, 2 * G_MaxPageW))
                        '--- 画像縦位置
                    Case "縦画像位置"
                        F_StoreNumIntoBoxLL(CA_BoxOffsetH, F_MinMaxL(w_Value, -2 * G_MaxPageH, 2 * G_MaxPageH))
                        '--- 横比率
                    Case "横比率"
                        ' Both scale ratios go through F_MinMaxP with bounds 0.1 to 3000.
                        F_StoreNumIntoBoxLL(CA_BoxRateW, F_MinMaxP(w_Value, 0.1, 3000))
                        '--- 縦比率
                    Case "縦比率"
                        F_StoreNumIntoBoxLL(CA_BoxRateH, F_MinMaxP(w_Value, 0.1, 3000))
                        '--- 画像角度
                    Case "画像角度"
                        F_StoreNumIntoBoxLL(CA_BoxRotateImage, F_MinMaxEVal(w_Value, 0, 360))
                        '--- 横フィット状態
                    Case "横フィット状態"
                        F_StoreBool2G_BoxLayLine("横フィット状態", CA_BoxFitW, w_Value, w_EvResult)
                        '--- 縦フィット状態
                    Case "縦フィット状態"
                        F_StoreBool2G_BoxLayLine("縦フィット状態", CA_BoxFitH, w_Value, w_EvResult)
                        '--- 水平反転状態
                    Case "水平反転状態"
                        F_StoreBool2G_BoxLayLine("水平反転状態", CA_BoxFlipH, w_Value, w_EvResult)
                        '--- 垂直反転状態
                    Case "垂直反転状態"
                        F_StoreBool2G_BoxLayLine("垂直反転状態", CA_BoxFlipV, w_Value, w_EvResult)
                        '--- 画像センター配置状態
                    Case "画像センター配置"
                        F_StoreBool2G_BoxLayLine("画像センター配置", CA_BoxFitCenter, w_Value, w_EvResult)
                        '--- 画像横配置
                    Case "画像横配置"
                        '--- 文字指定、数値指定の一本化
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            w_Value = w_EvResult
                        End If
                        Select Case w_Value
                            Case "3", "右"
                                G_BoxLayLine(CA_BoxJustH) = 3
                            Case "2", "中央"
                                G_BoxLayLine(CA_BoxJustH) = 2
                            Case "1", "左"
                                G_BoxLayLine(CA_BoxJustH) = 1
                            Case Else
                                G_BoxLayLine(CA_BoxJustH) = 0
                        End Select
                        '--- 画像縦配置
                    Case "画像縦配置"
                        '--- 文字指定、数値指定の一本化
                        If IsNumeric(w_EvResult) And Not IsNothing(w_EvResult) Then  '--- 1.2.0.0 ひとまず整数化だけする
                            w_Value = w_EvResult
                        End If
                        Select Case w_Value
                            Case "3", "下"
                                G_BoxLayLine(CA_BoxJustV) = 3
                            Case "2", "中央"
                                G_BoxLayLine(CA_BoxJustV) = 2
                            Case "1", "上"
                                G_BoxLayLine(CA_BoxJustV) = 1
                            Case Else
                                G_BoxLayLine(CA_BoxJustV) = 0
                        End Select
                        '--- 縦横同比率調整
                    Case "縦横同比率調整"
                        F_StoreBool2G_BoxLayLine("縦横同比率調整", CA_BoxSameRate, w_Value, w_EvResult)
                        '--- 画像ファイル
                    Case "画像ファイル"
                        '--- 1.7.0.9 追加 最初が"で始まっていたら、最初の"を取り除く
                        If Left(w_Value, 1) = Chr(34) Then
                            w_Value = Right(w_Value, Len(w_Value) - 1)
                        End If
                        '--- 1.7.0.9 追加 最後が"で終わっていたら、最後の"を取り除く
                        If Right(w_Value, 1) = Chr(34) Then
                            w_Value = Left(w_Value, Len(w_Value) - 1)
                        End If
                        G_BoxLayLine(CA_BoxGazou) = w_Value
                        '--- 組版センター（左上位置指定）
                    Case "左上基準"
                        G_BoxLayLine(CA_BoxTopLeft) = w_Value
                End Select
            Next
        End If

        ' The return value is always True once execution gets here. Errors are reported through
        ' F_QuitIfError, not through the return value.
        F_Split_ParameterToBuffer = True

        F_QuitIfError("F_Split_ParameterToBuffer")  '-- エラー時は終了。
    End Function

End Module
