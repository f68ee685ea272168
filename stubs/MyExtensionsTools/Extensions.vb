' Stands in for the outside library MyExtensionsTools (ExtenNum, ExtenDate), written from the parts' call sites.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports MyEnumTools.EnumDate

Namespace MyExtensionsTools
    Public Module ExtenNum
        ''' <summary>The text as a whole number; 0 when it is blank or not a number.</summary>
        <Extension>
        Public Function ToMyInteger(ByVal value As String) As Integer
            Dim d As Double
            If Double.TryParse((value & "").Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return CInt(Math.Truncate(d))
            Return 0
        End Function
    End Module

    Public Module ExtenDate
        ''' <summary>A ROC (113/05/20, 1130520) or western (2024/05/20, 20240520) date as western text with the separator asked for; "" when it is not a date.</summary>
        <Extension>
        Public Function ToMyWesternDate(ByVal value As String, Optional ByVal myDateSplitSymbol As DateSplitSymbol = DateSplitSymbol.Slash) As String
            Dim d As Date
            If Not TryReadDate(value, d) Then Return ""
            Return d.ToString("yyyy" & Sep(myDateSplitSymbol) & "MM" & Sep(myDateSplitSymbol) & "dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The same date as ROC text (year - 1911), e.g. 113/05/20; "" when it is not a date.</summary>
        <Extension>
        Public Function ToMyChineseDate(ByVal value As String, Optional ByVal myDateSplitSymbol As DateSplitSymbol = DateSplitSymbol.Slash) As String
            Dim d As Date
            If Not TryReadDate(value, d) Then Return ""
            Dim s As String = Sep(myDateSplitSymbol)
            Return (d.Year - 1911).ToString("000") & s & d.ToString("MM", CultureInfo.InvariantCulture) & s & d.ToString("dd", CultureInfo.InvariantCulture)
        End Function

        Private Function Sep(ByVal symbol As DateSplitSymbol) As String
            Return If(symbol = DateSplitSymbol.None, "", "/")
        End Function

        Private Function TryReadDate(ByVal value As String, ByRef d As Date) As Boolean
            Dim s As String = (value & "").Trim()
            Dim space As Integer = s.IndexOf(" "c)
            If space > 0 Then s = s.Substring(0, space)
            Dim parts As String() = s.Split({"/"c, "-"c, "."c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 1 Then
                If s.Length = 8 Then
                    parts = {s.Substring(0, 4), s.Substring(4, 2), s.Substring(6, 2)}
                ElseIf s.Length = 7 Then
                    parts = {s.Substring(0, 3), s.Substring(3, 2), s.Substring(5, 2)}
                End If
            End If
            Dim y, m, dd As Integer
            If parts.Length <> 3 OrElse Not Integer.TryParse(parts(0), y) OrElse Not Integer.TryParse(parts(1), m) OrElse Not Integer.TryParse(parts(2), dd) Then Return False
            If y < 1000 Then y += 1911
            If m < 1 OrElse m > 12 OrElse dd < 1 OrElse y > 9999 OrElse dd > Date.DaysInMonth(y, m) Then Return False
            d = New Date(y, m, dd)
            Return True
        End Function
    End Module
End Namespace
