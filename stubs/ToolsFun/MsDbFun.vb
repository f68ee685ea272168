' Stands in for the outside library ToolsFun (MsDbFun): the older SQL Server helpers the parts
' call, written from their call sites. Commands run for real on SqlClient connections opened from
' the configured connection string ("SqlDbConnStr" unless a name is given).
Imports System.Configuration

Namespace ToolsFun
    Public Module MsDbFun
        Private ReadOnly IssuedNo As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A new, closed connection; ConnName is the name of a connection string or an appSettings key ("" or Nothing: SqlDbConnStr).</summary>
        Public Function NewConn(Optional ByVal ConnName As Object = Nothing, Optional ByVal Owner As Object = Nothing) As SqlConnection
            Dim name As String = If(ConnName Is Nothing OrElse CStr(ConnName) = "", "SqlDbConnStr", CStr(ConnName))
            Dim setting = ConfigurationManager.ConnectionStrings(name)
            Dim connStr As String = If(setting IsNot Nothing, setting.ConnectionString, ConfigurationManager.AppSettings(name))
            If connStr Is Nothing Then Throw New ConfigurationErrorsException("No connection string named " & name)
            Return New SqlConnection(connStr)
        End Function

        Public Sub CloseConn(ByRef Conn As SqlConnection)
            If Conn IsNot Nothing Then Conn.Close()
        End Sub

        Public Function GetDbTable(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                                   Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
            Return GetDbTable(NewCommand(SQL, Params), Conn, Transaction, TimeOut)
        End Function

        Public Function GetDbTable(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                                   Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
            Dim dt As New DataTable
            Run(Cmd, Conn, Transaction, TimeOut, Sub(c) Call New SqlDataAdapter(c).Fill(dt))
            Return dt
        End Function

        Public Function GetDbVal(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                                 Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
            Return GetDbVal(NewCommand(SQL, Params), Conn, Transaction, TimeOut)
        End Function

        Public Function GetDbVal(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal Transaction As SqlTransaction) As Object
            Return GetDbVal(NewCommand(SQL, Nothing), Conn, Transaction)
        End Function

        Public Function GetDbVal(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                                 Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
            Dim val As Object = Nothing
            Run(Cmd, Conn, Transaction, TimeOut, Sub(c) val = c.ExecuteScalar())
            Return val
        End Function

        Public Function GetDbExec(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                                  Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Integer
            Return GetDbExec(NewCommand(SQL, Params), Conn, Transaction, TimeOut)
        End Function

        Public Function GetDbExec(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                                  Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Integer
            Dim n As Integer
            Run(Cmd, Conn, Transaction, TimeOut, Sub(c) n = c.ExecuteNonQuery())
            Return n
        End Function

        ''' <summary>The first row as a column-name to value list; an empty list when the query returns no row, so row("col") gives Nothing.</summary>
        Public Function GetDbRow(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                                 Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As SortedList
            Return GetDbRow(NewCommand(SQL, Params), Conn, Transaction, TimeOut)
        End Function

        Public Function GetDbRow(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                                 Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As SortedList
            Dim dt As DataTable = GetDbTable(Cmd, Conn, Transaction, TimeOut)
            Dim row As New SortedList(StringComparer.OrdinalIgnoreCase)
            If dt.Rows.Count = 0 Then Return row
            For Each col As DataColumn In dt.Columns
                row(col.ColumnName) = dt.Rows(0)(col)
            Next
            Return row
        End Function

        ''' <summary>
        ''' Looks for another row of Table whose Field holds Value in the given year. KeyField/NotKey leave out the row being
        ''' edited; AddWhere narrows the rows and NotWhere leaves out more of them. The key of the first such row, or Nothing when the value is free.
        ''' </summary>
        Public Function ChkExistNo(ByVal Table As String, ByVal Field As String, ByVal Value As Object, ByVal YearField As String, ByVal Year As Object,
                                   ByVal AddWhere As String, ByVal KeyField As String, ByVal NotKey As Object, ByVal NotWhere As String,
                                   Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Object
            Dim sql As String = "SELECT TOP 1 " & KeyField & " FROM " & Table & " WHERE " & Field & "=@Value AND " & YearField & "=@Year"
            If AddWhere <> "" Then sql &= " AND (" & AddWhere & ")"
            If Val(NotKey & "") > 0 Then sql &= " AND " & KeyField & "<>@NotKey"
            If NotWhere <> "" Then sql &= " AND NOT (" & NotWhere & ")"
            Dim params As New List(Of SqlParameter) From {New SqlParameter("@Value", Value), New SqlParameter("@Year", Val(Year & "")), New SqlParameter("@NotKey", Val(NotKey & ""))}
            Dim dt As DataTable = GetDbTable(sql, params, Conn, Transaction)
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
        End Function

        ''' <summary>
        ''' The next number of NoField for the year: one past the highest in the table and past the last number handed out here,
        ''' and at least StartNo (a caller reserves a block by passing its last number; 1 when the year has none yet).
        ''' </summary>
        Public Function GetDbTableYearInc(ByVal Table As String, ByVal YearField As String, ByVal Year As Integer, ByVal NoField As String,
                                          Optional ByVal StartNo As Integer = 1, Optional ByVal NoLock As Boolean = False,
                                          Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
            Dim maxNo As Object = GetDbVal("SELECT MAX(" & NoField & ") FROM " & Table & " WHERE " & YearField & "=@Year",
                                           New List(Of SqlParameter) From {New SqlParameter("@Year", Year)}, Conn, Transaction)
            Dim nextNo As Integer = Math.Max(StartNo, If(IsDBNull(maxNo) OrElse maxNo Is Nothing, 1, CInt(maxNo) + 1))
            SyncLock IssuedNo
                Dim key As String = Table & "." & NoField & "." & Year
                If IssuedNo.ContainsKey(key) AndAlso IssuedNo(key) >= nextNo Then nextNo = IssuedNo(key) + 1
                IssuedNo(key) = nextNo
            End SyncLock
            Return nextNo
        End Function

        Private Function NewCommand(ByVal SQL As String, ByVal Params As IEnumerable) As SqlCommand
            Dim cm As New SqlCommand(SQL)
            If Params IsNot Nothing Then
                For Each p As SqlParameter In Params
                    cm.Parameters.Add(CType(CType(p, ICloneable).Clone(), SqlParameter))
                Next
            End If
            Return cm
        End Function

        ''' <summary>
        ''' Runs the command on Conn/Transaction when given, else on the command's own connection, else on a new default one.
        ''' A closed Conn of the caller is opened and left open for the calls that follow on it (its #tables stay); the caller
        ''' closes it. Any other connection that was closed is opened for the call and closed again after it.
        ''' </summary>
        Private Sub Run(ByVal Cmd As SqlCommand, ByVal Conn As SqlConnection, ByVal Transaction As SqlTransaction, ByVal TimeOut As Integer, ByVal work As Action(Of SqlCommand))
            If Conn Is Nothing AndAlso Transaction IsNot Nothing Then Conn = Transaction.Connection
            Dim callersConn As Boolean = Conn IsNot Nothing
            If Conn IsNot Nothing Then
                Cmd.Connection = Conn
                Cmd.Transaction = Transaction
            ElseIf Cmd.Connection Is Nothing Then
                Cmd.Connection = If(Cmd.Transaction IsNot Nothing, Cmd.Transaction.Connection, NewConn())
            End If
            If TimeOut >= 0 Then Cmd.CommandTimeout = TimeOut
            Dim opened As Boolean = Cmd.Connection.State <> ConnectionState.Open
            If opened Then Cmd.Connection.Open()
            Try
                work(Cmd)
            Finally
                If opened AndAlso Not callersConn Then Cmd.Connection.Close()
            End Try
        End Sub
    End Module
End Namespace
