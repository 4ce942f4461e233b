' Holds the row positions of the figure settings array and the text shown to the user at startup
' and before closing documents. F_SetArrayNumber gives each AN_ variable its position in order
' from 0 and writes each item's Japanese label into column 0 of G_FigureArray, so it has to run
' before any AN_ variable is used as an index. S_MsgStartUp_Quit shows the two accepted
' command-line forms, logs the dialog title and then calls F_Quit. F_GetName cuts a value out of a
' switch argument. F_close_OKCancel asks whether every open MC-Smart document may be closed.
Imports Microsoft.Win32
Imports System.Security.Cryptography


Partial Module Module1

    '========================================================================================================
    '   フィギュア設定配列の項目位置
    '========================================================================================================
    ''' <summary>
    ''' The numbers in these comments are assigned only when F_SetArrayNumber runs. Until then each
    ''' of these untyped variables is Nothing, so F_SetArrayNumber must be called before any of them
    ''' is used as an index.
    ''' </summary>
    Dim AN_KomaID               '1 コマ名
    Dim AN_BoxID                '2 BOX名
    Dim AN_Text                 '3 テキスト初期値
    Dim AN_Gazou                '4 画像ファイル
    Dim AN_FigType              '5 タイプ
    Dim AN_FigShape             '6 形状種
    Dim AN_FigID                '7 オブジェクトID
    Dim AN_FigName              '8 オブジェクト名
    Dim AN_LineID               '9 罫線種名
    Dim AN_LineColorID          '10 罫線カラー名
    Dim AN_LineColorShade       '11 罫線カラー濃度
    Dim AN_LineThick            '12 罫線太さ
    Dim AN_PaintColor           '13 塗潰しカラー名称
    Dim AN_PaintColorShade      '14 塗潰しカラー濃度
    Dim AN_AroundType           '15 回り込み種類
    Dim AN_TurnType             '16 折り返し種類
    Dim AN_Top                  '17 上座標
    Dim AN_Bottom               '18 下座標
    Dim AN_Left                 '19 見開き左座標
    Dim AN_Right                '20 見開き右座標
    Dim AN_Left2                '21 ページ左座標
    Dim AN_Right2               '22 ページ右座標
    ''' <summary>
    ''' Items 23 to 28 repeat the six coordinates of items 17 to 22 as they were before rotation.
    ''' The ※ names beside them are kept as written.
    ''' </summary>
    Dim AN_TopNoRotate          '23 回転前の上座標        ※m_dTop
    Dim AN_BottomNoRotate       '24 回転前の下座標        ※m_dBottom
    Dim AN_LeftNoRotate         '25 回転前の見開き左座標  ※m_dLeft
    Dim AN_RightNoRotate        '26 回転前の見開き右座標  ※m_dRight
    Dim AN_Left2NoRotate        '27 回転前のページ左座標  ※m_dLeft2
    Dim AN_Right2NoRotate       '28 回転前のページ右座標  ※m_dRight2
    Dim AN_AkiOutTop            '29 外周上アキ
    Dim AN_AkiOutBottom         '30 外周下アキ
    Dim AN_AkiOutLeft           '31 外周左アキ
    Dim AN_AkiOutRight          '32 外周右アキ
    Dim AN_FigRotate            '33 回転角度
    Dim AN_IsNotPrint           '34 印刷未許可
    Dim AN_IsBackBody           '35 本文より背面／前面の状態
    Dim AN_TopLeftR             '36 左上角丸半径
    Dim AN_TopRightR            '37 右上角丸半径
    Dim AN_BottomRightR         '38 右下角丸半径
    Dim AN_BottomLeftR          '39 左下角丸半径
    Dim AN_ArrowType            '40 先端矢印オブジェクト
    Dim AN_FontName             '41 書体名
    Dim AN_CompDir              '42 組方向
    Dim AN_SizeH                '43 文字高
    Dim AN_SizeW                '44 文字幅
    Dim AN_LineVal              '45 行送り量
    Dim AN_TopMargin            '46 BOX内の天アキ
    Dim AN_BottomMargin         '47 BOX内の地アキ
    Dim AN_LeftMargin           '48 BOX内の左アキ
    Dim AN_RightMargin          '49 BOX内の右アキ
    Dim AN_DanNum               '50 段数
    Dim AN_DanVal               '51 段間量
    Dim AN_IsDanKeisen          '52 段間罫チェック状態
    Dim AN_KumiMode             '53 組版モード名
    Dim AN_IsTextOverflow       '54 テキストのエリアオーバー状態
    Dim AN_Jikan                '55 字間
    Dim AN_MojiSlant            '56 文字斜体角度
    Dim AN_MojiColor            '57 文字カラー名
    Dim AN_MojiColorShade       '58 文字カラー濃度
    Dim AN_DanKeisen            '59 段間罫オブジェクト
    Dim AN_MojiDecorate         '60 文字修飾オブジェクト
    Dim AN_OffsetW              '61 横画像位置
    Dim AN_OffsetH              '62 縦画像位置
    Dim AN_RateW                '63 横比率
    Dim AN_RateH                '64 縦比率
    Dim AN_Rotate               '65 画像角度(旧)
    Dim AN_RotateImage          '66 画像角度
    Dim AN_FitW                 '67 横フィット状態
    Dim AN_FitH                 '68 縦フィット状態
    Dim AN_FlipH                '69 水平反転状態
    Dim AN_FlipV                '70 垂直反転状態
    Dim AN_ImportImageFilePath  '71 画像ファイルのフルパス
    Dim AN_SameRateFit          '72 縦横同比率調整


    '========================================================================================================
    '   フィギュア設定配列の項目位置の設定
    '========================================================================================================
    Public Function F_SetArrayNumber()
        ' B is an untyped running counter. Each block adds one to it and stores the result in the
        ' next AN_ variable, so an item's position depends only on where its block sits in this
        ' sequence.
        Dim B      '一時作業変数

        '配列位置用項目番号
        '------------------
        B = -1                   '一時作業変数

        ' Trace: -1 + 1 = 0 for AN_PageNo, then 1 for AN_KomaID and 2 for AN_BoxID. Each later
        ' block goes up by one in the same way.
        B = B + 1
        AN_PageNo = B            '0 頁番号

        B = B + 1
        AN_KomaID = B            '1 コマ名

        B = B + 1
        AN_BoxID = B             '2 BOX名

        B = B + 1
        AN_Text = B              '3 テキスト

        B = B + 1
        AN_Gazou = B             '4 画像ファイル名

        B = B + 1
        AN_FigType = B           '5 形状の種類

        B = B + 1
        AN_FigShape = B          '6 形状種

        B = B + 1
        AN_FigID = B             '7 オブジェクトID

        B = B + 1
        AN_FigName = B           '8 オブジェクト名

        B = B + 1
        AN_LineID = B            '9 罫線種名

        B = B + 1
        AN_LineColorID = B       '10 罫線カラー

        B = B + 1
        AN_LineColorShade = B    '11 罫線カラー濃度

        B = B + 1
        AN_LineThick = B         '12 罫線太さ

        B = B + 1
        AN_PaintColor = B        '13 塗潰しカラー

        B = B + 1
        AN_PaintColorShade = B   '14 塗潰しカラー濃度

        B = B + 1
        AN_AroundType = B        '15 回り込み種類

        B = B + 1
        AN_TurnType = B          '16 折り返し種類

        B = B + 1
        AN_Top = B               '17 上座標

        B = B + 1
        AN_Bottom = B            '18 下座標

        B = B + 1
        AN_Left = B              '19 見開き左座標

        B = B + 1
        AN_Right = B             '20 見開き右座標

        B = B + 1
        AN_Left2 = B             '21 ページ左座標

        B = B + 1
        AN_Right2 = B            '22 ページ右座標

        B = B + 1
        AN_TopNoRotate = B       '23 回転前の上座標        ※m_dTop

        B = B + 1
        AN_BottomNoRotate = B    '24 回転前の下座標        ※m_dBottom

        B = B + 1
        AN_LeftNoRotate = B      '25 回転前の見開き左座標  ※m_dLeft

        B = B + 1
        AN_RightNoRotate = B     '26 回転前の見開き右座標  ※m_dRight

        B = B + 1
        AN_Left2NoRotate = B     '27 回転前のページ左座標  ※m_dLeft2

        B = B + 1
        AN_Right2NoRotate = B    '28 回転前のページ右座標  ※m_dRight2

        B = B + 1
        AN_AkiOutTop = B         '29 外周上アキ

        B = B + 1
        AN_AkiOutBottom = B      '30 外周下アキ

        B = B + 1
        AN_AkiOutLeft = B        '31 外周左アキ

        B = B + 1
        AN_AkiOutRight = B       '32 外周右アキ

        B = B + 1
        AN_FigRotate = B         '33 回転角度

        B = B + 1
        AN_IsNotPrint = B        '34 印刷未許可

        B = B + 1
        AN_IsBackBody = B        '35 本文より背面／前面の状態

        B = B + 1
        AN_TopLeftR = B          '36 左上角丸半径

        B = B + 1
        AN_TopRightR = B         '37 右上角丸半径

        B = B + 1
        AN_BottomRightR = B      '38 右下角丸半径

        B = B + 1
        AN_BottomLeftR = B       '39 左下角丸半径

        B = B + 1
        AN_ArrowType = B         '40 先端矢印オブジェクト

        B = B + 1
        AN_FontName = B          '41 書体名

        B = B + 1
        AN_CompDir = B           '42 組方向

        B = B + 1
        AN_SizeH = B             '43 文字高

        B = B + 1
        AN_SizeW = B             '44 文字幅

        B = B + 1
        AN_LineVal = B           '45 行送り量

        B = B + 1
        AN_TopMargin = B         '46 BOX内の天アキ

        B = B + 1
        AN_BottomMargin = B      '47 BOX内の地アキ

        B = B + 1
        AN_LeftMargin = B        '48 BOX内の左アキ

        B = B + 1
        AN_RightMargin = B       '49 BOX内の右アキ

        B = B + 1
        AN_DanNum = B            '50 段数

        B = B + 1
        AN_DanVal = B            '51 段間量

        B = B + 1
        AN_IsDanKeisen = B       '52 段間罫チェック状態

        B = B + 1
        AN_KumiMode = B          '53 組版モード名

        B = B + 1
        AN_IsTextOverflow = B    '54 テキストのエリアオーバー状態

        B = B + 1
        AN_Jikan = B             '55 字間

        B = B + 1
        AN_MojiSlant = B         '56 文字斜体角度

        B = B + 1
        AN_MojiColor = B         '57 文字カラー名

        B = B + 1
        AN_MojiColorShade = B    '58 文字カラー濃度

        B = B + 1
        AN_DanKeisen = B         '59 段間罫オブジェクト

        B = B + 1
        AN_MojiDecorate = B      '60 文字修飾オブジェクト

        B = B + 1
        AN_OffsetW = B           '61 横画像位置

        B = B + 1
        AN_OffsetH = B           '62 縦画像位置

        B = B + 1
        AN_RateW = B             '63 横比率

        B = B + 1
        AN_RateH = B             '64 縦比率

        B = B + 1
        ' AN_Rotate (old image angle) and AN_RotateImage are separate rows, 65 and 66. Each keeps
        ' its own position even though both describe an image angle.
        AN_Rotate = B            '65 画像角度(旧)

        B = B + 1
        AN_RotateImage = B       '66 画像角度

        B = B + 1
        AN_FitW = B              '67 横フィット状態

        B = B + 1
        AN_FitH = B              '68 縦フィット状態

        B = B + 1
        AN_FlipH = B             '69 水平反転状態

        B = B + 1
        AN_FlipV = B             '70 垂直反転状態

        B = B + 1
        AN_ImportImageFilePath = B  '71 画像ファイルのフルパス

        B = B + 1
        ' After this last increment B is 72, so the rows run from 0 to 72, which is 73 items in
        ' all.
        AN_SameRateFit = B          '72 縦横同比率調整

        '---------------------------
        'フィギュア設定保存用項目名
        '---------------------------
        G_FigureArray(AN_PageNo, 0) = "頁番号"
        G_FigureArray(AN_KomaID, 0) = "コマ名"
        G_FigureArray(AN_BoxID, 0) = "BOX名"
        G_FigureArray(AN_Text, 0) = "テキスト初期値"
        G_FigureArray(AN_Gazou, 0) = "画像ファイル"
        G_FigureArray(AN_FigType, 0) = "タイプ"
        G_FigureArray(AN_FigShape, 0) = "形状種"
        G_FigureArray(AN_FigID, 0) = "オブジェクトID"
        G_FigureArray(AN_FigName, 0) = "オブジェクト名"
        G_FigureArray(AN_LineID, 0) = "罫線種名"
        G_FigureArray(AN_LineColorID, 0) = "罫線カラー名"
        G_FigureArray(AN_LineColorShade, 0) = "罫線カラー濃度"
        G_FigureArray(AN_LineThick, 0) = "罫線太さ"
        G_FigureArray(AN_PaintColor, 0) = "塗潰しカラー名称"
        G_FigureArray(AN_PaintColorShade, 0) = "塗潰しカラー濃度"
        G_FigureArray(AN_AroundType, 0) = "回り込み種類"
        G_FigureArray(AN_TurnType, 0) = "折り返し種類"
        G_FigureArray(AN_Top, 0) = "上座標"
        G_FigureArray(AN_Bottom, 0) = "下座標"
        G_FigureArray(AN_Left, 0) = "見開き左座標"
        G_FigureArray(AN_Right, 0) = "見開き右座標"
        G_FigureArray(AN_Left2, 0) = "ページ左座標"
        G_FigureArray(AN_Right2, 0) = "ページ右座標"
        G_FigureArray(AN_TopNoRotate, 0) = "回転前の上座標"
        G_FigureArray(AN_BottomNoRotate, 0) = "回転前の下座標"
        G_FigureArray(AN_LeftNoRotate, 0) = "回転前の見開き左座標"
        G_FigureArray(AN_RightNoRotate, 0) = "回転前の見開き右座標"
        G_FigureArray(AN_Left2NoRotate, 0) = "回転前のページ左座標"
        G_FigureArray(AN_Right2NoRotate, 0) = "回転前のページ右座標"
        G_FigureArray(AN_AkiOutTop, 0) = "外周上アキ"
        G_FigureArray(AN_AkiOutBottom, 0) = "外周下アキ"
        G_FigureArray(AN_AkiOutLeft, 0) = "外周左アキ"
        G_FigureArray(AN_AkiOutRight, 0) = "外周右アキ"
        G_FigureArray(AN_FigRotate, 0) = "回転角度"
        G_FigureArray(AN_IsNotPrint, 0) = "印刷未許可"
        G_FigureArray(AN_IsBackBody, 0) = "本文より背面／前面の状態"
        G_FigureArray(AN_TopLeftR, 0) = "左上角丸半径"
        G_FigureArray(AN_TopRightR, 0) = "右上角丸半径"
        G_FigureArray(AN_BottomRightR, 0) = "右下角丸半径"
        G_FigureArray(AN_BottomLeftR, 0) = "左下角丸半径"
        G_FigureArray(AN_ArrowType, 0) = "先端矢印オブジェクト"
        G_FigureArray(AN_FontName, 0) = "書体名"
        G_FigureArray(AN_CompDir, 0) = "組方向"
        G_FigureArray(AN_SizeH, 0) = "文字高"
        G_FigureArray(AN_SizeW, 0) = "文字幅"
        G_FigureArray(AN_LineVal, 0) = "行送り量"
        G_FigureArray(AN_TopMargin, 0) = "BOX内の天アキ"
        G_FigureArray(AN_BottomMargin, 0) = "BOX内の地アキ"
        G_FigureArray(AN_LeftMargin, 0) = "BOX内の左アキ"
        G_FigureArray(AN_RightMargin, 0) = "BOX内の右アキ"
        G_FigureArray(AN_DanNum, 0) = "段数"
        G_FigureArray(AN_DanVal, 0) = "段間量"
        G_FigureArray(AN_IsDanKeisen, 0) = "段間罫チェック状態"
        G_FigureArray(AN_KumiMode, 0) = "組版モード名"
        G_FigureArray(AN_IsTextOverflow, 0) = "テキストのエリアオーバー状態"
        G_FigureArray(AN_Jikan, 0) = "字間"
        G_FigureArray(AN_MojiSlant, 0) = "文字斜体角度"
        G_FigureArray(AN_MojiColor, 0) = "文字カラー名"
        G_FigureArray(AN_MojiColorShade, 0) = "文字カラー濃度"
        G_FigureArray(AN_DanKeisen, 0) = "段間罫オブジェクト"
        G_FigureArray(AN_MojiDecorate, 0) = "文字修飾オブジェクト"
        G_FigureArray(AN_OffsetW, 0) = "横画像位置"
        G_FigureArray(AN_OffsetH, 0) = "縦画像位置"
        G_FigureArray(AN_RateW, 0) = "横比率"
        G_FigureArray(AN_RateH, 0) = "縦比率"
        G_FigureArray(AN_Rotate, 0) = "画像角度(旧)"
        G_FigureArray(AN_RotateImage, 0) = "画像角度"
        G_FigureArray(AN_FitW, 0) = "横フィット状態"
        G_FigureArray(AN_FitH, 0) = "縦フィット状態"
        G_FigureArray(AN_FlipH, 0) = "水平反転状態"
        G_FigureArray(AN_FlipV, 0) = "垂直反転状態"
        G_FigureArray(AN_ImportImageFilePath, 0) = "画像ファイルのフルパス"
        G_FigureArray(AN_SameRateFit, 0) = "縦横同比率調整"

        '中身は文字列なので表記変更不可

        F_SetArrayNumber = B


    End Function


    '========================================================================================================
    '   スタートアップメッセージ表示
    '========================================================================================================
    Public Sub S_MsgStartUp_Quit()
        ' All three locals are untyped. Wans receives the dialog result but nothing in this
        ' routine reads it.
        Dim Wstr, Wtitle, Wans

        ' The text explains that the tool builds placement parameters from a frame definition
        ' file. It then lists two start forms: one takes an .smd file with the optional /i:
        ' switch, the other takes a CreateScript.ini with the optional /c: switch. Both share the
        ' /s, /o, /l, /closeAll, /stayB2 and /u options.
        Wtitle = "MC-Smart用Box_Layoutソフト起動エラー"
        Wstr = "このソフトはコマ定義文書ファイルからコマ配置用パラメータを生成します。" & vbCrLf
        Wstr = Wstr & vbCrLf
        Wstr = Wstr & "下記のいずれかの形式で起動してください。(ファイル名はフルパス指定)" & vbCrLf
        Wstr = Wstr & vbCrLf
        Wstr = Wstr & "1) make_lbox_para.vbe [/i:]コマ定義.smd [/s:セクション名] [/o:コマ配置パラメータ.bxp] [/l:log] [/closeAll] [/stayB2] [/u:(star｜mm｜cm｜p｜jp｜i｜q)]" & vbCrLf
        Wstr = Wstr & vbCrLf
        Wstr = Wstr & "2) make_lbox_para.vbe [/c:]CreateScript.ini [/s:セクション名] [/o:コマ配置パラメータ.bxp] [/l:log] [/closeAll] [/stayB2] [/u:(star｜mm｜cm｜p｜jp｜i｜q)]" & vbCrLf

        ' Order matters here. The OK-only dialog is shown first, then only the title (not the full
        ' text) goes to the log, and F_Quit is called last with 101.
        Wans = F_MsgBox(Wstr, vbOKOnly, Wtitle)
        F_LogOut(Wtitle)

        F_Quit(101)
    End Sub


    '========================================================================================================
    '   "名前"を返す
    '========================================================================================================
    Public Function F_GetName(Wquot_name)

        ' Wstr1 is a single double-quote character, the one character the checks below compare
        ' against.
        Dim Wstr1 As Object = """"  '"
        Dim Wstr2 As Object = """"""    '""

        Dim Wname As Object, Wtemp As String


        ' Mid from position 3 drops the first two characters, such as the "/s" of a switch. Trace:
        ' "/s:Main" gives ":Main" here.
        Wtemp = Mid(Wquot_name, 3)

        Wname = Wtemp                                             '初期値

        ' Quotes are stripped only when they are both the first and the last character of Wtemp
        ' after the two-character cut. For "/s:"Main"", Wtemp begins with a colon, so this test
        ' fails and the quotes stay in the result. A Wtemp that is a single quote character gives
        ' a length of -1, which Mid rejects with an exception.
        If Left(Wtemp, 1) = Wstr1 And Right(Wtemp, 1) = Wstr1 Then
            Wname = Mid(Wtemp, 2, Len(Wtemp) - 2)

        Else
            Wname = Wtemp
        End If

        ' The leading colon is removed only after the quote check and only once. So ":Main"
        ' becomes "Main", and an empty Wtemp passes through as an empty result.
        If Left(Wname, 1) = ":" Then
            Wname = Mid(Wname, 2)
        End If

        F_GetName = Wname

    End Function

    '========================================================================================================
    '   ＭC-Smart文書を全て閉じるかの確認
    '========================================================================================================
    Public Function F_close_OKCancel()
        ' The dialog offers OK (close everything) or Cancel (stop the MC-Smart control without
        ' closing).
        Dim Wstr, Wtitle, Wans

        Wtitle = "MBP:MC-SmartコントロールVBS　確認メッセージ"
        Wstr = "現在開かれているMC-Smart文書を全て閉じます。"
        Wstr = Wstr & vbCrLf
        Wstr = Wstr & "ＯＫ：全て閉じます。" & vbCrLf
        Wstr = Wstr & "キャンセル：閉じずに、MBPによるMC-Smartコントロールを中止します。" & vbCrLf

        ' This function closes nothing itself. It returns F_MsgBox's answer unchanged, and the
        ' caller must compare it against the OK and Cancel results to decide what to do.
        Wans = F_MsgBox(Wstr, vbOKCancel, Wtitle)

        F_close_OKCancel = Wans
    End Function

End Module
