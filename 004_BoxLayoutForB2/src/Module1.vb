' Holds the state and index constants that Module1's procedures share: option flags, file paths,
' file-mode codes and fixed two-column tables of page, koma, box and page-range records. Each
' table's first index is chosen by a named CA_ constant. The array's upper bound equals that
' group's size constant, so adding a field means raising both. The declarations contain no logic,
' so any procedure of the module can read or change them, and counters such as G_BoxLayTbCnt and
' G_CurrPageNo keep their values between calls.
Partial Module Module1

    Public Const LAYOUT_EXTENSION = ".smd"

    ''' <summary>
    ''' Module-level fields declared without As are Object in VB, so these flags and paths hold a
    ''' boxed Boolean or String rather than a typed value.
    ''' </summary>
    Private G_visible = False
    Private G_alert = False
    Private G_overwrite = False
    Private G_keep_open = False
    Private G_doc_close = False
    Private G_b2_template = ""
    Private G_out_b2_doc = ""
    Private G_TagTextFile = ""
    Private G_param_file = ""
    Private G_CreateS_file = ""
    Private G_b2_section = ""
    Private G_log_file = ""
    Private G_return_value_file = ""
    Private G_Debug = False
    Private G_FileNo = 1

    ''' <summary>
    ''' These numbers match the Scripting runtime's OpenTextFile IOMode values, and -1 matches its
    ''' Unicode (TristateTrue) format argument.
    ''' </summary>
    Private Const ForReading = 1, ForWriting = 2, ForAppending = 8
    Private Const C_Unicode = -1
    Private G_Toji As String

    ''' <summary>
    ''' The doubled quotes make the stored text &lt;"LBox"&gt;, with the quotes kept inside the
    ''' angle brackets.
    ''' </summary>
    Private G_LBoxTag = "<""LBox"">"

    Dim G_Unit = 10000.0

    ''' <summary>
    ''' Bounds 11 and 3 equal CA_PgTSize and CA_KomTSize, so every CA_Pg* or CA_Kom* index fits the
    ''' first dimension. The As Object applies to both arrays.
    ''' </summary>
    Private G_PageInfo(11, 1), G_KomaInfo(3, 1) As Object
    Private G_KmL_X, G_KmL_Y, G_KmL_W, G_KmL_H As Object
    Private G_KmL_VW, G_KmL_VH As Object
    Private G_PgGridW, G_PgGridH, G_PgGridM, G_PgGridN As Object
    Private G_PgHanW, G_PgHanH As Object
    Const CA_PgStyleName = 0
    Const CA_PgHanX1 = 1
    Const CA_PgHanX2 = 2
    Const CA_PgHanY1 = 3
    Const CA_PgHanY2 = 4
    Const CA_PgHanW = 5
    Const CA_PgHanH = 6
    Const CA_PgGridW = 7
    Const CA_PgGridH = 8
    Const CA_PgGridM = 9
    Const CA_PgGridN = 10
    Const CA_PgLayDir = 11

    ''' <summary>
    ''' The size constants hold the last valid index, not a count, so CA_PgTSize equals CA_PgLayDir
    ''' and CA_KomTSize equals CA_KomH.
    ''' </summary>
    Const CA_PgTSize = 11
    Const CA_PgStyleNo = 0
    Const CA_KomName = 1
    Const CA_KomW = 2
    Const CA_KomH = 3
    Const CA_KomTSize = 3

    ' ********** BoxLayer記憶配列位置    *************
    Const CA_BoxPgTNo = 0
    Const CA_BoxKomaTNo = 1
    Const CA_FigType = 2
    Const CA_BoxName = 3
    Const CA_FigShape = 4
    Const CA_BoxOffX = 5
    Const CA_BoxOffY = 6
    Const CA_BoxWidth = 7
    Const CA_BoxHeight = 8
    Const CA_BoxLineID = 9
    Const CA_BoxLineColorID = 10
    Const CA_BoxLineColorShade = 11
    Const CA_BoxLineThick = 12
    Const CA_BoxPaintColor = 13
    Const CA_BoxPaintColorShade = 14
    Const CA_BoxAroundType = 15
    Const CA_BoxTurnType = 16
    ''' <summary>
    ''' Indices 17 to 53 have no named constant here but still fit inside the 0..66 box arrays.
    ''' </summary>
    Const CA_BoxChain = 54
    ' Codes F_StoreBoxInfo stores, the same numbers F_Split_ParameterToBuffer gives these keys.
    Const LC_FIG_RECT = 1, LC_FIG_CIRCLE = 2
    Const LC_TEXTFLOW_NOTHING = 0, LC_TEXTFLOW_RECT = 1, LC_TEXTFLOW_UNDER_UPPER = 2, LC_TEXTFLOW_WRAP = 3
    ''' <summary>
    ''' These side codes reuse the numbers 1 and 2 from the shape codes above, so a value means
    ''' nothing without knowing which field it came from.
    ''' </summary>
    Const LC_TEXTFLOW_LEFT = 1, LC_TEXTFLOW_RIGHT = 2
    ''' <summary>
    ''' Left and up share 1, and right and down share 3, so the axis decides what a position code
    ''' means.
    ''' </summary>
    Const LC_IMAGE_POSITION_UNDEFINED = 0, LC_IMAGE_POSITION_LEFT = 1, LC_IMAGE_POSITION_UP = 1
    Const LC_IMAGE_POSITION_CENTER = 2, LC_IMAGE_POSITION_RIGHT = 3, LC_IMAGE_POSITION_DOWN = 3
    Const CA_DocuAreaNo = 58
    Const CA_PageAreaNo = 59
    Const CA_BoxOutputFlag = 64
    Const CA_BoxFigName = 66

    Const CA_BoxTSize = 66

    Const C_Moj = 0
    Const C_Int = 1
    Const C_Lng = 2
    ' ********************* CKmL記憶配列位置      *****************************
    Const CA_KmL_MasterName = 0           ' マスター名
    Const CA_KmL_SectionName = 1           ' 節名
    Const CA_KmL_LayoutDir = 2           ' 枠組みの方向
    Const CA_KmL_PageNo = 3           ' ページ番号
    Const CA_KmL_X = 4
    Const CA_KmL_Y = 5
    Const CA_KmL_W = 6
    Const CA_KmL_H = 7
    Const CA_KmL_VW = 8
    Const CA_KmL_VH = 9
    Const CA_KmL_KomaName = 10
    Const CA_Kml_Align = 11
    Const CA_KmL_LF_Suu = 12
    Const CA_KmL_KaiPage = 13
    Const CA_KmL_UpLayout = 14
    Const CA_KmL_PgTNo = 15
    Const CA_KmL_Status = 16
    Const CA_KmL_Size = 16
    ''' <summary>
    ''' The bound 16 equals CA_KmL_Size, which is also the CA_KmL_Status index.
    ''' </summary>
    Private G_HonbunText, G_KomaLayTb(16, 1), G_KomaLayLine(16)
    Private G_KomaLayTbCnt = 0

    Const CA_BxD_BoxNameDefault = "$未定義Box名$"
    Const CA_BxD_HonbunNameDefault = ""

    Const C_Str = 0
    Const C_Num = 1
    Const C_Bol = 2
    Const C_Col = 3
    Const C_Rat = 4

    Private G_fso
    Private G_work_folder
    Private G_MsgExeObj As Object, G_ProcObj As Process, G_ExeMsgBox As Object
    Private G_Delete_QText, G_Delete_QBox, G_BoxTxtF, G_MainTxtF, G_WorkDatF, G_DebugVbsF, G_Debug_b2_doc
    Private G_BoxChain
    Private G_ShizenKaiPage
    Private G_WorkVbsF
    Private TaggedText

    Private G_K As String
    Private G_W As Integer
    Private G_H As Integer
    Private G_M As Integer
    Private G_N As Integer

    Private MySortRec()
    Private ParaF, ParaRec, ParaSection, ParaSectionParts(), ParaSectionBase
    Private GyouRemain
    Private RenumPageSuu
    Private StartPos, TmpPos1, TmpPos2, EndPos
    Private MyValue, MyNum, MyMin, MyMax


    ''' <summary>
    ''' Page numbering starts at 1, while the table counters below start at 0.
    ''' </summary>
    Private G_CurrPageNo As Integer = 1

    Private G_BoxLayTbCnt As Integer = 0


    Private G_PageInfoTblNo = 0
    Private G_KomaInfoTblNo = 0
    Private G_BoxInfoTblNo = 0

    ''' <summary>
    ''' The bound 66 is CA_BoxTSize, the same index as CA_BoxFigName. BoxTypeTb uses the same bound.
    ''' </summary>
    Private G_BoxInfo(66, 1), G_BoxLayTb(66, 1), G_BoxLayLine(66)


    Private BoxTypeTb(66)
    ''' <summary>
    ''' The bound 5 is CA_STblSize, matching the CA_MstName..CA_XE indices declared below.
    ''' </summary>
    Private G_PageInfoTbl(5, 1)
    Private G_b2_master = ""

    Private G_KisuuPageX = 0
    Private G_GusuuPageX = 0
    Private G_PageY = 0
    Private G_MaxPageH = 0
    Private G_MaxPageW = 0
    Private G_HonbunFlag = True

    Const CA_MstName = 0           ' マスター名
    Const CA_SecName = 1           ' 節名
    Const CA_YS = 2
    Const CA_YE = 3
    Const CA_XS = 4
    Const CA_XE = 5
    Const CA_STblSize = 5
    Private G_PrePageNum, G_PagePos, G_BoxOffX, G_BoxWidth
    Private G_LineNo = 0

End Module
