' Reads key=value attributes out of tagged text and turns length and percent attribute strings,
' which may be plain numbers or arithmetic expressions, into whole internal units.
' F_GetParamFromTagFile reads a file's first line and hands it to F_GetParamFromTagText, which
' F_ReplaceParamIfExist also wraps to keep a default when a key is absent. The conversion
' functions evaluate expressions through myEval, scale lengths by the shared G_Unit and percents
' by 10, and use G_LineNo and G_TagTextFile only to word their alerts. Every function runs under
' On Error Resume Next, and most end by passing any error left in Err to F_QuitIfError.
Option Explicit On

Imports System.Runtime.InteropServices


Partial Module Module1

    'グローバル変数


    Function F_SetSame(A_ItemNo, A_BoxInfoTblNo)
        '引数A_ItemNo(行番号)のG_BoxInfoを、1つ上のテーブル番号のG_BoxInfoと同じにする
        On Error Resume Next : Err.Clear()

        ' Table number 1 has no predecessor, so it is left as it is; the function still returns
        ' True.
        If A_BoxInfoTblNo > 1 Then
            G_BoxInfo(A_ItemNo, A_BoxInfoTblNo) = G_BoxInfo(A_ItemNo, A_BoxInfoTblNo - 1)
        End If

        F_SetSame = True
        Call F_QuitIfError("F_SetSame")
    End Function

    Function F_GetParamFromTagFile(A_TagTextFile, A_Key)
        'タグ付テキストファイルの先頭行の中から引数A_Keyに対応する値を返す
        On Error Resume Next
        Err.Clear()

        Dim MySearch
        MySearch = A_Key & "="

        Dim TagText
        TagText = ""

        ' The True argument lets OpenTextFile create a missing file, which then yields no lines,
        ' so TagText stays "" and the lookup returns "".
        With G_fso.OpenTextFile(A_TagTextFile, ForReading, True, C_Unicode)
            ' The loop exits after one ReadLine, so only the first line of the file is searched.
            Do Until .AtEndOfStream
                TagText = .ReadLine()
                Exit Do
            Loop
            .Close()
        End With

        F_GetParamFromTagFile = F_GetParamFromTagText(TagText, A_Key, 1)
        Call F_QuitIfError("F_GetParamFromTagFile")
    End Function

    Function F_GetParaName(A_TagText, A_pos)
        'タグ名を取得する F_GetParaName(TaggedText, A_TaggedTextVB_Pos)
        On Error Resume Next : Err.Clear()

        Dim tmpMethod As String
        Dim PickupTagText() As String
        Dim i

        tmpMethod = "="
        ' Split("=", "=") gives two empty strings, so a text with no token still returns a
        ' two-element name/value array.
        F_GetParaName = Split(tmpMethod, "=")

        ' Example: Mid("  w=3 h=4", 1) splits into "", "", "w=3", "h=4"; the first non-empty token
        ' "w=3" becomes {"w", "3"}, and a token without "=" gives a one-element array.
        PickupTagText = Split(Mid(A_TagText, A_pos), " ")

        For i = 0 To UBound(PickupTagText)
            If PickupTagText(i) <> "" Then
                F_GetParaName = Split(PickupTagText(i), "=")
                Exit For
            End If
        Next i

        Call F_QuitIfError("F_GetParaName")
    End Function

    Function F_GetParamFromTagText(A_TagText, A_Key, A_pos)
        'タグ付テキストの中から引数A_Keyに対応する値を返す
        On Error Resume Next : Err.Clear()

        Dim TagText
        ' Spaces that F_ReplaceSpace swaps for the "$■%" marker are not treated as separators and
        ' are turned back into spaces once the value is cut out.
        TagText = F_ReplaceSpace(A_TagText, "$■%")
        TagText = Replace(TagText, vbCr, " ")
        TagText = Replace(TagText, vbLf, " ")
        ' The trailing space ensures a value at the very end of the text still has a space after
        ' it to end on.
        TagText = TagText & " "

        Dim MySearch
        MySearch = A_Key & "="

        Dim Value
        Value = ""

        Dim tmpPos
        ' Plain substring search: the first "Key=" at or after A_pos is used, whatever comes
        ' before it.
        tmpPos = InStr(A_pos, TagText, MySearch)
        If tmpPos > 0 Then
            StartPos = tmpPos + Len(MySearch)
            TmpPos1 = InStr(StartPos, TagText, " ")
            TmpPos2 = InStr(StartPos, TagText, ">")
            ' The value ends at whichever of the next space or ">" comes first. Example: in "<box
            ' w=120 h=30>" with key "h", ">" comes before the appended space, so the value is
            ' "30".
            If (TmpPos1 > 0) And ((TmpPos1 < TmpPos2) Or (TmpPos2 = 0)) Then
                EndPos = TmpPos1
            ElseIf (TmpPos2 > 0) And ((TmpPos2 < TmpPos1) Or (TmpPos1 = 0)) Then
                EndPos = TmpPos2
            Else
                Call F_msg_quit("タグ付きテキスト先頭で「" & MySearch & "～」の後に「 」または「>」がありません。")
            End If
            ' An empty value such as "h= " puts the end on StartPos itself and quits.
            If EndPos > StartPos Then
                Value = Mid(TagText, StartPos, EndPos - StartPos)
                Value = Replace(Value, "$■%", " ")
            Else
                Call F_msg_quit("It should not be here!")
            End If
        End If

        F_GetParamFromTagText = Value

        Call F_QuitIfError("F_GetParamFromTagText")
    End Function

    Function F_ReplaceParamIfExist(A_TagText, A_Key, A_old)
        '引数A_Keyに対応する値が存在する時に値の交換を行う
        On Error Resume Next : Err.Clear()

        F_ReplaceParamIfExist = A_old
        Dim tmpValue
        tmpValue = F_GetParamFromTagText(A_TagText, A_Key, 1)

        ' An empty value counts as absent, so the key cannot set the result to "".
        If tmpValue <> "" Then
            F_ReplaceParamIfExist = tmpValue
        End If

        Call F_QuitIfError("F_ReplaceParamIfExist")
    End Function

    ''' <summary>
    ''' Returns a length in internal units, Fix(value × G_Unit), clamped to A_Min..A_Max, which are
    ''' already in internal units (the messages divide them by G_Unit to show user units).
    ''' </summary>
    Function F_MinMaxL(A_Length, A_Min, A_Max)
        'Pagehight、LineHight、frame、title、author の高さの計算

        On Error Resume Next : Err.Clear()

        Dim LengthCountUnit
        LengthCountUnit = A_Length

        If IsDBNull(LengthCountUnit) Then
            LengthCountUnit = 0
        ElseIf IsNothing(LengthCountUnit) Then
            LengthCountUnit = 0
        ElseIf IsNumeric(LengthCountUnit) Then
            ' Adding 0 turns numeric text into a number so the later multiplication is arithmetic.
            LengthCountUnit = LengthCountUnit + 0
        ElseIf LengthCountUnit = "" Then
            LengthCountUnit = 0
        Else
            ' If Compute raises an error, Resume Next skips this assignment and the original text
            ' stays, so the IsNumeric test below catches it.
            LengthCountUnit = myEval(LengthCountUnit)
            If IsNumeric(LengthCountUnit) = False Or IsNothing(LengthCountUnit) Or Err.Number > 0 Then
                ' A bad expression falls back to A_Min when it is 0 or more, otherwise to A_Max
                ' when it is 0 or less, otherwise to 0; the fallback is divided by G_Unit because
                ' it is multiplied again below.
                If A_Min >= 0 Then
                    LengthCountUnit = A_Min / G_Unit
                ElseIf A_Max <= 0 Then
                    LengthCountUnit = A_Max / G_Unit
                Else
                    LengthCountUnit = 0
                End If
                If G_LineNo > 0 Then
                    Call F_Alert("属性値に無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf _
                                & G_TagTextFile & vbCrLf _
                                & "行番号=" & G_LineNo & "、属性値=" & A_Length & vbCrLf _
                                & "テキスト=" & TaggedText)
                End If
                ' Clearing the handled error keeps F_QuitIfError at the end from quitting after
                ' the alert.
                Call Err.Clear()
            End If
        End If
        If IsNumeric(LengthCountUnit) Then
            If LengthCountUnit = 0 Then
                F_MinMaxL = 0
            Else
                ' Fix truncates toward zero. Example with G_Unit = 10: "(297-20)/2" gives 138.5,
                ' then 1385.
                F_MinMaxL = Fix(LengthCountUnit * G_Unit)
            End If
        Else
            F_MinMaxL = 0
        End If

        ' Clamping comes after scaling. Example: 1385 with A_Max = 1000 raises an alert and
        ' returns 1000.
        If (F_MinMaxL < A_Min) Or (F_MinMaxL > A_Max) Then
            If G_LineNo > 0 Then
                Call F_Alert("この属性値は「" & A_Min / G_Unit & "～" & A_Max / G_Unit & "」の間で指定してください。" & vbCrLf & vbCrLf _
                            & G_TagTextFile & vbCrLf _
                            & "行番号=" & G_LineNo & "、属性値=" & A_Length & vbCrLf _
                            & "テキスト=" & TaggedText)
            End If

            If A_Min > F_MinMaxL Then
                F_MinMaxL = A_Min
            ElseIf A_Max < F_MinMaxL Then
                F_MinMaxL = A_Max
            Else
                F_MinMaxL = 0
            End If
        End If

        Call F_QuitIfError("F_MinMaxL")
    End Function

    ''' <summary>
    ''' Converts a length to internal units like F_MinMaxL, but with no range check; a bad
    ''' expression gives 0.
    ''' </summary>
    Function F_ConvL(A_Length)
        'Pagehight、LineHight、frame、title、author の高さの計算

        On Error Resume Next : Err.Clear()

        ' Declared As String, so each value stored here is kept as text and turned back into a
        ' number for the comparisons and multiplication below.
        Dim LengthCountUnit As String
        LengthCountUnit = A_Length

        If IsDBNull(LengthCountUnit) Then
            LengthCountUnit = 0
        ElseIf IsNothing(LengthCountUnit) Then
            LengthCountUnit = 0
        ElseIf IsNumeric(LengthCountUnit) Then
            LengthCountUnit = LengthCountUnit + 0
        ElseIf LengthCountUnit = "" Then
            LengthCountUnit = 0
        Else
            LengthCountUnit = myEval(LengthCountUnit)
            If IsNumeric(LengthCountUnit) = False Or IsNothing(LengthCountUnit) Or Err.Number > 0 Then
                If G_LineNo > 0 Then
                    Call F_Alert("文字サイズや長さに無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf _
                                & G_TagTextFile & vbCrLf _
                                & "行番号=" & G_LineNo & vbCrLf _
                                & "属性値=" & A_Length)
                    LengthCountUnit = 0
                Else
                    LengthCountUnit = 0
                End If
                Call Err.Clear()
            End If
        End If
        If LengthCountUnit = 0 Then
            F_ConvL = 0
        ElseIf IsNumeric(LengthCountUnit) Then
            F_ConvL = Fix(LengthCountUnit * G_Unit)
        ElseIf LengthCountUnit = "" Then
            F_ConvL = ""
        Else
            F_ConvL = Fix(LengthCountUnit * G_Unit)
        End If

    End Function

    ''' <summary>
    ''' Returns a percent in tenths, Fix(value × 10). Unlike F_MinMaxL, A_Min and A_Max are in plain
    ''' percent and the clamp is applied before scaling.
    ''' </summary>
    Function F_MinMaxP(A_Percent, A_Min, A_Max)
        'Pagehight、LineHight、frame、title、author の高さの計算
        On Error Resume Next : Err.Clear()

        Dim PercentCountUnit As String
        PercentCountUnit = A_Percent

        If IsDBNull(PercentCountUnit) Then
            PercentCountUnit = 0
        ElseIf IsNothing(PercentCountUnit) Then
            PercentCountUnit = 0
        ElseIf IsNumeric(PercentCountUnit) Then
            PercentCountUnit = PercentCountUnit + 0
        ElseIf PercentCountUnit = "" Then
            PercentCountUnit = 0
        Else
            PercentCountUnit = myEval(PercentCountUnit)
            If IsNumeric(PercentCountUnit) = False Or IsNothing(PercentCountUnit) Or Err.Number > 0 Then
                If A_Min >= 0 Then
                    ' The fallback is not divided, since A_Min and A_Max share the unit of the
                    ' percent value.
                    PercentCountUnit = A_Min
                ElseIf A_Max <= 0 Then
                    PercentCountUnit = A_Max
                Else
                    PercentCountUnit = 0
                End If
                If G_LineNo > 0 Then
                    Call F_Alert("パーセントに無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf _
                                & G_TagTextFile & vbCrLf _
                                & "行番号=" & G_LineNo & "、パーセント=" & A_Percent & vbCrLf _
                                & "テキスト=" & TaggedText)
                End If
                Call Err.Clear()
            End If
        End If
        ' Example: "150" with A_Max = 100 raises an alert, is clamped to 100, and returns 1000.
        If (PercentCountUnit < A_Min) Or (PercentCountUnit > A_Max) Then
            If G_LineNo > 0 Then
                Call F_Alert("この属性値は「" & A_Min & "～" & A_Max & "」の間で指定してください。" & vbCrLf & vbCrLf _
                            & G_TagTextFile & vbCrLf _
                            & "行番号=" & G_LineNo & "、属性値=" & A_Percent & vbCrLf _
                            & "テキスト=" & TaggedText)
            End If
            If A_Min > PercentCountUnit Then
                PercentCountUnit = A_Min
            ElseIf A_Max < PercentCountUnit Then
                PercentCountUnit = A_Max
            Else
                PercentCountUnit = 0
            End If
        End If
        If PercentCountUnit = 0 Then
            F_MinMaxP = 0
        Else
            ' Example: "12.34" gives Fix(123.4) = 123.
            F_MinMaxP = Fix(PercentCountUnit * 10)
        End If

        Call F_QuitIfError("F_MinMaxP")
    End Function

    ''' <summary>
    ''' Converts a percent to tenths like F_MinMaxP, without a range; a bad expression gives 0.
    ''' </summary>
    Function F_ConvP(A_Percent)
        'Pagehight、LineHight、frame、title、author の高さの計算
        On Error Resume Next : Err.Clear()

        Dim PercentCountUnit As String
        PercentCountUnit = A_Percent

        If IsDBNull(PercentCountUnit) Then
            PercentCountUnit = 0
        ElseIf IsNothing(PercentCountUnit) Then
            PercentCountUnit = 0
        ElseIf IsNumeric(PercentCountUnit) Then
            PercentCountUnit = PercentCountUnit + 0
        ElseIf PercentCountUnit = "" Then
            PercentCountUnit = 0
        Else
            PercentCountUnit = myEval(PercentCountUnit)
            If IsNumeric(PercentCountUnit) = False Or IsNothing(PercentCountUnit) Or Err.Number > 0 Then
                If G_LineNo > 0 Then
                    Call F_Alert("パーセントに無効な計算式または数値が含まれています。" & vbCrLf & vbCrLf _
                                & G_TagTextFile & vbCrLf _
                                & "行番号=" & G_LineNo & vbCrLf _
                                & "属性値=" & A_Percent)
                    PercentCountUnit = 0
                Else
                    PercentCountUnit = 0
                End If
                Call Err.Clear()
            End If
        End If
        If PercentCountUnit = 0 Then
            F_ConvP = 0
        ElseIf IsNumeric(PercentCountUnit) Then
            F_ConvP = Fix(PercentCountUnit * 10)
        ElseIf PercentCountUnit = "" Then
            F_ConvP = ""
        Else
            F_ConvP = Fix(PercentCountUnit * 10)
        End If

    End Function


    ''' <summary>
    ''' Evaluates an attribute value written as arithmetic, such as "(297-20)/2", through
    ''' DataTable.Compute. Text that is no expression raises an error, which the callers catch.
    ''' </summary>
    Function myEval(A_Expression)
        ' The new table has no columns and the empty filter selects no rows, so only constant
        ' arithmetic can be evaluated; the type of the returned object follows the expression.
        myEval = New System.Data.DataTable().Compute(A_Expression, "")
    End Function

End Module
