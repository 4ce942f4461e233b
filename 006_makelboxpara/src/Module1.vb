' Declares module-wide constants and untyped globals that the rest of the partial module reads and
' fills: the layout extension, file-mode codes, Koma field indexes, page and document settings,
' and label tables.
Partial Module Module1

    Public Const LAYOUT_EXTENSION = ".smd"

    Public Const G_BXP_Ver As String = "2.200812251720"

    Const ForReading = 1, ForWriting = 2, ForAppending = 8
    Const C_Unicode = -1

    Dim AN_PageNo As Object

    ''' <summary>
    ''' These select a row in G_KomaAreaArray. KomaPDir and KomaFld both equal 6, so KomaFld is the
    ''' last field index.
    ''' </summary>
    Const KomaID = 0
    Const KomaX0 = 1
    Const KomaY0 = 2
    Const KomaW = 3
    Const KomaH = 4
    Const KomaP = 5
    Const KomaPDir = 6

    Const KomaFld = 6

    ''' <summary>
    ''' Dim (6, 1) gives 7 by 2 slots, so a field after KomaPDir needs KomaFld raised.
    ''' </summary>
    Dim G_KomaAreaArray(KomaFld, 1)
    Dim G_FigureArray(C_Item_suu, 1)
    Dim G_LastFigure(C_Item_suu, 1)

    Dim G_GridKoma,
        G_Modify,
        G_visible,
        G_overwrite,
        G_keep_open,
        G_doc_close,
        G_stay_b2,
        G_in_b2_file,
        G_section,
        G_unit,
        G_ExeFolder,
        G_ExeGetB2Ver,
        G_B2DocVer,
        G_B2ExeVer,
        G_work_folder As Object

    Dim G_CS_DirectType,
        G_CS_StartPosX,
        G_CS_StartPosY,
        G_CS_SpaceW,
        G_CS_SpaceH,
        G_CS_MaxLineID,
        G_CS_BaseNo,
        G_BaseFolder As Object

    Dim G_appMCB2,
    G_B2Doc,
    G_PageH,
    G_PageW,
    G_Pages_suu,
    G_Toji,
    G_Origin,
    G_CompDir,
    G_FontName,
    G_HanmenH,
    G_HanmenW,
    G_HanmenX,
    G_HanmenY,
    G_HanmenXe,
    G_HanmenYe As Object

    Dim G_OutSection As Object = ""
    ''' <summary>
    ''' Each label is found by its code's position, so the order matters.
    ''' </summary>
    Dim V_FigType() As String = { _
        "0", "1テキスト", "2画像", "3図形"}

    Dim V_FigShape() As String = { _
        "0グループ", "1直線", "2矩形", "3楕円", "4曲線"}

    Dim V_AroundType() As String = { _
        "なし", "四角", "上下", "外周"}

    Dim V_TurnType() As String = { _
        "両側", "左側", "右側"}

    ''' <summary>
    ''' Field indexes for a file record.
    ''' </summary>
    Const C_FileName = 0
    Const C_CreatedDate = 1
    Const C_FileSize = 2
    Const C_Ver = 3

End Module
