Option Strict Off
Option Explicit On

Partial Module Module1

    '------------------------------------------------------------------------------------------------------------------------------------------------    共有変数
#Region " ●共通変数 "
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ☆属性値計算（＋記入チェック、エラーメッセージ出力） "

    '属性値計算（＋記入チェック、エラーメッセージ出力）
    '　計算結果が指定された範囲外の場合はエラーメッセージ出し、範囲内に収めてから復帰
    Function F_MinMaxEVal(A_Value, A_Min, A_Max) As Object
        ' Runs with errors suppressed. Any error from the conversions below stays in Err for
        ' F_QuitIfError at the end, except an evaluation error, which is cleared once reported.
        On Error Resume Next
        Err.Clear()

        Dim LW_Val As String
        Dim LW_Result
        '
        LW_Val = A_Value
        '
        If IsDBNull(LW_Val) Then
            LW_Val = 0
        ElseIf IsNothing(LW_Val) Then
            LW_Val = 0
        ElseIf IsNumeric(LW_Val) Then
            LW_Val = LW_Val + 0
        ElseIf LW_Val = "" Then
            LW_Val = 0
        Else
            LW_Val = myEval(LW_Val)

            ' An unusable expression result is pushed to the nearest bound, or becomes 0 if it is
            ' between them.
            If Not IsNumeric(LW_Val) Or IsNothing(LW_Val) Or Err.Number > 0 Then
                If A_Min > LW_Val Then
                    LW_Val = A_Min
                ElseIf A_Max < LW_Val Then
                    LW_Val = A_Max
                Else
                    LW_Val = 0
                End If
                ' エラーメッセージ
                If G_LineNo > 0 Then
                    F_Alert("属性値に無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf & G_TagTextFile & vbCrLf & "行番号=" & _
                    G_LineNo & "、属性値=" & A_Value & vbCrLf & "テキスト=" & TaggedText)
                End If
                Err.Clear()
            End If
        End If
        '
        If LW_Val < A_Min Or LW_Val > A_Max Then
            If G_LineNo > 0 Then
                F_Alert("この属性値は「" & A_Min & "～" & A_Max & "」の間で指定してください。" & vbCrLf & vbCrLf & _
                        G_TagTextFile & vbCrLf & "行番号=" & G_LineNo & "、属性値=" & A_Value & vbCrLf & "テキスト=" & TaggedText)
            End If
            If A_Min > LW_Val Then
                LW_Val = A_Min
            ElseIf A_Max < LW_Val Then
                LW_Val = A_Max
            Else
                LW_Val = 0
            End If
        End If
        '
        If LW_Val = 0 Then
            LW_Result = 0
        Else
            LW_Result = LW_Val
        End If
        '
        F_QuitIfError("F_MinMaxEVal")
        F_MinMaxEVal = LW_Result
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ●コマ組みテーブルへサーチ中行を格納 "

    '     Individual Komagumi Koumoku table
    '     No	      Koumk Name
    '     1        コマ種別		        critical	                            e.g.	枠
    '     2		   オプション		    entryadr=(User’s entry line no)	    e.g.	前コマと同じ　平行
    '				                        daihyo=on/off
    '				                        $N	
    '							    色N                     　　　　    e.g.	色7
    '							    枠=上下左右
    '							    op1=文字列							    e.g.	di=3
    '							    op2=文字列									ka=3
    '							    op3=文字列
    '							    op4=文字列
    '							    op5=文字列
    '				                        text="text"
    '     3		   開始丁	            critical                                e.g.	1
    '     4		   開始コマ            critical                                e.g.	M
    '     5		   終了コマ                    		                        e.g.	M
    '     6        コマ高さ                	                                e.g.	｢3zw｣,｢3r｣,｢20mm｣ in case of directly setting 「printable document size」
    '							            	                                e.g.	50%,73%     else, in case of cutting “Printable document size” 
    '     7        コマ幅                	                                e.g.	
    '     8		   天枠	                本 or difault　									
    '     9		   小口枠       		中 or smallest thickness if -ve							
    '     10       地枠                                                        		
    '     11       内部構造		        difault    様(デフォルト) or 格子, 段組, 袋           e.g.    格子　or  43（格子の場合の1列の個数）
    '     12       幅		                difault	                                e.g.    4段　or  4,4,3,3,5,5（段組の場合各段の幅の配列）
    ' Add 12-1     断基底位置	            difault (中心)  or 「最上段」「最下段」         e.g.
    ' Add 12-2     段位置	             difault (中心)	or 0, a0, b0（パーセンテージ指定）      e.g.
    ' Add 12-3     段方向	            difault (左)	or 左/右, 右/左                        e.g.
    '     13       行方向      		    difault	右下 or 下右/左下/下左/右上/上右/左上/上左/右中/中右  e.g.	対角の頂点位置
    ' Add 13-1     格子方向	            difault (右)	or 右/左, 下(上)/右, 下(上)/左         e.g.
    ' Add 13-2     基底位置              difault (中)    or 4隅冪頂点位置                       e.g.
    ' Add 13-3     段方向	            difault (右)	or 右/左, 右/上, 右/下                 e.g
    ' Add 13-4     段基底位置	        difault (中)    or 「左上」「左下」「右上」「右下」    e.g.
    ' Add 13-5     段位置	             difault (中)	or 0, a0, b0（パーセンテージ指定）      e.g.
    '     14       コマ移動              difault (許可)	or 検索禁止
    'Add 14-1		 前移動                difault (有)	or 無し                            
    'Add 14-2		 後移動                difault (無し)	or 有り                            
    ' Add 14-3     後移動後検索禁止       difault (無し)	or 有り

    Function F_StoreKomaLay(A_ItemNo) As Object
        ' Moves one item of the line being read into the table column for the current panel
        ' (G_KomaLayTbCnt).
        On Error Resume Next
        Err.Clear()
        '
        If IsDBNull(G_KomaLayLine(A_ItemNo)) Then
        ElseIf IsNothing(G_KomaLayLine(A_ItemNo)) Then
        ElseIf IsNumeric(G_KomaLayLine(A_ItemNo)) Then
            '属性値を格納
            G_KomaLayTb(A_ItemNo, G_KomaLayTbCnt) = G_KomaLayLine(A_ItemNo)
            ' The line slot is emptied after copying so the same value is not stored again for a
            ' later panel.
            G_KomaLayLine(A_ItemNo) = ""
        ElseIf G_KomaLayLine(A_ItemNo) <> "" Then
            '属性値を格納
            G_KomaLayTb(A_ItemNo, G_KomaLayTbCnt) = G_KomaLayLine(A_ItemNo)
            G_KomaLayLine(A_ItemNo) = ""
        End If
        '
        F_StoreKomaLay = True
        F_QuitIfError("F_StoreKomaLay")
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ●ボックス組みテーブルデフォルト名設定 "

    '各コマの最上位レイヤーに初期値では同じテキスト枠名が入っている。これを同じコマの枠名に書き換える

    Function F_SetBoxLayDflName(A_BoxLayTbCnt, A_KomaNo, A_BoxName) As Object
        On Error Resume Next
        Err.Clear()
        Dim L_Row, L_Col

        ' Row 0 of G_BoxInfo is never matched. If several rows match, the last one wins. If none
        ' match, the G_BoxLayTb column keeps its old values.
        For L_Row = 1 To UBound(G_BoxInfo, 2)
            '各コマの最上位レイヤーのテキスト枠
            If G_BoxInfo(CA_BoxName, L_Row) = A_BoxName Then
                '同じコマ
                If G_BoxInfo(CA_BoxKomaTNo, L_Row) = A_KomaNo Then
                    ' Every column of the matching row is copied, so G_BoxLayTb must have at least
                    ' as many rows as G_BoxInfo has columns.
                    For L_Col = 0 To UBound(G_BoxInfo, 1)
                        G_BoxLayTb(L_Col, A_BoxLayTbCnt) = G_BoxInfo(L_Col, L_Row)
                    Next
                End If
            End If
        Next
        F_SetBoxLayDflName = True
        F_QuitIfError("F_SetBoxLayDflName")
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ●仮決定コマページをリナンバーする "

    '未決定コマの先頭コマ以降で上昇と同ページ、下降と同丁の仮決定コマ、仮決定コマのページナンバーをアップ
    'アップしたコマの枚数を関数の値として返す

    Function F_RenumPageNo(A_AddPage, A_KomaLayTbCnt) As Object
        On Error Resume Next
        Err.Clear()
        Dim L_Num
        Dim L_i

        L_Num = 0
        '直前コマ以降で仮決定コマのページをアップ
        For L_i = A_KomaLayTbCnt To UBound(G_KomaLayTb, 2)
            '仮決定コマで数字開始ページ
            If G_KomaLayTb(CA_KmL_Status, L_i) <> "$位置確定済み$" And IsNumeric(G_KomaLayTb(CA_KmL_PageNo, L_i)) Then
                '数字開始ページナンバーをアップ
                G_KomaLayTb(CA_KmL_PageNo, L_i) = (G_KomaLayTb(CA_KmL_PageNo, L_i) + A_AddPage)
                L_Num = L_Num + 1
            End If
        Next
        F_RenumPageNo = L_Num
        F_QuitIfError("F_RenumPageNo")
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ●現在のページ番号を更新して関数の値として返す "

    Function F_UpdateCurrPageNo(A_KaiPage, A_CurPage) As Object
        On Error Resume Next
        Err.Clear()
        Dim L_2Page
        Dim L_Page

        ' Parity of the absolute page, counting the front-matter pages, so that odd and even refer
        ' to the printed sheet.
        L_2Page = (A_CurPage + G_PrePageNum) Mod 2
        ' An unrecognised page-break value gives page 1.
        L_Page = 1
        '改頁属性値による現在ページの設定
        If A_KaiPage = "改頁" Then
            L_Page = A_CurPage + 1
        ElseIf A_KaiPage = "次頁" Then
            L_Page = A_CurPage + 1
        ElseIf A_KaiPage = "前頁" Then
            L_Page = A_CurPage - 1
            ' Moving back never goes below page 1.
            If L_Page <= 0 Then
                L_Page = 1
            End If
        ElseIf A_KaiPage = "改丁" Then
            ' Always lands on the next page after the current one for which page + G_PrePageNum is
            ' odd. With G_PrePageNum = 0, current 3 gives 5 and current 4 gives 5.
            L_Page = A_CurPage + L_2Page + 1
        ElseIf A_KaiPage = "見開き起こし" Then
            'つづり方向による現在ページの設定
            '***大量生成のエラーチェック用にHard_Codeした
            If G_Toji = "右綴じ" Then
                L_Page = A_CurPage + L_2Page + 1
            Else
                ' For other binding, this lands on the next page for which page + G_PrePageNum is
                ' even. With G_PrePageNum = 0, current 3 gives 4 and current 4 gives 6.
                L_Page = A_CurPage - L_2Page + 2
            End If
        End If
        F_UpdateCurrPageNo = L_Page
        F_QuitIfError("F_UpdateCurrPageNo")
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region " ●コマを配置するエリア(縦組の場合の行、横組の場合の段)がページ内に在るかチェックする "

    ''' <summary>
    ''' A page counts as occupied only if a fixed entry with the same start page has a move setting
    ''' other than "許可". The scan includes A_KmL_i itself. There is no error trap, so an index out
    ''' of range raises.
    ''' </summary>
    Function F_EmptyPage(A_KmL_i) As Object
        Dim L_Page
        Dim L_y As Integer

        L_Page = G_KomaLayTb(CA_KmL_PageNo, A_KmL_i)

        F_EmptyPage = True

        For L_y = 0 To UBound(G_KomaLayTb, 2)
            If G_KomaLayTb(CA_KmL_PageNo, L_y) = L_Page And G_KomaLayTb(CA_KmL_Status, L_y) = "$位置確定済み$" And G_KomaLayTb(CA_KmL_UpLayout, L_y) <> "許可" Then
                F_EmptyPage = False
                Exit Function
            End If
        Next
    End Function
#End Region
    '---------------------------------------------------------------------------------------------------------------------------------------------
#Region "● 対象コマ番号に対応する空白領域のX,Y座標を求める "

    Function F_FindSpace(A_KomaLayTbCnt, A_BaseX, A_BaseY) As Object
        On Error Resume Next
        Err.Clear()

        '       1        コマ種別		        critical	                            e.g.	枠
        '       2		   オプション		    entryadr=(User’s entry line no)	    e.g.	前コマと同じ　平行
        '				                        daihyo=on/off
        '				                        $N	
        '							    色N                     　　　　    e.g.	色7
        '							    枠=上下左右
        '							    op1=文字列							    e.g.	di=3
        '							    op2=文字列									ka=3
        '							    op3=文字列
        '							    op4=文字列
        '							    op5=文字列
        '				                        text="text"
        '       3		   開始丁	            critical                                e.g.	1
        '       4		   開始コマ            critical                                e.g.	M
        '       5		   終了コマ                    		                        e.g.	M
        '       6        コマ高さ                	                                e.g.	｢3zw｣,｢3r｣,｢20mm｣ in case of directly setting 「printable document size」
        '							        	                                    e.g.	50%,73%     else, in case of cutting “Printable document size” 
        '       7        コマ幅                	                                e.g.	
        '       8		   天枠	                本 or difault									
        '       9		   小口枠       		中 or smallest thickness if -ve							
        '       10       地枠                                                        		
        '       11       内部構造		        difault    様(デフォルト) or 格子, 段組, 袋           e.g.    格子　or  43（格子の場合の1列の個数）
        '       12       幅		                difault	                                e.g.    4段　or  4,4,3,3,5,5（段組の場合各段の幅の配列）
        ' Add 12-1     断基底位置	            difault (中心)  or 「最上段」「最下段」         e.g.
        ' Add 12-2     段位置	             difault (中心)	or 0, a0, b0（パーセンテージ指定）      e.g.
        ' Add 12-3     段方向	            difault (左)	or 左/右, 右/左                        e.g.
        '       13       行方向      		    difault	右下 or 下右/左下/下左/右上/上右/左上/上左/右中/中右  e.g.	対角の頂点位置
        ' Add 13-1     格子方向	            difault (右)	or 右/左, 下(上)/右, 下(上)/左         e.g.
        ' Add 13-2     基底位置              difault (中)    or 4隅冪頂点位置                       e.g.
        ' Add 13-3     段方向	            difault (右)	or 右/左, 右/上, 右/下                 e.g
        ' Add 13-4     段基底位置	        difault (中)    or 「左上」「左下」「右上」「右下」    e.g.
        ' Add 13-5     段位置	             difault (中)	or 0, a0, b0（パーセンテージ指定）      e.g.
        '   14       コマ移動      difault (許可)	or 検索禁止
        '   14-1	 前移動       difault (有)	or 無し	
        '   14-2		後移動      difault (無し)	or 有り	
        '   14-3     後移動後検索禁止 	difault (無し)	or 有り
        ' 15	ページ	            difault (自動)	or 丁番号
        ' 16    位置確定済(上書き表示用)

        On Error Resume Next

        Dim L_X0, L_Y0                        ' コマ開始位置
        Dim L_Xn, L_Yn                        ' 汎用座標（ポイント）, コマ開始位置
        Dim L_CurXn As Integer                ' 現在位置（ポイント）
        Dim L_Hit_i, L_GrNo                   ' 格子マス目番号, 内部構造
        Dim L_PgWn, L_PgHn
        Dim L_GridWn, L_GridHn, L_CellCntXn, L_CellCntYn, L_CellCnt
        Dim L_Page
        Dim L_pn, L_kwn, L_khn

        Dim L_All_X(3) As Integer
        ' All four elements set to -1 is the "no space" result. Callers test element 2 > 0 to see
        ' whether space was found.
        L_All_X(0) = -1
        L_All_X(1) = -1
        L_All_X(2) = -1
        L_All_X(3) = -1

        Dim L_Space As New ArrayList(L_All_X)

        L_CurXn = 0
        L_Page = G_KomaLayTb(CA_KmL_PgTNo, A_KomaLayTbCnt)

        SetTmpArrayNo4TateGumi(A_KomaLayTbCnt)

        ' G_PgHanW, G_PgHanH, G_PgGridW and G_PgGridH are row indices into G_PageInfo, and the
        ' page comes from column 15.
        L_PgWn = G_PageInfo(G_PgHanW, L_Page)
        L_PgHn = G_PageInfo(G_PgHanH, L_Page)
        L_GridWn = G_PageInfo(G_PgGridW, L_Page)
        L_GridHn = G_PageInfo(G_PgGridH, L_Page)
        ' Cell counts are rounded to the nearest whole cell. For example, a width of 200 with a
        ' grid of 20 gives 10 cells across.
        L_CellCntXn = Fix(L_PgWn / L_GridWn + 0.5)
        L_CellCntYn = Fix(L_PgHn / L_GridHn + 0.5)
        L_CellCnt = L_CellCntXn * L_CellCntYn
        L_pn = G_KomaLayTb(CA_KmL_PageNo, A_KomaLayTbCnt)
        L_kwn = G_KomaLayTb(G_KmL_W, A_KomaLayTbCnt)
        L_khn = G_KomaLayTb(G_KmL_H, A_KomaLayTbCnt)
        '-----------------------------------------------------------------
        'マス目からの距離によりコマのX座標を求める
        L_GrNo = G_KomaLayTb(CA_Kml_Align, A_KomaLayTbCnt)
        ' 11       内部構造		        difault    様(デフォルト) or 格子, 段組, 袋           
        If L_GrNo = "格子" Then
            '格子マス目
            L_Hit_i = Fix(A_BaseY / L_GridHn) * L_CellCntXn + Fix(A_BaseX / L_GridWn)
            F_QuitIfError("Calculation「GridNo」in the F_FindSpace")
            '始点がページ分割数を超えていたら
            If L_Hit_i >= L_CellCnt Then
                F_FindSpace = L_Space
                Exit Function
            ElseIf L_Hit_i < 0 Then
                ' A negative index is only logged, and the search still runs from it.
                F_LogOut("Error of Calculation. GridNo=（" & L_Hit_i & "）")
            End If
            ' Cells are tried left to right, then row by row, until the lower-right search reports
            ' space.
            Do
                L_X0 = (L_Hit_i Mod L_CellCntXn) * L_GridWn
                L_Y0 = (Int(L_Hit_i / L_CellCntXn)) * L_GridHn
                F_QuitIfError("Calculation「y0」in the F_FindSpace")
                L_Space = F_FindSpaceLowerRight(L_X0, L_Y0, L_kwn, L_khn, L_pn, L_PgWn, L_PgHn)
                If L_Space(2) > 0 Then Exit Do
                L_Hit_i = L_Hit_i + 1
                If L_Hit_i >= L_CellCnt Then
                    Exit Do
                Else
                    Continue Do
                End If
            Loop
        Else
            L_Xn = A_BaseX
            L_Yn = A_BaseY
            Do
                L_Space = F_FindSpaceLowerRight(L_Xn, L_Yn, L_kwn, L_khn, L_pn, L_PgWn, L_PgHn)
                If L_Space(2) > 0 Then Exit Do
                '座標を更新
                L_Xn = F_FindNextX(L_Xn, L_Yn, (L_Yn + L_khn), L_pn)
                ' No space on the same y line.
                If L_Xn < 0 Then
                    L_Xn = 0
                    L_CurXn = 0
                    ' y = row change.
                    L_Yn = (L_Yn + L_GridHn)
                    If L_Yn > L_PgHn Then
                        ' finished searching on the page.
                        Exit Do
                    End If
                    '96-09-10 同じ位置に置けない場合の不具合対応
                ElseIf L_Xn = L_CurXn Then
                    F_LogOut("Calculation「x0=" & L_Xn & ", y0=" & L_Yn & ", pn=" & L_pn & "」in the F_FindSpace")
                    Exit Do
                Else
                    L_CurXn = L_Xn
                    Continue Do
                End If
            Loop
        End If
        '
        F_FindSpace = L_Space
        Exit Function
    End Function
#End Region

End Module
