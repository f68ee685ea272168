' Reads, inserts, updates and deletes rows of the cashSort table, keyed by csCode. Each public
' method pairs with a private builder that returns the SQL text. The public method fills
' parameters on a new SqlCommand and passes it to MyDBTools.DBSQLTool for execution. Insert and
' update take their values from the first row of the DataTable passed in. Every method rethrows
' any exception to its caller.
Imports System.Data.SqlClient

Public Class cashSort

#Region "查詢"

    ''' <summary>
    ''' "WHERE 1=1" lets the optional filter be appended with AND. An empty or null code leaves it
    ''' out, so every row is returned.
    ''' </summary>
    Private Shared Function SelectCashSortSql(ByVal csCode As String) As String
        Dim sql As Object
        sql = "SELECT * " & vbCrLf & _
                "FROM cashSort " & vbCrLf & _
                "WHERE 1=1 " & vbCrLf
        If Not String.IsNullOrEmpty(csCode) Then
            sql &= "  AND csCode=@csCode "
        End If
        Return sql
    End Function

    Public Shared Function SelectCashSortDT() As DataTable
        Dim Cmd As New SqlCommand

        Try
            ' An empty code means no filter and no parameter, so the whole table comes back.
            Cmd.CommandText = SelectCashSortSql("")
            Return MyDBTools.DBSQLTool.GetDBTable(Cmd)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function SelectCashSortDT(ByVal csCode As String) As DataTable
        Dim Cmd As New SqlCommand

        Try
            Cmd.CommandText = SelectCashSortSql(csCode)
            ' The parameter is added even when csCode is empty. In that case the SQL has no
            ' @csCode, and all rows are returned.
            Cmd.Parameters.AddWithValue("@csCode", csCode)
            Return MyDBTools.DBSQLTool.GetDBTable(Cmd)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "新增"

    Private Shared Function InsertCashSortSql() As String
        Dim insSql As String


        insSql = "INSERT INTO cashSort " & vbCrLf & _
                "           (csCode " & vbCrLf & _
                "           ,csName " & vbCrLf & _
                "           ,csNote) " & vbCrLf & _
                "     VALUES " & vbCrLf & _
                "           (@csCode " & vbCrLf & _
                "           ,@csName " & vbCrLf & _
                "           ,@csNote) " & vbCrLf
        Return insSql
    End Function

    ''' <summary>
    ''' Only the first row of dt is inserted, and an empty table throws on Rows(0). A csNote that is
    ''' DBNull or empty is written as SQL NULL.
    ''' </summary>
    Public Shared Sub InsertCashSortDT(ByVal dt As DataTable)
        Dim Cmd As New SqlCommand

        Cmd.CommandText = InsertCashSortSql()

        Try
            Cmd.Parameters.AddWithValue("@csCode", dt.Rows(0)("csCode"))
            Cmd.Parameters.AddWithValue("@csName", dt.Rows(0)("csName"))
            If String.IsNullOrEmpty(dt.Rows(0)("csNote").ToString) Then
                Cmd.Parameters.AddWithValue("@csNote", DBNull.Value)
            Else
                Cmd.Parameters.AddWithValue("@csNote", dt.Rows(0)("csNote"))
            End If

            MyDBTools.DBSQLTool.GetDBExecNonQuery(Cmd)
        Catch ex As Exception
            ' Throw without an argument rethrows the original exception with its stack trace
            ' intact.
            Throw
        End Try
    End Sub

#End Region

#Region "修改"

    Private Shared Function UpdateCashSortSql() As String
        Dim updateSql As String

        updateSql = "UPDATE cashSort " & vbCrLf & _
                    "   SET csName = @csName " & vbCrLf & _
                    "      ,csNote = @csNote " & vbCrLf & _
                    " WHERE csCode = @csCode " & vbCrLf
        Return updateSql
    End Function

    ''' <summary>
    ''' Updates csName and csNote of the row whose csCode matches the first row of dt. The key
    ''' itself cannot be changed here, and an empty csNote clears the column to NULL.
    ''' </summary>
    Public Shared Sub UpdateCashSortDT(ByVal dt As DataTable)
        Dim Cmd As New SqlCommand

        Cmd.CommandText = UpdateCashSortSql()

        Try
            Cmd.Parameters.AddWithValue("@csCode", dt.Rows(0)("csCode"))
            Cmd.Parameters.AddWithValue("@csName", dt.Rows(0)("csName"))
            If String.IsNullOrEmpty(dt.Rows(0)("csNote").ToString) Then
                Cmd.Parameters.AddWithValue("@csNote", DBNull.Value)
            Else
                Cmd.Parameters.AddWithValue("@csNote", dt.Rows(0)("csNote"))
            End If

            MyDBTools.DBSQLTool.GetDBExecNonQuery(Cmd)
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "刪除"
    Private Shared Function DeleteCashSortSql() As String
        Dim deleteSql As String

        deleteSql = "DELETE cashSort WHERE csCode=@csCode"

        Return deleteSql
    End Function

    ''' <summary>
    ''' Deletes by csCode alone. A code that matches no row affects nothing and raises no error
    ''' here.
    ''' </summary>
    Public Shared Sub DeleteCashSortDT(ByVal csCode As String)
        Dim Cmd As New SqlCommand

        Cmd.CommandText = DeleteCashSortSql()

        Try
            Cmd.Parameters.AddWithValue("@csCode", csCode)

            MyDBTools.DBSQLTool.GetDBExecNonQuery(Cmd)
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region
End Class
