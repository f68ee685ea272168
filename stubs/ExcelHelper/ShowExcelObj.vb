' Stands in for the outside library ExcelHelper (ShowExcelObj): sends report rows to the browser as
' an .xls download (an HTML table, which Excel opens), written from the parts' call sites.
Imports System.Web

Namespace ExcelHelper
    Public NotInheritable Class ShowExcelObj
        ''' <summary>
        ''' Writes every table of Data (a DataTable or a DataSet) as a table with a header row to the current response,
        ''' as the attachment FileName, with TitleText (when given) above the first table, and, when EndResponse is True, flushes it.
        ''' The layout options the reports pass (style, grouping, start cell, sheet) are not applied.
        ''' </summary>
        Public Shared Sub ShowExcel(ByVal Data As Object, ByVal FileName As String, Optional ByVal Style As Object = Nothing, Optional ByVal ShowHeader As Boolean = True,
                                    Optional ByVal Format As Object = Nothing, Optional ByVal EndResponse As Boolean = True, Optional ByVal Template As Object = Nothing,
                                    Optional ByVal StartRow As Integer = 1, Optional ByVal StartCol As Integer = 0, Optional ByVal Sheet As Object = Nothing,
                                    Optional ByVal Footer As Object = Nothing, Optional ByVal MergeTables As Object = Nothing, Optional ByVal TitleText As Object = Nothing)
            Dim tables As New List(Of DataTable)
            If TypeOf Data Is DataSet Then tables.AddRange(CType(Data, DataSet).Tables.Cast(Of DataTable)) Else tables.Add(CType(Data, DataTable))
            Dim html As New Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body>")
            If TitleText IsNot Nothing AndAlso Not TypeOf TitleText Is Boolean AndAlso CStr(TitleText) <> "" Then
                html.Append("<p>").Append(HttpUtility.HtmlEncode(CStr(TitleText)).Replace(vbCrLf, "<br>")).Append("</p>")
            End If
            For Each dt As DataTable In tables
                html.Append("<table border=""1"">")
                If ShowHeader Then
                    html.Append("<tr>")
                    For Each c As DataColumn In dt.Columns
                        html.Append("<th>").Append(HttpUtility.HtmlEncode(c.ColumnName)).Append("</th>")
                    Next
                    html.Append("</tr>")
                End If
                For Each r As DataRow In dt.Rows
                    html.Append("<tr>")
                    For Each c As DataColumn In dt.Columns
                        html.Append("<td>").Append(HttpUtility.HtmlEncode(r(c) & "")).Append("</td>")
                    Next
                    html.Append("</tr>")
                Next
                html.Append("</table>")
            Next
            html.Append("</body></html>")
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.AddHeader("Content-Disposition", "attachment; filename=" & HttpUtility.UrlPathEncode(FileName))
            response.Write(html.ToString())
            If EndResponse Then response.Flush()
        End Sub
    End Class
End Namespace
