' Stands in for the outside library ToolsFun (StrFun): string helpers written from the parts' call sites.
Imports System.Security.Cryptography
Imports System.Text

Namespace ToolsFun
    Public Module StrFun
        ''' <summary>The whole number at the start of the text ("113:0101" gives 113); 0 when there is none.</summary>
        Public Function atoi(ByVal Value As Object) As Integer
            Dim s As String = (Value & "").Trim()
            Dim i As Integer = 0
            If i < s.Length AndAlso (s(i) = "-"c OrElse s(i) = "+"c) Then i += 1
            While i < s.Length AndAlso Char.IsDigit(s(i))
                i += 1
            End While
            Dim n As Integer
            Integer.TryParse(s.Substring(0, i), n)
            Return n
        End Function

        ''' <summary>The number at the start of the text; 0 when there is none.</summary>
        Public Function atof(ByVal Value As Object) As Double
            Dim s As String = (Value & "").Trim()
            Dim i As Integer = 0
            If i < s.Length AndAlso (s(i) = "-"c OrElse s(i) = "+"c) Then i += 1
            While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                i += 1
            End While
            Dim n As Double
            Double.TryParse(s.Substring(0, i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n)
            Return n
        End Function

        ''' <summary>The value, or Def when it is Nothing or DBNull.</summary>
        Public Function GetDef(ByVal Value As Object, Optional ByVal Def As Object = "") As Object
            If Value Is Nothing OrElse IsDBNull(Value) Then Return Def
            Return Value
        End Function

        ''' <summary>The rows of a table as text: the values of one column (every column when ColName is Nothing) joined by ColSep, rows joined by RowSep.</summary>
        Public Function DTToStr(ByVal Dt As DataTable, Optional ByVal ColName As String = Nothing, Optional ByVal RowSep As String = ",",
                                Optional ByVal ColSep As String = ",", Optional ByVal Quote As Boolean = False) As String
            If Dt Is Nothing Then Return Nothing
            Dim rows As New List(Of String)
            For Each r As DataRow In Dt.Rows
                Dim vals As New List(Of String)
                For Each c As DataColumn In Dt.Columns
                    If ColName Is Nothing OrElse String.Equals(c.ColumnName, ColName, StringComparison.OrdinalIgnoreCase) Then
                        vals.Add(If(Quote, "'" & (r(c) & "").Replace("'", "''") & "'", r(c) & ""))
                    End If
                Next
                rows.Add(String.Join(ColSep, vals))
            Next
            Return String.Join(RowSep, rows)
        End Function

        ''' <summary>How many characters of the text fit in MaxLen display columns, a wide (CJK) character taking two.</summary>
        Public Function GetLineCnt(ByVal Text As String, ByVal MaxLen As Integer, Optional ByVal Lines As Integer = 1) As Integer
            If Text Is Nothing Then Return 0
            Dim width, i As Integer
            For i = 0 To Text.Length - 1
                width += If(AscW(Text(i)) > 255, 2, 1)
                If width > MaxLen * Lines Then Return i
            Next
            Return Text.Length
        End Function

        ''' <summary>The text split in two at the first separator; the second part is "" when there is none.</summary>
        Public Function StrSplitTwo(ByVal Text As String, ByVal Sep As String, Optional ByVal Compare As CompareMethod = CompareMethod.Binary) As String()
            Dim at As Integer = InStr(1, Text & "", Sep, Compare)
            If at = 0 Then Return {Text & "", ""}
            Return {Left(Text, at - 1), Mid(Text, at + Sep.Length)}
        End Function

        ''' <summary>One-way encryption of a password for storing and comparing (SHA-256, Base64).</summary>
        Public Function EncryptStr(ByVal Text As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Text & "")))
            End Using
        End Function

        ''' <summary>
        ''' The names of a code and of each shorter code it starts with, from the first table of the DataSet (column 0 the code,
        ''' column 1 its name), shortest first, joined by Sep. Value is "year:code" or "code".
        ''' </summary>
        Public Function getNameRowsAry(ByVal Data As DataSet, ByVal Sep As String, ByVal Value As String) As String
            Dim code As String = (Value & "").Substring((Value & "").IndexOf(":"c) + 1).Trim()
            If code = "" OrElse Data Is Nothing OrElse Data.Tables.Count = 0 Then Return ""
            Dim names As New List(Of String)
            For Each r As DataRow In Data.Tables(0).Select("", Data.Tables(0).Columns(0).ColumnName)
                Dim c As String = (r(0) & "").Trim()
                If c <> "" AndAlso code.StartsWith(c, StringComparison.OrdinalIgnoreCase) Then names.Add(r(1) & "")
            Next
            Return String.Join(Sep, names)
        End Function

        ''' <summary>The parts From~To (counted from 1) of a "|"-separated list, joined by Sep; a part past the end is left out.</summary>
        Public Function getNameRanks(ByVal Names As String, ByVal Ranks As String, ByVal Sep As String) As String
            Dim parts As String() = (Names & "").Split("|"c)
            Dim bounds As String() = (Ranks & "").Split("~"c)
            Dim first As Integer = atoi(bounds(0))
            Dim last As Integer = If(bounds.Length > 1, atoi(bounds(1)), first)
            Dim picked As New List(Of String)
            For i As Integer = Math.Max(first, 1) To Math.Min(last, parts.Length)
                If parts(i - 1) <> "" Then picked.Add(parts(i - 1))
            Next
            Return String.Join(Sep, picked)
        End Function
    End Module
End Namespace
