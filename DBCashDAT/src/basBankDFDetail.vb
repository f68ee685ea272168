Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.BL.Emp.BIZ.CRUD
    ''' <summary>
    ''' Reads the bank media-file layout rows (basBankDFDetail). The where text is appended after
    ''' WHERE 1=1, so it must start with AND.
    ''' </summary>
    Public Class basBankDFDetail

        Private Shared Function SelectAnyDataSql(ByVal strSelectTxt As String, ByVal strWhereTxt As String) As String
            Dim strSQL As String = "SELECT " & strSelectTxt & " " & vbCrLf
            strSQL &= "FROM basBankDFDetail " & vbCrLf
            strSQL &= "WHERE 1=1 " & vbCrLf
            strSQL &= strWhereTxt
            Return strSQL
        End Function

        Public Shared Function SelectAnyData(ByVal strSelectTxt As String, ByVal strWhereTxt As String, ByVal parSqlParams As DBBaseTool.ParameterCollection) As DataTable
            Dim dt As New DataTable
            Try
                dt = DBSQLTool.GetDBTable(SelectAnyDataSql(strSelectTxt, strWhereTxt), parSqlParams)
                Return dt
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
