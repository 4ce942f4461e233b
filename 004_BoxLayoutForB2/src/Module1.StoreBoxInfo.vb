' Stores one named box parameter into the shared two-dimensional table G_BoxInfo: the first index
' picks the field through a CA_ constant, and the second picks the box record A_BoxInfoTblNo. Each
' call writes at most one cell and leaves the record's other cells untouched, so a caller fills a
' record by calling F_StoreBoxInfo once per key/value pair. Values are stored in one of three
' ways: as given, passed through a converter (F_ConvL, F_ConvP or F_DelWquot), or mapped from a
' code or word to an LC_ constant. The result is False only for a key it does not know, and
' runtime errors are left for F_QuitIfError to inspect.
Partial Module Module1


    '================================================================================
    'ID=7 Function F_StoreBoxInfoの代替関数
    '    Input:   A_ParaKey,A_ParaData,A_BoxInfoTblNo
    '         A_ParaKey :パラメータキー名
    '         A_ParaData:パラメータデータ値
    '         A_BoxInfoTblNo:処理対象のtblNo
    '    Output:  F_StoreBoxInfo:TRUE:OK    FALSE:NG
    '================================================================================
    Public Function F_StoreBoxInfo(A_ParaKey, A_ParaData, A_BoxInfoTblNo)

        '内部変数宣言
        On Error Resume Next
        ' Clearing here means any Err that F_QuitIfError sees at the end was raised inside this
        ' function, not left over from earlier code. Under Resume Next a failing assignment, such
        ' as an out-of-range A_BoxInfoTblNo, does not stop execution.
        Err.Clear() '各種エラーをクリアする。

        ' The default result is True, so a known key returns True even if its assignment raised an
        ' error. Only the Case Else branch turns the result to False.
        F_StoreBoxInfo = True

        ' A key matches only when it equals one of the listed strings. A key with extra spaces, or
        ' any other unlisted text, falls to Case Else and writes nothing.
        Select Case A_ParaKey
            Case "タイプ"
                G_BoxInfo(CA_FigType, A_BoxInfoTblNo) = A_ParaData
            Case "BOX名"
                G_BoxInfo(CA_BoxName, A_BoxInfoTblNo) = A_ParaData
            Case "FigID"
                G_BoxInfo(CA_BoxFigID, A_BoxInfoTblNo) = A_ParaData
            Case "FigName"
                G_BoxInfo(CA_BoxFigName, A_BoxInfoTblNo) = A_ParaData
            Case "形状種"
                ' The shape data accepts either the code "2" or any of several spellings of circle
                ' and ellipse. For example, "楕円" gives LC_FIG_CIRCLE.
                Select Case A_ParaData
                    Case "2", "円", "楕円", "円/楕円", "円／楕円", "円・楕円"
                        G_BoxInfo(CA_FigShape, A_BoxInfoTblNo) = LC_FIG_CIRCLE '円形BOX(楕円含む)
                    ' Every other value, including "1", "3" or an empty string, becomes
                    ' LC_FIG_RECT, so this field is always set to one of the two constants.
                    Case Else
                        G_BoxInfo(CA_FigShape, A_BoxInfoTblNo) = LC_FIG_RECT '四角BOX(角丸含む)
                End Select
            Case "相対位置横"
                ' Position, size, margin, radius, line thickness and text-size values all go
                ' through F_ConvL before storing, while shade and ratio values go through F_ConvP.
                G_BoxInfo(CA_BoxOffX, A_BoxInfoTblNo) = F_ConvL(A_ParaData)
            Case "相対位置縦"
                G_BoxInfo(CA_BoxOffY, A_BoxInfoTblNo) = F_ConvL(A_ParaData)
            ' The two aliases write the same cell. If both keys arrive for one record, the later
            ' call overwrites the earlier one.
            Case "幅", "BOX幅"
                G_BoxInfo(CA_BoxWidth, A_BoxInfoTblNo) = F_ConvL(A_ParaData)
            Case "高さ", "BOX高"
                G_BoxInfo(CA_BoxHeight, A_BoxInfoTblNo) = F_ConvL(A_ParaData)
            Case "罫線種名"
                G_BoxInfo(CA_BoxLineID, A_BoxInfoTblNo) = A_ParaData   '罫線種名
            Case "罫線カラー名"
                G_BoxInfo(CA_BoxLineColorID, A_BoxInfoTblNo) = A_ParaData  '罫線カラー名
            Case "罫線カラー濃度"
                G_BoxInfo(CA_BoxLineColorShade, A_BoxInfoTblNo) = F_ConvP(A_ParaData)   '罫線カラー濃度
            Case "罫線太さ"
                G_BoxInfo(CA_BoxLineThick, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '罫線太さ
            Case "塗潰しカラー名称"
                G_BoxInfo(CA_BoxPaintColor, A_BoxInfoTblNo) = A_ParaData  '塗潰しカラー名称
            Case "塗潰しカラー濃度"
                G_BoxInfo(CA_BoxPaintColorShade, A_BoxInfoTblNo) = F_ConvP(A_ParaData)   '塗潰しカラー濃度
            Case "回り込み種類"
                ' Both the numeric code and the word are accepted, so "3" and "外周" store the same
                ' constant LC_TEXTFLOW_WRAP.
                Select Case A_ParaData
                    Case "3", "外周"
                        G_BoxInfo(CA_BoxAroundType, A_BoxInfoTblNo) = LC_TEXTFLOW_WRAP    '1:外周 ⇒ 3:外周へ変更
                    Case "2", "上下"
                        G_BoxInfo(CA_BoxAroundType, A_BoxInfoTblNo) = LC_TEXTFLOW_UNDER_UPPER  '2:上下 ⇒ そのまま
                    Case "1", "四角"
                        G_BoxInfo(CA_BoxAroundType, A_BoxInfoTblNo) = LC_TEXTFLOW_RECT   '4:四角 ⇒ 1:四角へ変更
                    ' Unlisted input, such as "0", "無し" or empty text, stores LC_TEXTFLOW_NOTHING
                    ' rather than leaving the cell unchanged.
                    Case Else
                        G_BoxInfo(CA_BoxAroundType, A_BoxInfoTblNo) = LC_TEXTFLOW_NOTHING         '0:無し ⇒ そのまま
                End Select
            Case "折り返し種類"
                ' This follows the same code-or-word pattern as the wrap type: "2" or "右側" gives
                ' right, "1" or "左側" gives left, and anything else gives LC_TEXTFLOW_NOTHING.
                Select Case A_ParaData
                    Case "2", "右側"
                        G_BoxInfo(CA_BoxTurnType, A_BoxInfoTblNo) = LC_TEXTFLOW_RIGHT       '2:右側
                    Case "1", "左側"
                        G_BoxInfo(CA_BoxTurnType, A_BoxInfoTblNo) = LC_TEXTFLOW_LEFT       '1:左側
                    Case Else
                        G_BoxInfo(CA_BoxTurnType, A_BoxInfoTblNo) = LC_TEXTFLOW_NOTHING       '0:無し
                End Select

            Case "外周上アキ"
                G_BoxInfo(CA_BoxAkiOutTop, A_BoxInfoTblNo) = F_ConvL(A_ParaData)      '外周上アキ
            Case "外周下アキ"
                G_BoxInfo(CA_BoxAkiOutBottom, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '外周下アキ
            Case "外周左アキ"
                G_BoxInfo(CA_BoxAkiOutLeft, A_BoxInfoTblNo) = F_ConvL(A_ParaData)     '外周左アキ
            Case "外周右アキ"
                G_BoxInfo(CA_BoxAkiOutRight, A_BoxInfoTblNo) = F_ConvL(A_ParaData)    '外周右アキ
            Case "左上角丸半径"
                G_BoxInfo(CA_BoxTopLeftR, A_BoxInfoTblNo) = F_ConvL(A_ParaData)       '左上角丸半径
            Case "右上角丸半径"
                G_BoxInfo(CA_BoxTopRightR, A_BoxInfoTblNo) = F_ConvL(A_ParaData)      '右上角丸半径
            Case "右下角丸半径"
                G_BoxInfo(CA_BoxBottomRightR, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '右下角丸半径
            Case "左下角丸半径"
                G_BoxInfo(CA_BoxBottomLeftR, A_BoxInfoTblNo) = F_ConvL(A_ParaData)    '左下角丸半径
            Case "回転角度"
                ' The rotation angle is stored as given, with no F_ConvL or F_ConvP step, unlike
                ' the length values around it.
                G_BoxInfo(CA_BoxFigRotate, A_BoxInfoTblNo) = A_ParaData    '回転角度
            Case "書体名"
                G_BoxInfo(CA_BoxFontName, A_BoxInfoTblNo) = A_ParaData
            Case "文字幅"
                G_BoxInfo(CA_BoxSizeW, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '書体横長
            Case "文字高"
                G_BoxInfo(CA_BoxSizeH, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '書体縦長
            Case "組方向"
                G_BoxInfo(CA_BoxCompDir, A_BoxInfoTblNo) = A_ParaData   '組方向
            Case "行送り量"
                G_BoxInfo(CA_BoxLineVal, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '行送り量
            Case "BOX内の天アキ"
                G_BoxInfo(CA_BoxTopMargin, A_BoxInfoTblNo) = F_ConvL(A_ParaData)        '天
            ' "BOX内の下アキ" is an alias for "BOX内の地アキ", and both set the bottom margin cell.
            Case "BOX内の地アキ", "BOX内の下アキ"
                G_BoxInfo(CA_BoxBottomMargin, A_BoxInfoTblNo) = F_ConvL(A_ParaData)     '地
            Case "BOX内の左アキ"
                G_BoxInfo(CA_BoxLeftMargin, A_BoxInfoTblNo) = F_ConvL(A_ParaData)       '左
            Case "BOX内の右アキ"
                G_BoxInfo(CA_BoxRightMargin, A_BoxInfoTblNo) = F_ConvL(A_ParaData)      '右
            Case "段数"
                G_BoxInfo(CA_BoxDanNum, A_BoxInfoTblNo) = A_ParaData
            Case "段間量"
                G_BoxInfo(CA_BoxDanVal, A_BoxInfoTblNo) = F_ConvL(A_ParaData)   '段間量
            Case "組版モード名"
                G_BoxInfo(CA_BoxKumiMode, A_BoxInfoTblNo) = A_ParaData   '組版モード名
            Case "テキスト初期値"
                G_BoxInfo(CA_BoxText, A_BoxInfoTblNo) = A_ParaData
            Case "横画像位置"
                G_BoxInfo(CA_BoxOffsetW, A_BoxInfoTblNo) = F_ConvL(A_ParaData)    '横画像位置
            Case "縦画像位置"
                G_BoxInfo(CA_BoxOffsetH, A_BoxInfoTblNo) = F_ConvL(A_ParaData)    '縦画像位置
            Case "横比率"
                G_BoxInfo(CA_BoxRateW, A_BoxInfoTblNo) = F_ConvP(A_ParaData)    '横比率
            Case "縦比率"
                G_BoxInfo(CA_BoxRateH, A_BoxInfoTblNo) = F_ConvP(A_ParaData)    '縦比率
            Case "画像角度"
                G_BoxInfo(CA_BoxRotateImage, A_BoxInfoTblNo) = A_ParaData    '角度
            Case "横フィット状態"
                G_BoxInfo(CA_BoxFitW, A_BoxInfoTblNo) = A_ParaData    '横フィット状態
            Case "縦フィット状態"
                G_BoxInfo(CA_BoxFitH, A_BoxInfoTblNo) = A_ParaData    '縦フィット状態
            Case "水平反転状態"
                G_BoxInfo(CA_BoxFlipH, A_BoxInfoTblNo) = A_ParaData   '水平反転状態
            Case "垂直反転状態"
                G_BoxInfo(CA_BoxFlipV, A_BoxInfoTblNo) = A_ParaData   '垂直反転状態
            Case "画像センター配置"
                G_BoxInfo(CA_BoxFitCenter, A_BoxInfoTblNo) = A_ParaData   '画像センター配置
            Case "画像横配置"
                ' Horizontal image alignment uses the code order 1 = left, 2 = center, 3 = right.
                ' Any other value stores LC_IMAGE_POSITION_UNDEFINED.
                Select Case A_ParaData
                    Case "3", "右"
                        G_BoxInfo(CA_BoxJustH, A_BoxInfoTblNo) = LC_IMAGE_POSITION_RIGHT    '右　⇒　数値化
                    Case "2", "中央"
                        G_BoxInfo(CA_BoxJustH, A_BoxInfoTblNo) = LC_IMAGE_POSITION_CENTER   '中央　⇒　数値化
                    Case "1", "左"
                        G_BoxInfo(CA_BoxJustH, A_BoxInfoTblNo) = LC_IMAGE_POSITION_LEFT    '左　⇒　数値化
                    Case Else
                        G_BoxInfo(CA_BoxJustH, A_BoxInfoTblNo) = LC_IMAGE_POSITION_UNDEFINED    'その他、無し　⇒　数値化
                End Select
            ' Vertical alignment uses the same code numbers, where 1 = top and 3 = bottom, and
            ' shares LC_IMAGE_POSITION_CENTER with the horizontal case. For example, "2" and "中央"
            ' give the same constant in both fields.
            Case "画像縦配置"
                Select Case A_ParaData
                    Case "3", "下"
                        G_BoxInfo(CA_BoxJustV, A_BoxInfoTblNo) = LC_IMAGE_POSITION_DOWN    '下　⇒　数値化
                    Case "2", "中央"
                        G_BoxInfo(CA_BoxJustV, A_BoxInfoTblNo) = LC_IMAGE_POSITION_CENTER    '中央　⇒　数値化
                    Case "1", "上"
                        G_BoxInfo(CA_BoxJustV, A_BoxInfoTblNo) = LC_IMAGE_POSITION_UP    '上　⇒　数値化
                    Case Else
                        G_BoxInfo(CA_BoxJustV, A_BoxInfoTblNo) = LC_IMAGE_POSITION_UNDEFINED    'その他、無し　⇒　数値化
                End Select
            Case "縦横同比率調整"
                G_BoxInfo(CA_BoxSameRate, A_BoxInfoTblNo) = A_ParaData  '縦横同比率調整
            Case "画像ファイル"
                ' The image file value is the only one passed through F_DelWquot before storing.
                ' Every other text value is kept exactly as received.
                G_BoxInfo(CA_BoxGazou, A_BoxInfoTblNo) = F_DelWquot(A_ParaData)  '画像ファイル
            Case "左上基準"
                G_BoxInfo(CA_BoxTopLeft, A_BoxInfoTblNo) = A_ParaData
            Case Else
                ' An unknown key changes only the return value. It does not set Err, so the
                ' F_QuitIfError call below is not triggered by it.
                F_StoreBoxInfo = False
        End Select

        ' This runs on every path, and the function name is passed in. Any error that Resume Next
        ' skipped in the chosen branch is handled there instead of being lost.
        Call F_QuitIfError("F_StoreBoxInfo")

    End Function

End Module
