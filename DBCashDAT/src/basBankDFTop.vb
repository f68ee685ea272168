Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools
Public Class basBankDFTop

#Region "SELECT"

    ''' <summary>
    ''' Ends with WHERE 1=1 so that callers can append conditions that each start with AND, without
    ''' checking whether a WHERE clause already exists.
    ''' </summary>
    Private Shared Function SelectBasBankDFTopSql() As String
        Dim strSQL As String = "SELECT * " & vbCrLf
        strSQL &= "FROM basBankDFTop " & vbCrLf
        strSQL &= "WHERE 1=1 " & vbCrLf
        Return strSQL
    End Function

    Public Shared Function SelectBasBankDFTopDT() As DataTable
        Dim dt As New DataTable
        Dim Cmd As New SqlClient.SqlCommand
        Cmd.CommandText = SelectBasBankDFTopSql()
        Try
            dt = DBSQLTool.GetDBTable(Cmd)
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function SelectBasBankDFTopDT(ByVal strWhereTxt As String) As DataTable
        Dim dt As New DataTable
        Dim Cmd As New SqlClient.SqlCommand
        Cmd.CommandText = SelectBasBankDFTopSql()
        ' The text is appended verbatim after WHERE 1=1, so it must begin with AND, for example "
        ' AND BankNo='01'". A null or empty value returns every row.
        If Not String.IsNullOrEmpty(strWhereTxt) Then
            Cmd.CommandText &= strWhereTxt
        End If
        Try
            dt = DBSQLTool.GetDBTable(Cmd)
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "INSERT"

#End Region

#Region "UPDATE"

    Private Shared Function UpdateUseFlagValSql() As String
        Dim strSQL As String = "UPDATE basBankDFTop SET UseFlag='0';" & vbCrLf
        strSQL &= "UPDATE basBankDFTop SET UseFlag='1' WHERE BankNo=@BankNo "
        Return strSQL
    End Function

    Public Shared Sub UpdateUseFlagValDT(ByVal BankNo As String)
        Dim Cmd As New SqlClient.SqlCommand
        Cmd.CommandText = UpdateUseFlagValSql()

        Try
            ' The one parameter serves the second statement.
            Cmd.Parameters.AddWithValue("@BankNo", BankNo)
            DBSQLTool.GetDBExec(Cmd)
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "DELETE"

#End Region

End Class
