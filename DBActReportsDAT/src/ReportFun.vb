Public Class ReportFun

    ''' <summary>
    ''' Spells a whole amount in financial numerals, e.g. 10500 gives 壹萬零伍佰元 and 100000 gives 壹拾萬元.
    ''' Each digit character is used directly as an index into myNum.
    ''' </summary>
    Public Shared Function WNumToChtNum(ByVal thisNum As Double) As String
        '國字數目以壹、貳、參、肆、伍、陸、柒、捌、玖、零，
        'thisNum = 1000000.12   傳入數字:1000000.12
        Dim thisStringNum As String = CStr(thisNum)    '將傳入數字以字串型態處理:"1000000.12"
        Dim strLen As Integer = Len(thisStringNum)     '--取字串長度
        Dim Char_out As String                         ''-- 傳回值
        Dim myNum() As String = {"零", "壹", "貳", "參", "肆", "伍", "陸", "柒", "捌", "玖"}
        Dim Unit() As String = {"元", "拾", "佰", "仟", "萬", "拾", "佰", "仟", "億"}
        Dim Unit1() As String = {"萬", "拾", "佰", "仟", "億"}
        Dim ii As Integer
        Dim zero As Boolean

        ' Digits before the last four take their units from Unit1, starting at 萬. Unit1 has five
        ' entries, so that leading part holds at most five digits.
        If strLen > 4 Then                            '大於一萬的數 若為0+9X 則9X前加上萬字OR千字)
            For ii = 1 To strLen - 4
                If CDbl(Mid(thisStringNum, ii, 1)) = 0 Then   '不印 '零+萬
                    ' A run of zeros writes a single 零.
                    If zero = True Then
                    Else
                        zero = True
                        Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1))
                    End If
                Else
                    zero = False
                    Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1)) & Unit1(strLen - 4 - ii)

                End If
            Next
            ' A leading part ending in zero, e.g. "10" of 100000, yields 壹拾零, and that trailing 零
            ' is swapped for 萬. A 零 straight after 億 stays, as the ten-thousands part is all zeros.
            If (Right(Char_out, 1) = "零") AndAlso (Right(Char_out, 2) <> "億零") Then
                Char_out = Left(Char_out, Len(Char_out) - 1) & "萬"
            End If

            ' Reset so the first zero of the last four digits writes its own 零, as in 壹萬零伍佰,
            ' unless a 零 already follows 億.
            zero = (Right(Char_out, 2) = "億零")
            For ii = strLen - 4 + 1 To strLen
                If CDbl(Mid(thisStringNum, ii, 1)) = 0 Then
                    If zero = True Then
                    Else
                        zero = True
                        Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1))
                    End If
                Else
                    zero = False
                    Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1)) & Unit(strLen - ii)
                End If
            Next
        Else
            For ii = 1 To strLen
                If CDbl(Mid(thisStringNum, ii, 1)) = 0 Then
                    If zero = True Then
                    Else
                        zero = True
                        Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1))
                    End If
                Else
                    zero = False
                    Char_out = Char_out & myNum(Mid(thisStringNum, ii, 1)) & Unit(strLen - ii)
                End If
            Next
        End If
        ' 元 is appended only with a non-zero units digit, so a trailing 零 is turned into 元.
        If (Right(Char_out, 1) = "零") Then
            Char_out = Left(Char_out, Len(Char_out) - 1) & "元"
        End If
        Return Char_out

    End Function

End Class
