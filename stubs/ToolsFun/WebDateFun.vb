' Stands in for the outside library ToolsFun (WebDateFun): date text helpers for the ROC calendar
' (ROC year = western year - 1911), written from the parts' call sites.
Imports System.Globalization

Namespace ToolsFun
    Public Module WebDateFun
        ''' <summary>
        ''' Reads a date written as ROC (113/5/20, 1130520) or western (2024/5/20, 20240520) text and returns it as "yyyy/MM/dd".
        ''' DayMode 1 gives the first day of that month, 31 the last day (the day may then be left out: 113/5); 0 keeps the day.
        ''' Blank or unreadable text gives "".
        ''' </summary>
        Public Function StrToDate(ByVal DateStr As String, Optional ByVal DayMode As Integer = 0) As String
            Dim d As Date
            If Not TryReadDate(DateStr, DayMode, d) Then Return ""
            Return d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The same date as a quoted SQL literal ('yyyy/MM/dd'), or Null when there is none.</summary>
        Public Function StrToDateSQL(ByVal DateStr As String, Optional ByVal DayMode As Integer = 0) As String
            Dim s As String = StrToDate(DateStr, DayMode)
            Return If(s = "", "Null", "'" & s & "'")
        End Function

        ''' <summary>The ROC work year of a date, of a year number (ROC or western), or of today when none is given.</summary>
        Public Function GetWorkCYear(Optional ByVal DateVal As Object = Nothing, Optional ByVal Mode As Integer = 0) As Integer
            Return WorkDate(DateVal).Year - 1911
        End Function

        ''' <summary>The month of a date, or of today when none is given.</summary>
        Public Function GetWorkMonth(Optional ByVal DateVal As Object = Nothing, Optional ByVal Mode As Integer = 0) As Integer
            Return WorkDate(DateVal).Month
        End Function

        Private Function WorkDate(ByVal DateVal As Object) As Date
            If DateVal Is Nothing OrElse IsDBNull(DateVal) Then Return Today
            If TypeOf DateVal Is Date Then Return CDate(DateVal)
            Dim s As String = CStr(DateVal).Trim()
            If s = "" OrElse s = "0" Then Return Today
            Dim n As Integer
            If Integer.TryParse(s, n) AndAlso n > 0 AndAlso n < 10000 Then Return New Date(If(n < 1000, n + 1911, n), 1, 1)
            Dim d As Date
            If TryReadDate(s, 1, d) Then Return d
            Return Today
        End Function

        Private Function TryReadDate(ByVal DateStr As String, ByVal DayMode As Integer, ByRef d As Date) As Boolean
            If DateStr Is Nothing Then Return False
            Dim s As String = DateStr.Trim()
            If s = "" Then Return False
            Dim parts As String()
            If s.IndexOfAny({"/"c, "-"c, "."c}) >= 0 Then
                parts = s.Split({"/"c, "-"c, "."c}, StringSplitOptions.RemoveEmptyEntries)
                Dim timePart As Integer = parts(parts.Length - 1).IndexOf(" "c)
                If timePart > 0 Then parts(parts.Length - 1) = parts(parts.Length - 1).Substring(0, timePart)
            ElseIf s.Length = 8 Then
                parts = {s.Substring(0, 4), s.Substring(4, 2), s.Substring(6, 2)}
            ElseIf s.Length = 7 Then
                parts = {s.Substring(0, 3), s.Substring(3, 2), s.Substring(5, 2)}
            ElseIf s.Length = 6 Then
                parts = {s.Substring(0, If(s.StartsWith("1") OrElse s.StartsWith("2"), 4, 3)), "", ""}
                parts = If(parts(0).Length = 4, {s.Substring(0, 4), s.Substring(4, 2)}, {s.Substring(0, 3), s.Substring(3, 2), s.Substring(5, 1)})
            ElseIf s.Length = 5 Then
                parts = {s.Substring(0, 3), s.Substring(3, 2)}
            Else
                Return False
            End If
            Dim y, m, dd As Integer
            If parts.Length < 2 OrElse Not Integer.TryParse(parts(0), y) OrElse Not Integer.TryParse(parts(1), m) Then Return False
            If parts.Length > 2 AndAlso Not Integer.TryParse(parts(2), dd) Then Return False
            If y < 1000 Then y += 1911
            If m < 1 OrElse m > 12 OrElse y < 1 OrElse y > 9999 Then Return False
            Select Case DayMode
                Case 1 : dd = 1
                Case 31 : dd = Date.DaysInMonth(y, m)
                Case Else
                    If parts.Length < 3 Then Return False
            End Select
            If dd < 1 OrElse dd > Date.DaysInMonth(y, m) Then Return False
            d = New Date(y, m, dd)
            Return True
        End Function
    End Module
End Namespace
