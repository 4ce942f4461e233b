' Finds free rectangles and neighbour positions for boxes ("koma") on a page, spreads spare width
' across a row, and marks provisional positions as fixed. All of it reads and writes the shared
' two-dimensional table G_KomaLayTb, with the field in the first index and the row in the second.
' X, Y, W and H are read through column variables that SetTmpArrayNo4TateGumi swaps for vertical
' layouts, so it must run before the others for the box being placed. Rows become obstacles for
' the space search only after F_FixKomaPos turns "$均等用暫定位置$" into "$位置確定済み$".
Option Explicit On
Option Strict Off
Imports VB = Microsoft.VisualBasic

Partial Module Module1

    Function F_FindSpaceLowerRight(A_X, A_Y, A_W, A_H, A_PageNo, A_PageW, A_PageH)
        ' Clears any pending error, then sends later errors to ErrorFlow, which reports the
        ' function name through F_QuitIfError and falls out with whatever return value was set.
        On Error Resume Next
        Err.Clear()
        On Error GoTo ErrorFlow

		' L_MinX and L_BottomLine stay fixed as the free area's top-left corner. L_MaxX and L_MaxY
		' start at the page size and only shrink as blocking boxes are found.
		Dim L_Result, L_MinX, L_BottomLine, L_PageNo, L_Xe, L_YE, L_MaxX, L_MaxY
		L_MinX = A_X
		L_BottomLine = A_Y
		L_Xe = L_MinX + A_W
		L_YE = L_BottomLine + A_H
		L_PageNo = A_PageNo
		L_MaxX = A_PageW
		L_MaxY = A_PageH
		' 横の矩形原稿を置いたスペースがページに収まるか
		If L_Xe <= A_PageW  And  L_YE <= A_PageH Then
			L_Result = "OK"
		Else
			L_Result = "NG"
		End If
		Dim L_TmpY, L_TmpYE, L_TmpX, L_TmpXE
		If L_Result = "OK" Then
			' X座標がL_X<= X座標<=L_Xeの範囲にある、また、以下の範囲に有るコマの有無を探す
			For Ztb_Cnt As Integer = 0 To UBound(G_KomaLayTb, 2)
				' Only fixed boxes on the same page that are not marked "許可" count as obstacles.
				If G_KomaLayTb(CA_KmL_PageNo, Ztb_Cnt) = L_PageNo  And  G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$位置確定済み$"  And  G_KomaLayTb(CA_KmL_UpLayout, Ztb_Cnt) <> "許可" Then
					L_TmpX = G_KomaLayTb(G_KmL_X, Ztb_Cnt)
					L_TmpY = G_KomaLayTb(G_KmL_Y, Ztb_Cnt)
					L_TmpXE = L_TmpX + G_KomaLayTb(G_KmL_W, Ztb_Cnt)
					L_TmpYE = L_TmpY + G_KomaLayTb(G_KmL_H, Ztb_Cnt)
					' True when the box's vertical span overlaps the band A_Y..L_YE: shared start
					' or end, either band edge strictly inside the box, or the box strictly inside
					' the band. Spans that only touch at an edge do not overlap.
					If (                                                     _
					L_TmpY = A_Y  Or  L_TmpYE = L_YE  Or                     _
					(L_TmpY < A_Y  And  A_Y < L_TmpYE)  Or                   _
					(L_TmpY < L_YE  And  L_YE < L_TmpYE)  Or                 _
					(A_Y < L_TmpY  And  L_TmpYE < L_YE)                      _
					) Then
						' A box starting at or right of the requested right edge narrows the free
						' width to its X. A box ending left of or at L_MinX is ignored. Anything
						' else overlaps the requested rectangle and fails the search at once.
						If L_Xe <= L_TmpX Then
							If L_TmpX <= L_MaxX Then
								L_MaxX = L_TmpX
								L_Result = "OK"
							End If
						ElseIf L_MinX < L_TmpXE Then
							L_Result = "NG"
							Exit For
						End If
					End If
				End If
			Next
		End If
		If L_Result = "OK" Then
			For Ztb_Cnt As Integer = 0 To UBound(G_KomaLayTb, 2)
				If G_KomaLayTb(CA_KmL_PageNo, Ztb_Cnt) = L_PageNo  And  G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$位置確定済み$"  And  G_KomaLayTb(CA_KmL_UpLayout, Ztb_Cnt) <> "許可" Then
					L_TmpX = G_KomaLayTb(G_KmL_X, Ztb_Cnt)
					L_TmpY = G_KomaLayTb(G_KmL_Y, Ztb_Cnt)
					L_TmpXE = L_TmpX + G_KomaLayTb(G_KmL_W, Ztb_Cnt)
					L_TmpYE = L_TmpY + G_KomaLayTb(G_KmL_H, Ztb_Cnt)
					' Y座標が原稿位置と重なりのある物について、高さが重ならない最初のコマのY座標を求める
					If (                                                      _
					(L_MinX <= L_TmpX  And  L_TmpX <= L_MaxX)  Or             _
					(L_MinX <= L_TmpXE  And  L_TmpXE <= L_MaxX)               _
					) Then
						If L_YE <= L_TmpY Then
							If L_TmpY < L_MaxY Then
								L_MaxY = L_TmpY
							End If
						End If
					End If
				End If
			Next
		End If
		' 余白が見つかった: 格納 or 無し
		If L_Result = "OK" Then
			' Example: A_X=10, A_Y=0, W=20, H=30 on a 100x100 page. A fixed box at X=50, Y=10 sets
			' L_MaxX=50. One at X=15, Y=40 sets L_MaxY=40. The result is {10, 0, 40, 40}.
			F_FindSpaceLowerRight = New ArrayList(New Integer() {L_MinX, L_BottomLine, L_MaxX - L_MinX, L_MaxY - L_BottomLine})
		Else
			' {-1,-1,-1,-1} means no space: the box leaves the page or overlaps a fixed box.
			F_FindSpaceLowerRight = New ArrayList(New Integer() {-1, -1, -1, -1})
		End If
		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("F_FindSpaceLowerRight")
		GoTo ExitFunction

ExitFunction:
	End Function  ' F_FindSpaceLowerRight
	' ---------------------------------------------------------------------------------------------------------------------------------
	' | 《関数説明》指定のYの範囲で指定のXより右で一番近くにある有効コマを探す
	' |   <<<< 引数 >>>> 
	' |             : A_X        : (i/ ) : 指定座標X
	' |             : A_YS       : (i/ ) : 判定指定座標Y-開始
	' |             : A_YE       : (i/ ) : 判定指定座標Y-終了
	' |             : A_PageNo   : (i/ ) : 指定ページNo.
	' |   <<<< 戻値 >>>>
	' |             : F_FindNextX: (i/ ) : 検出X座標
	' ---------------------------------------------------------------------------------------------------------------------------------
	Function F_FindNextX(A_X, A_YS, A_YE, A_PageNo)
		On Error Resume Next
		Err.Clear()
		On Error GoTo ErrorFlow

		' L_Result holds the smallest qualifying left edge, with -1 meaning none yet. L_NextX
		' holds that box's right edge.
		Dim L_TmpX, L_Result As Integer
		L_Result = 0
		Dim L_ZCnt As Object, L_NextX As Integer
		L_NextX = 0
		L_Result = -1
		Dim L_XS, L_XE, L_YS, L_YE
		' The scan starts at row 1, so row 0 of the table is never examined.
		For L_ZCnt = 1 To UBound(G_KomaLayTb, 2)
			L_XS = G_KomaLayTb(G_KmL_X, L_ZCnt)
			L_XE = L_XS + G_KomaLayTb(G_KmL_W, L_ZCnt)
			L_YS = G_KomaLayTb(G_KmL_Y, L_ZCnt)
			L_YE = L_YS + G_KomaLayTb(G_KmL_H, L_ZCnt)
			' Non-numeric or missing coordinates become -1 so the comparisons below still run.
			If IsNumeric(L_XS) = False Or IsNothing(L_XS) Then L_XS = -1
			If IsNumeric(L_XE) = False Or IsNothing(L_XE) Then L_XE = -1
			If IsNumeric(L_YS) = False Or IsNothing(L_YS) Then L_YS = -1
			If IsNumeric(L_YE) = False Or IsNothing(L_YE) Then L_YE = -1
			' Unlike the space search, any box with positive width counts here, whatever its
			' status.
			If G_KomaLayTb(CA_KmL_PageNo, L_ZCnt) = A_PageNo  And  G_KomaLayTb(G_KmL_W, L_ZCnt) > 0  And  G_KomaLayTb(CA_KmL_UpLayout, L_ZCnt) <> "許可" Then
				If (                                                     _
				L_YS = A_YS  Or  A_YE = L_YE  Or                         _
				(L_YS < A_YS  And  A_YS < L_YE)  Or                      _
				(L_YS < A_YE  And  A_YE < L_YE)  Or                      _
				(A_YS < L_YS  And  L_YE < A_YE)                          _
				) Then
					' Among vertically overlapping boxes that start at or right of A_X, keeps the
					' leftmost. Example: boxes at X=40 (W=10) and X=25 (W=5) with A_X=20 give 30,
					' the right edge of the X=25 box.
					If A_X <= L_XS Then
						If L_Result = -1 Or L_XS < L_Result Then
							L_Result = L_XS
							L_NextX = L_Result + G_KomaLayTb(G_KmL_W, L_ZCnt)
						End If
					End If
				End If
			End If
		Next
		If L_Result = -1 Then
			F_FindNextX = -1
		Else
			F_FindNextX = L_NextX
		End If
		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("F_FindNextX")
		GoTo ExitFunction

ExitFunction:
	End Function
	' ---------------------------------------------------------------------------------------------------------------------------------
	' | 《関数説明》SetTmpArrayNo4TateGumiで、縦組の場合、枠外配置用一次的暫定配列の縦横キメラのゆがみを調整し直す
	' |   <<<< 引数 >>>> 
	' |             : A_KomaLayTbCnt          : (i/ ) : コマレイアウト情報テーブル
	' ---------------------------------------------------------------------------------------------------------------------------------
	Function SetTmpArrayNo4TateGumi(A_KomaLayTbCnt)
		On Error Resume Next
		Err.Clear()
		On Error GoTo ErrorFlow

		' In vertical layouts the X/Y, W/H, VW/VH, grid N/M and page width/height column numbers
		' are swapped. Every function that reads G_KmL_X and the others then works in rotated
		' coordinates with the same code.
		Select Case G_KomaLayTb(CA_KmL_LayoutDir, A_KomaLayTbCnt)		'「縦組中」～「左下から縦組」
		Case "縦",  "左縦",  "右上から縦組",  "左上から縦組",  "右下から縦組",  "左下から縦組"
			G_PgHanH = 5
			G_PgHanW = 6
			G_PgGridH = 7
			G_PgGridW = 8
			G_PgGridN = 9
			G_PgGridM = 10
			G_KmL_Y = 4
			G_KmL_X = 5
			G_KmL_W = 7
			G_KmL_H = 6
			G_KmL_VW = 9
			G_KmL_VH = 8
			G_BoxOffX = 6
			G_BoxWidth = 8
		Case Else		'「横組中」～「左下から横組」
			G_PgHanW = 5
			G_PgHanH = 6
			G_PgGridW = 7
			G_PgGridH = 8
			G_PgGridM = 9
			G_PgGridN = 10
			G_KmL_X = 4
			G_KmL_Y = 5
			G_KmL_H = 7
			G_KmL_W = 6
			G_KmL_VH = 9
			G_KmL_VW = 8
			G_BoxOffX = 5
			G_BoxWidth = 7
		End Select
		SetTmpArrayNo4TateGumi = True
		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("SetTmpArrayNo4TateGumi")
		GoTo ExitFunction

ExitFunction:
	End Function  ' SetTmpArrayNo4TateGumi
	' ---------------------------------------------------------------------------------------------------------------------------------
	' | 《関数説明》均等幅調整（内部関数）
	' |   <<<< 引数 >>>> 
	' |             :　A_Remainder       : 余分なサイズ
	' |             :　A_Y				: Yセットポイント
	' |   <<<< 戻値 >>>>
	' |             : F_KomaJust         : 調整に関与したコマの数
	' ---------------------------------------------------------------------------------------------------------------------------------
	Function F_KomaJust(A_Remainder, A_Y)
		' No handler is set afterwards, so errors here continue at the next statement and
		' ErrorFlow is not reached.
		On Error Resume Next
		Err.Clear()

		Dim L_GridHosei ' グリッドに収めるための補正サイズ
		Dim L_Space ' コマの間隔
		Dim L_Ext ' 均等以外の取るべきサイズ
		Dim L_Result ' 関数の戻り値
		Dim L_Cnt ' 走査用カウンタ
		Dim L_XPos ' Ｘセット用ワーク変数
		Dim L_KingWidth '	均等枠内移動後の幅用ワーク
		Dim L_Keisuu, L_Width, Ztb_Cnt
		On Error Resume Next 

		L_Result = 0
		L_Ext = 0
		L_Space = 0
		L_KingWidth = 0

		' 関数の戻り値（調整に寄与したコマの数をセット）
		For Ztb_Cnt = 0 To UBound(G_KomaLayTb, 2)
			' Rows in the same line are the provisional boxes whose Y equals A_Y. L_Result counts
			' them, and L_Space totals the positive VW of those boxes.
			If G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$均等用暫定位置$"  And  G_KomaLayTb(G_KmL_Y, Ztb_Cnt) = A_Y Then
				L_Result = L_Result + 1

				L_KingWidth = CLng(G_KomaLayTb(G_KmL_VW, Ztb_Cnt))
				If 0 < L_KingWidth Then
					' 均等コマがある行についてのコマの数をカウント
					L_Ext = L_Ext + 1
					' 均等以外の取るべき幅のトータルを計算
					L_Space = L_Space + L_KingWidth
				End If

			End If
		Next Ztb_Cnt

		' L_KingWidth holds the VW of the last matching row, so that box's share is removed from
		' L_Space and L_Ext.
		If 0 < L_KingWidth Then
			L_Space = L_Space - L_KingWidth
			L_Ext = L_Ext - 1
		End If

		' 補正サイズを均等と非均等に分離する
		If L_Space = 0 Then
			L_Gridhosei = 0					'非均等の補正サイズ
			If L_Result <= 1 Then
				L_Keisuu = 0				'均等の補正サイズ
			Else
				L_Keisuu = A_Remainder / (L_Result - 1)		'均等枠の拡幅サイズ。最大でグリッドサイズの１段上になるような係数
			End If
		Else
			If A_Remainder <= L_Space Then
				L_Gridhosei = A_Remainder / L_Space			'為、上記同様
				L_Keisuu = 0
				F_QuitIfError("Calculation「Keisuu」in the F_KomaJust")
			Else
				L_Gridhosei = 1
				L_Keisuu = (A_Remainder - L_Space) / (L_Result - 1)		'為、上記同様
			End If
		End If

		' 非均等で枠の幅が一定でない物があるときには、コマとコマの間隔を詰める必要有り
		L_XPos = 0
		For Ztb_Cnt = 0 To UBound(G_KomaLayTb, 2)
			If G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$均等用暫定位置$"  And  G_KomaLayTb(G_KmL_Y, Ztb_Cnt) = A_Y Then
				' Each box moves right by the widths and gaps added to the earlier boxes. Its own
				' width grows only by its scaled VW, so L_Keisuu widens the gap after it. Example:
				' remainder 10 and VW 4,4,4 give space 8, L_Gridhosei 1 and L_Keisuu 1. The boxes
				' shift by 0, 5 and 10, and each grows by 4.
				G_KomaLayTb(G_KmL_X, Ztb_Cnt) = CLng(G_KomaLayTb(G_KmL_X, Ztb_Cnt) + L_XPos)	' 前の余白分を戻す
				L_KingWidth = G_KomaLayTb(G_KmL_VW, Ztb_Cnt) * L_Gridhosei		' #4D 2007/02/05
				L_Width = L_KingWidth + L_Keisuu
				L_XPos = L_XPos + L_Width		'為、座標補正のためのワーク加算
				G_KomaLayTb(G_KmL_W, Ztb_Cnt) = CLng(G_KomaLayTb(G_KmL_W, Ztb_Cnt) + L_KingWidth)						' #4D 2007/02/05
			End If
		Next Ztb_Cnt

		' The return value is the number of boxes in the line, including those without VW.
		F_KomaJust = L_Result

		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("F_KomaJust")
		GoTo ExitFunction

ExitFunction:
	End Function
	' ---------------------------------------------------------------------------------------------------------------------------------
	' | 《関数説明》暫定配置位置をコマレイアウト情報変数に確定位置として書き込み
	' |   <<<< 引数 >>>> 
	' |             : void
	' |   <<<< 戻値 >>>>
	' |             : F_FixKomaPos:（固定した枠数）
	' ---------------------------------------------------------------------------------------------------------------------------------
	Function F_FixKomaPos()
		On Error Resume Next
		Err.Clear()
		On Error GoTo ErrorFlow

		Dim L_Result

		L_Result = 0
		' Every provisional box on every line is fixed in one pass, and the count of changed rows
		' is returned.
		For Ztb_Cnt As Integer = 0 To UBound(G_KomaLayTb, 2)
			' 一箇所でも確定した場合、＋１する
			If G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$均等用暫定位置$" Then
				G_KomaLayTb(CA_KmL_Status, Ztb_Cnt) = "$位置確定済み$"
				L_Result = L_Result + 1
			End If
		Next
		F_FixKomaPos = L_Result

		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("F_FixKomaPos")
		GoTo ExitFunction

ExitFunction:
	End Function
	' ---------------------------------------------------------------------------------------------------------------------------------
	' | 《関数説明》文字列を受け取り、Boolean変数G_BoxLayLine(A_ItemNo)に、A_Num指定に応じて書き込み
	' |   <<<< 引数 >>>> 
	' |             : A_ItemNo  : (i/ ) : 書込みG_BoxLayLine(A_ItemNo)の番号
	' |             : A_Data: (i/ ) : 真偽を判定する文字
	' |             : A_Num      : (i/ ) : 0：常に1を書込み 1：常に0: を書込み
	' |   <<<< 戻値 >>>>
	' |             : F_StoreBool2G_BoxLayLine : (i/ ) : True
	' ---------------------------------------------------------------------------------------------------------------------------------
	Function F_StoreBool2G_BoxLayLine(A_Name, A_ItemNo, A_Data, A_Num)
		On Error Resume Next
		Err.Clear()
		On Error GoTo ErrorFlow

		Dim L_WkData
		' Only the lowercased first character of A_Data is looked at, and an empty string gives
		' "t".
		L_WkData = LCase(Left(A_Data, 1))
		' A_Num "0" forces "t" and "1" forces "f". Otherwise "f", "な", "無" or "縦" give "f" and
		' anything else gives "t". The stored value is that one-character string.
		If A_Num = "0" Then
			L_WkData = "t"
		ElseIf A_Num = "1" Then
			L_WkData = "f"
		Else
			Select Case L_WkData
			Case "f",  "な",  "無",  "縦"
				L_WkData = "f"
			Case Else
				L_WkData = "t"
			End Select
		End If
		G_BoxLayLine(A_ItemNo) = L_WkData
		F_StoreBool2G_BoxLayLine = True
		GoTo ExitFunction

ErrorFlow:
		F_QuitIfError("F_StoreBool2G_BoxLayLine")
		GoTo ExitFunction

ExitFunction:
	End Function

End Module
