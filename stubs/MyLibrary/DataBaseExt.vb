' Stands in for the outside library MyLibrary (DataBaseExt, ConfigExt, DictionaryExt): SQL text and
' parameter helpers written from the parts' call sites. Queries run for real on the connection string
' named "SqlDbConnStr" in the configuration.
Imports System.Configuration
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace MyLibrary
    Public Module DataBaseExt
        Public Const DefaultConnName As String = "SqlDbConnStr"

        ''' <summary>Wraps the query as the derived table A: SELECT TOP 100 PERCENT pSELECT (or *) FROM (sql) A WHERE 1=1 pWHERE ORDER BY pORDER.
        ''' With nothing to add (all three blank) the query is given back as it is (it may end in its own ORDER BY).</summary>
        <Extension>
        Public Function SelectExtension(ByVal sql As String, ByVal pSELECT As String, ByVal pWHERE As String, ByVal pORDER As String) As String
            If String.IsNullOrWhiteSpace(pSELECT) AndAlso String.IsNullOrWhiteSpace(pWHERE) AndAlso String.IsNullOrWhiteSpace(pORDER) Then Return sql
            Dim s As String = "SELECT TOP 100 PERCENT " & If(String.IsNullOrWhiteSpace(pSELECT), "*", pSELECT) & vbCrLf & "FROM (" & sql & vbCrLf & ") A" & vbCrLf & "WHERE 1 = 1 " & pWHERE
            If Not String.IsNullOrWhiteSpace(pORDER) Then s &= vbCrLf & "ORDER BY " & pORDER
            Return s
        End Function

        ''' <summary>The DELETE with the extra conditions appended.</summary>
        Public Function DeleteSqlExtension(ByVal sql As String, ByVal pWHERE As String) As String
            Return sql & " " & pWHERE
        End Function

        ''' <summary>The UPDATE with its SET list replaced by pSET when one is given, and the extra conditions appended.</summary>
        Public Function UpdateSqlExtension(ByVal sql As String, ByVal pSET As String, ByVal pWHERE As String) As String
            If Not String.IsNullOrWhiteSpace(pSET) Then
                sql = Regex.Replace(sql, "\bSET\b.*?\bFROM\b", Function(m) "SET " & pSET & vbCrLf & "  FROM", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            End If
            Return sql & " " & pWHERE
        End Function

        ''' <summary>Runs the statement on the default connection and returns the rows it selects (an empty table for other statements).</summary>
        <Extension>
        Public Function SelectQueryData(ByVal sql As String, Optional ByVal param As SqlParameter() = Nothing) As DataTable
            Using cn As New SqlConnection(ConfigExt.GetConnectionString(DefaultConnName))
                Using cm As New SqlCommand(sql, cn)
                    If param IsNot Nothing Then cm.Parameters.AddRange(param)
                    Dim dt As New DataTable
                    cn.Open()
                    Call New SqlDataAdapter(cm).Fill(dt)
                    cm.Parameters.Clear()
                    Return dt
                End Using
            End Using
        End Function

        ''' <summary>Sets the parameter @name of the command to the value (NULL for Nothing).</summary>
        <Extension>
        Public Sub SetParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object)
            Dim parName As String = If(name.StartsWith("@"), name, "@" & name)
            If cmd.Parameters.Contains(parName) Then cmd.Parameters.RemoveAt(parName)
            cmd.Parameters.AddWithValue(parName, If(value, DBNull.Value))
        End Sub

        ''' <summary>One parameter for every column of the row; the money fields are sent as numbers.</summary>
        Public Sub SetParameters(ByVal cmd As SqlCommand, ByVal row As DataRow, ByVal ParamArray moneyFields As String())
            For Each c As DataColumn In row.Table.Columns
                SetParameter(cmd, c.ColumnName, FieldValue(c.ColumnName, row(c), moneyFields))
            Next
        End Sub

        ''' <summary>One parameter for every entry of the dictionary; the money fields are sent as numbers.</summary>
        Public Sub SetParameters(ByVal cmd As SqlCommand, ByVal values As Dictionary(Of String, Object), ByVal moneyFields As String())
            If values Is Nothing Then Exit Sub
            For Each kv In values
                SetParameter(cmd, kv.Key, FieldValue(kv.Key, kv.Value, moneyFields))
            Next
        End Sub

        ''' <summary>Sets each @name the command text uses from the row's column of that name (NULL when the row has none).</summary>
        Public Sub SetParametersBySrcData(ByVal cmd As SqlCommand, ByVal row As DataRow, ByVal ParamArray moneyFields As String())
            For Each m As Match In Regex.Matches(cmd.CommandText, "@(\w+)")
                Dim name As String = m.Groups(1).Value
                If cmd.Parameters.Contains("@" & name) Then Continue For
                SetParameter(cmd, name, If(row.Table.Columns.Contains(name), FieldValue(name, row(name), moneyFields), DBNull.Value))
            Next
        End Sub

        ''' <summary>One page (pageIndex from 0) of the command's rows in pORDER order, numbered through a temporary table.</summary>
        Public Function GetPageDataByTempTable(ByRef cmd As SqlCommand, ByVal pORDER As String, ByVal pageIndex As Integer, ByVal pageSize As Integer) As DataTable
            Dim text As String = cmd.CommandText
            Try
                cmd.CommandText = "SELECT ROW_NUMBER() OVER (ORDER BY " & OrderOf(pORDER) & ") AS RowNo, A.* INTO #PageData FROM (" & text & ") A;" & vbCrLf &
                                  "SELECT * FROM #PageData WHERE RowNo BETWEEN @PageFirst AND @PageLast ORDER BY RowNo;" & vbCrLf & "DROP TABLE #PageData"
                Return Page(cmd, pageIndex, pageSize)
            Finally
                cmd.CommandText = text
            End Try
        End Function

        ''' <summary>One page (pageIndex from 0) of the command's rows in pORDER order, numbered with ROW_NUMBER.</summary>
        Public Function GetPageDataByRowNumber(ByRef cmd As SqlCommand, ByVal pORDER As String, ByVal pageIndex As Integer, ByVal pageSize As Integer) As DataTable
            Dim text As String = cmd.CommandText
            Try
                cmd.CommandText = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & OrderOf(pORDER) & ") AS RowNo, A.* FROM (" & text & ") A) P" &
                                  " WHERE RowNo BETWEEN @PageFirst AND @PageLast ORDER BY RowNo"
                Return Page(cmd, pageIndex, pageSize)
            Finally
                cmd.CommandText = text
            End Try
        End Function

        Private Function Page(ByVal cmd As SqlCommand, ByVal pageIndex As Integer, ByVal pageSize As Integer) As DataTable
            SetParameter(cmd, "PageFirst", pageIndex * pageSize + 1)
            SetParameter(cmd, "PageLast", (pageIndex + 1) * pageSize)
            If cmd.Connection Is Nothing Then cmd.Connection = New SqlConnection(ConfigExt.GetConnectionString(DefaultConnName))
            Dim dt As New DataTable
            Call New SqlDataAdapter(cmd).Fill(dt)
            cmd.Parameters.RemoveAt("@PageFirst")
            cmd.Parameters.RemoveAt("@PageLast")
            Return dt
        End Function

        Private Function OrderOf(ByVal pORDER As String) As String
            Return If(String.IsNullOrWhiteSpace(pORDER), "(SELECT 1)", pORDER)
        End Function

        Private Function FieldValue(ByVal name As String, ByVal value As Object, ByVal moneyFields As String()) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If moneyFields IsNot Nothing AndAlso moneyFields.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                Dim s As String = value.ToString().Replace(",", "").Trim()
                If s = "" Then Return DBNull.Value
                Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture)
            End If
            Return value
        End Function
    End Module

    Public Module ConfigExt
        ''' <summary>The connection string of that name in the configuration.</summary>
        Public Function GetConnectionString(ByVal name As String) As String
            Dim setting = ConfigurationManager.ConnectionStrings(name)
            If setting Is Nothing Then Throw New ConfigurationErrorsException("No connection string named " & name)
            Return setting.ConnectionString
        End Function
    End Module

    Public Module DictionaryExt
        ''' <summary>The value under the key, or Nothing when the key is missing.</summary>
        <Extension>
        Public Function GetValue(ByVal values As Dictionary(Of String, Object), ByVal key As String) As Object
            Dim v As Object = Nothing
            If values IsNot Nothing Then values.TryGetValue(key, v)
            Return v
        End Function
    End Module
End Namespace
