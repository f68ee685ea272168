' Stands in for the outside library MyDBTools (DBSQLTool): the SQL Server helpers the parts call,
' written from their call sites. Commands run for real on SqlClient connections opened from the
' connection string named in the configuration ("SqlDbConnStr" unless a name is given).
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports MyDBTools.DBBaseTool

Namespace MyDBTools
    Public Module DBSQLTool
        Public Const DefaultConnName As String = "SqlDbConnStr"

        ''' <summary>A new, closed connection for the named connection string (the default one when no name is given).</summary>
        Public Function NewCn(Optional ByVal connName As String = Nothing) As SqlConnection
            If String.IsNullOrEmpty(connName) Then connName = DefaultConnName
            Dim setting = ConfigurationManager.ConnectionStrings(connName)
            If setting Is Nothing Then Throw New ConfigurationErrorsException("No connection string named " & connName)
            Return New SqlConnection(setting.ConnectionString)
        End Function

        ''' <summary>
        ''' A parameter for the SQL text: a bare column name becomes @par + name, a name with @ is kept. A date given as text in
        ''' SQL Server's unseparated form (yyyyMMdd, optionally with a time) is read as that date for a date-typed parameter.
        ''' </summary>
        Public Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            If Not parName.StartsWith("@") Then parName = "@par" & parName
            Dim p As New SqlParameter(parName, parType)
            Dim d As Date
            If TypeOf parValue Is String AndAlso (parType = SqlDbType.DateTime OrElse parType = SqlDbType.SmallDateTime OrElse parType = SqlDbType.Date OrElse parType = SqlDbType.DateTime2) AndAlso
               Date.TryParseExact(CStr(parValue).Trim(), {"yyyyMMdd", "yyyyMMdd HH:mm", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then parValue = d
            p.Value = If(parValue Is Nothing, CObj(DBNull.Value), parValue)
            Return p
        End Function

        ''' <summary>
        ''' Makes sure a connection and a transaction exist, and loads the SQL and its parameters into the command.
        ''' True when it began the transaction itself: the caller then commits or rolls back and closes.
        ''' </summary>
        Public Function CheckConnection(ByRef sqlCm As SqlCommand, ByRef sqlTrans As SqlTransaction, ByRef sqlCn As SqlConnection,
                                        Optional ByVal sqlParams As ParameterCollection = Nothing, Optional ByVal sqlTxt As String = Nothing) As Boolean
            Dim opened As Boolean = CheckConnection(sqlTrans, sqlCn)
            If sqlCm Is Nothing Then sqlCm = New SqlCommand
            sqlCm.Connection = sqlCn
            sqlCm.Transaction = sqlTrans
            If sqlTxt IsNot Nothing Then sqlCm.CommandText = sqlTxt
            If sqlParams IsNot Nothing Then LoadParameters(sqlCm, sqlParams)
            Return opened
        End Function

        Public Function CheckConnection(ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction, ByRef sqlCm As SqlCommand,
                                        Optional ByVal sqlParams As ParameterCollection = Nothing, Optional ByVal sqlTxt As String = Nothing) As Boolean
            Return CheckConnection(sqlCm, sqlTrans, sqlCn, sqlParams, sqlTxt)
        End Function

        ''' <summary>
        ''' For a read, with no transaction of its own: the command's transaction and connection when it has one, else cn (the
        ''' default connection when none), opened when closed, with the command made or pointed at it. True when it opened the connection.
        ''' </summary>
        Public Function CheckConnection(ByRef sqlCm As SqlCommand, ByRef sqlCn As SqlConnection) As Boolean
            If sqlCm IsNot Nothing AndAlso sqlCm.Transaction IsNot Nothing Then
                sqlCn = sqlCm.Transaction.Connection
                sqlCm.Connection = sqlCn
                Return False
            End If
            If sqlCn Is Nothing Then sqlCn = NewCn()
            Dim opened As Boolean = sqlCn.State <> ConnectionState.Open
            If opened Then sqlCn.Open()
            If sqlCm Is Nothing Then sqlCm = New SqlCommand
            sqlCm.Connection = sqlCn
            Return opened
        End Function

        Public Function CheckConnection(ByRef sqlTrans As SqlTransaction, ByRef sqlCn As SqlConnection) As Boolean
            If sqlTrans IsNot Nothing Then
                If sqlCn Is Nothing Then sqlCn = sqlTrans.Connection
                Return False
            End If
            If sqlCn Is Nothing Then sqlCn = NewCn()
            If sqlCn.State <> ConnectionState.Open Then sqlCn.Open()
            sqlTrans = sqlCn.BeginTransaction()
            Return True
        End Function

        Public Function CheckConnection(ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction) As Boolean
            Return CheckConnection(sqlTrans, sqlCn)
        End Function

        ''' <summary>A command holding the SQL and a copy of the parameters, on the given connection and transaction (the default connection when none).</summary>
        Public Function CreateSqlCommand(ByVal sqlTxt As String, ByVal sqlParams As ParameterCollection, Optional ByRef sqlCm As SqlCommand = Nothing,
                                         Optional ByRef sqlCn As SqlConnection = Nothing, Optional ByRef sqlTrans As SqlTransaction = Nothing) As SqlCommand
            If sqlCm Is Nothing Then sqlCm = New SqlCommand
            If sqlCn Is Nothing AndAlso sqlTrans IsNot Nothing Then sqlCn = sqlTrans.Connection
            sqlCm.Connection = If(sqlCn, NewCn())
            sqlCm.Transaction = sqlTrans
            sqlCm.CommandText = sqlTxt
            LoadParameters(sqlCm, sqlParams)
            Return sqlCm
        End Function

        <Extension>
        Public Function GetDBTable(ByRef sqlCm As SqlCommand, Optional ByVal tableName As String = Nothing) As DataTable
            Dim dt As New DataTable
            Run(sqlCm, Sub(c) dt.Load(c.ExecuteReader()))
            If tableName IsNot Nothing Then dt.TableName = tableName
            Return dt
        End Function

        Public Function GetDBTable(ByVal sqlTxt As String, Optional ByVal sqlParams As ParameterCollection = Nothing,
                                   Optional ByRef sqlCn As SqlConnection = Nothing, Optional ByRef sqlTrans As SqlTransaction = Nothing) As DataTable
            Return GetDBTable(NewCommand(sqlTxt, sqlParams, sqlCn, sqlTrans))
        End Function

        <Extension>
        Public Function GetDBVal(ByRef sqlCm As SqlCommand) As Object
            Dim val As Object = Nothing
            Run(sqlCm, Sub(c) val = c.ExecuteScalar())
            Return val
        End Function

        Public Function GetDBVal(ByVal sqlTxt As String, Optional ByVal sqlParams As ParameterCollection = Nothing,
                                 Optional ByRef sqlCn As SqlConnection = Nothing, Optional ByRef sqlTrans As SqlTransaction = Nothing) As Object
            Return GetDBVal(NewCommand(sqlTxt, sqlParams, sqlCn, sqlTrans))
        End Function

        Public Function GetDBExec(ByRef sqlCm As SqlCommand) As Integer
            Dim n As Integer
            Run(sqlCm, Sub(c) n = c.ExecuteNonQuery())
            Return n
        End Function

        ''' <summary>Runs the command on the given connection and transaction (its own when they are Nothing); timeOut >= 0 sets its time-out.</summary>
        Public Function GetDBExec(ByRef sqlCm As SqlCommand, ByVal sqlCn As SqlConnection, ByVal sqlTrans As SqlTransaction, ByVal timeOut As Integer) As Integer
            If sqlCn IsNot Nothing OrElse sqlTrans IsNot Nothing Then
                sqlCm.Connection = If(sqlCn, sqlTrans.Connection)
                sqlCm.Transaction = sqlTrans
            End If
            If timeOut >= 0 Then sqlCm.CommandTimeout = timeOut
            Return GetDBExec(sqlCm)
        End Function

        Public Function GetDBExec(ByVal sqlTxt As String, ByVal sqlCn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
            Return GetDBExec(NewCommand(sqlTxt, Nothing, sqlCn, sqlTrans))
        End Function

        Public Function GetDBExec(ByVal sqlTxt As String, Optional ByVal sqlParams As ParameterCollection = Nothing,
                                  Optional ByVal sqlCn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
            Return GetDBExec(NewCommand(sqlTxt, sqlParams, sqlCn, sqlTrans))
        End Function

        Public Function GetDBExecNonQuery(ByRef sqlCm As SqlCommand) As Integer
            Return GetDBExec(sqlCm)
        End Function

        ''' <summary>Closes the connection; a transaction still pending on it is rolled back, and the command is disposed.</summary>
        Public Sub CloseCn(ByRef sqlCn As SqlConnection)
            If sqlCn IsNot Nothing Then sqlCn.Close()
        End Sub

        Public Sub CloseCn(ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction)
            If sqlTrans IsNot Nothing AndAlso sqlTrans.Connection IsNot Nothing Then sqlTrans.Rollback()
            CloseCn(sqlCn)
        End Sub

        Public Sub CloseCn(ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction, ByRef sqlCm As SqlCommand)
            If sqlCm IsNot Nothing Then sqlCm.Dispose()
            CloseCn(sqlCn, sqlTrans)
        End Sub

        Public Sub CloseCn(ByRef sqlCn As SqlConnection, ByRef sqlCm As SqlCommand, ByRef sqlTrans As SqlTransaction)
            CloseCn(sqlCn, sqlTrans, sqlCm)
        End Sub

        Friend Function NewCommand(ByVal sqlTxt As String, ByVal sqlParams As IEnumerable, ByVal sqlCn As SqlConnection, ByVal sqlTrans As SqlTransaction) As SqlCommand
            If sqlCn Is Nothing AndAlso sqlTrans IsNot Nothing Then sqlCn = sqlTrans.Connection
            Dim cm As New SqlCommand(sqlTxt, If(sqlCn, NewCn()), sqlTrans)
            LoadParameters(cm, sqlParams)
            Return cm
        End Function

        Friend Sub LoadParameters(ByVal cm As SqlCommand, ByVal sqlParams As IEnumerable)
            cm.Parameters.Clear()
            If sqlParams Is Nothing Then Exit Sub
            For Each p As SqlParameter In sqlParams
                cm.Parameters.Add(CType(CType(p, ICloneable).Clone(), SqlParameter))
            Next
        End Sub

        ''' <summary>Runs the command on its connection, opening it (and closing it again) when it is closed; a command without a connection gets the default one.</summary>
        Friend Sub Run(ByVal cm As SqlCommand, ByVal work As Action(Of SqlCommand))
            If cm.Connection Is Nothing Then cm.Connection = If(cm.Transaction IsNot Nothing, cm.Transaction.Connection, NewCn())
            Dim opened As Boolean = cm.Connection.State <> ConnectionState.Open
            If opened Then cm.Connection.Open()
            Try
                work(cm)
            Finally
                If opened Then cm.Connection.Close()
            End Try
        End Sub
    End Module
End Namespace
