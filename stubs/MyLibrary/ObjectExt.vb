' Stands in for the outside library MyLibrary (StringExt, ObjectExt): value helpers written from the
' parts' call sites. A year below 1000 is a ROC year (western year - 1911).
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace MyLibrary
    Public Module StringExt
        ''' <summary>The date written in the text, split into its parts.</summary>
        <Extension>
        Public Function GetYMD(ByVal value As String) As ObjectExt.YMD
            Return New ObjectExt.YMD(value)
        End Function

        ''' <summary>The number written in the text (thousands separators allowed); 0 when there is none.</summary>
        <Extension>
        Public Function GetDecimal(ByVal value As String) As Decimal
            Dim d As Decimal
            Decimal.TryParse((value & "").Replace(",", "").Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, d)
            Return d
        End Function

        ''' <summary>True for "1", "Y" or "True" (any case).</summary>
        <Extension>
        Public Function GetBoolean(ByVal value As String) As Boolean
            Dim s As String = (value & "").Trim()
            Return s = "1" OrElse s.Equals("Y", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("True", StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

    Public Module ObjectExt
        ''' <summary>A date and time split into ROC year, month, day, weekday, hour and minute.</summary>
        Public Class YMD
            Public ReadOnly Property Value As Date?
            Public ReadOnly Property DateInfo As New DatePart
            Public ReadOnly Property TimeInfo As New TimePart

            Public Class DatePart
                Public Property YYY As String = ""
                Public Property MM As String = ""
                Public Property DD As String = ""
                ''' <summary>The weekday as its Chinese numeral (日 for Sunday).</summary>
                Public Property DDD As String = ""
            End Class

            Public Class TimePart
                Public Property HH24 As String = ""
                Public Property mm As String = ""
            End Class

            ''' <summary>Reads a western (2024/05/20 13:30) or ROC (113/05/20) date; blank or unreadable text leaves every part empty.</summary>
            Public Sub New(ByVal text As String)
                Dim d As Date
                Dim s As String = (text & "").Trim()
                Dim parts As String() = s.Split({"/"c, "-"c, "."c, " "c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim y, m, dd As Integer
                If parts.Length >= 3 AndAlso Integer.TryParse(parts(0), y) AndAlso Integer.TryParse(parts(1), m) AndAlso Integer.TryParse(parts(2), dd) Then
                    If y < 1000 Then y += 1911
                    Dim h, mi As Integer
                    If parts.Length >= 5 Then Integer.TryParse(parts(3), h) : Integer.TryParse(parts(4), mi)
                    If m >= 1 AndAlso m <= 12 AndAlso dd >= 1 AndAlso dd <= Date.DaysInMonth(y, m) Then d = New Date(y, m, dd, h Mod 24, mi Mod 60, 0) : _Value = d
                ElseIf Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    _Value = d
                End If
                If _Value.HasValue Then
                    d = _Value.Value
                    DateInfo.YYY = (d.Year - 1911).ToString()
                    DateInfo.MM = d.Month.ToString("00")
                    DateInfo.DD = d.Day.ToString("00")
                    DateInfo.DDD = "日一二三四五六".Substring(CInt(d.DayOfWeek), 1)
                    TimeInfo.HH24 = d.Hour.ToString("00")
                    TimeInfo.mm = d.Minute.ToString("00")
                End If
            End Sub

            Public ReadOnly Property YYY As String
                Get
                    Return DateInfo.YYY
                End Get
            End Property

            Public ReadOnly Property DD As String
                Get
                    Return DateInfo.DD
                End Get
            End Property

            ''' <summary>The date as yyyy/MM/dd ("" when there is none).</summary>
            Public Function GetYYYYMMDDByConfig() As String
                Return If(_Value.HasValue, _Value.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), "")
            End Function

            ''' <summary>The date as ROC year/MM/dd, e.g. 113/05/20 ("" when there is none).</summary>
            Public Function GetTaiwainDate() As String
                Return If(_Value.HasValue, DateInfo.YYY & "/" & DateInfo.MM & "/" & DateInfo.DD, "")
            End Function
        End Class

        ''' <summary>Copies the values of the source row into the columns of the same names.</summary>
        <Extension>
        Public Sub SetValue(ByVal row As DataRow, ByVal source As DataRow)
            For Each c As DataColumn In source.Table.Columns
                If row.Table.Columns.Contains(c.ColumnName) Then row(c.ColumnName) = source(c)
            Next
        End Sub

        ''' <summary>A table with one column per public property of the items and one row per item.</summary>
        <Extension>
        Public Function ToDataTable(Of T)(ByVal items As IEnumerable(Of T)) As DataTable
            Dim dt As New DataTable
            Dim props As PropertyInfo() = GetType(T).GetProperties()
            For Each p As PropertyInfo In props
                dt.Columns.Add(p.Name, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
            Next
            For Each item As T In items
                dt.Rows.Add(props.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
            Next
            Return dt
        End Function
    End Module
End Namespace
