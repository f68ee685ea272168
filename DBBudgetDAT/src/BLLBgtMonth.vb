Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

''' <summary>
''' Each write method builds typed parameters, takes its SQL from DALBgtMonth and runs it through
''' CheckConnection and GetDBVal. GetSelectData returns a table through CreateSqlCommand and
''' GetDBTable.
''' </summary>
Public Class BLLBgtMonth
    ''' <summary>
    ''' The Old* arguments give the key of the row as it stands, and any left at 0 falls back to the
    ''' matching new value. UpdateData is an instance method, while the other three are Shared.
    ''' </summary>
    Public Function UpdateData(ByVal parBgtYear As Int32, ByVal parBgtNo As Int32, _
    Optional ByVal parBgtmMonth As Int32 = 0, Optional ByVal parBgtmMoney As Double = -1, _
    Optional ByVal parOldBgtYear As Int32 = 0, Optional ByVal parOldBgtNo As Int32 = 0, _
    Optional ByVal parOldBgtmMonth As Int32 = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim sql As String
        Dim SqlParametercoll As New ParameterCollection
        Dim myparm As SqlClient.SqlParameter

        ' Both year parameters are SmallInt, so an Int32 year above 32767 fails when the command
        ' runs.
        myparm = New SqlClient.SqlParameter("@parOldBgtYear", SqlDbType.SmallInt, 0)
        myparm.Value = IIf(parOldBgtYear > 0, parOldBgtYear, IIf(parBgtYear > 0, parBgtYear, System.Data.SqlTypes.SqlInt16.Null))
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt, 0)
        myparm.Value = IIf(parBgtYear > 0, parBgtYear, System.Data.SqlTypes.SqlInt16.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parOldBgtNo", SqlDbType.Int, 0)
        ' The nested IIf gives the fallback. An old number of 0 with a new number of 5 sends 5 for
        ' both. Old 3 with new 5 sends 3 and 5, and both at 0 sends NULL twice.
        myparm.Value = IIf(parOldBgtNo > 0, parOldBgtNo, IIf(parBgtNo > 0, parBgtNo, System.Data.SqlTypes.SqlInt32.Null))
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int, 0)
        myparm.Value = IIf(parBgtNo > 0, parBgtNo, System.Data.SqlTypes.SqlInt32.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parOldBgtmMonth", SqlDbType.Int, 0)
        myparm.Value = IIf(parOldBgtmMonth > 0, parOldBgtmMonth, IIf(parBgtmMonth > 0, parBgtmMonth, System.Data.SqlTypes.SqlInt32.Null))
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtmMonth", SqlDbType.Int, 0)
        myparm.Value = IIf(parBgtmMonth > 0, parBgtmMonth, System.Data.SqlTypes.SqlInt32.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtmMoney", SqlDbType.Money, 0)
        ' -1 marks an amount that was not given. 0 and any positive amount are sent as they are,
        ' while -1 or anything lower becomes NULL. For example, 0 stores 0 and -2.5 stores NULL.
        myparm.Value = IIf(parBgtmMoney > -1, parBgtmMoney, System.Data.SqlTypes.SqlMoney.Null)
        SqlParametercoll.Add(myparm)


        ' The statement comes from DALBgtMonth.GetEditSql, so its placeholders must match the
        ' seven parameter names added above.
        sql = DALBgtMonth.GetEditSql
        ' CheckConnection is given the command, transaction and connection together with the
        ' parameters and SQL, and parSqlCm is run afterwards. isNewConn decides whether this call
        ' commits, rolls back and disposes.
        Dim isNewConn As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, SqlParametercoll, sql)
        Try
            ' The return value of GetDBVal is ignored. Success means only that no exception was
            ' raised.
            GetDBVal(parSqlCm)
            If isNewConn Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back before the rethrow, and a caller's transaction
            ' is left for the caller. Both branches rethrow, so "Y" is the only value ever
            ' returned.
            If isNewConn Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If

        Finally
            ' Only objects this call created are released. A caller's command and connection stay
            ' open for later calls in the same transaction.
            If isNewConn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' This follows the same flow as UpdateData with only the four new values and SQL from
    ''' GetInsertSql. The same 0 and -1 rules map values to NULL.
    ''' </summary>
    Public Shared Function InsertData(ByVal parBgtYear As Int32, ByVal parBgtNo As Int32, _
    Optional ByVal parBgtmMonth As Int32 = 0, Optional ByVal parBgtmMoney As Double = -1, _
    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim sql As String
        Dim SqlParametercoll As New ParameterCollection
        Dim myparm As SqlClient.SqlParameter


        myparm = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt, 0)
        myparm.Value = IIf(parBgtYear > 0, parBgtYear, System.Data.SqlTypes.SqlInt16.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int, 0)
        myparm.Value = IIf(parBgtNo > 0, parBgtNo, System.Data.SqlTypes.SqlInt32.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtmMonth", SqlDbType.Int, 0)
        myparm.Value = IIf(parBgtmMonth > 0, parBgtmMonth, System.Data.SqlTypes.SqlInt32.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtmMoney", SqlDbType.Money, 0)
        myparm.Value = IIf(parBgtmMoney > -1, parBgtmMoney, System.Data.SqlTypes.SqlMoney.Null)
        SqlParametercoll.Add(myparm)


        sql = DALBgtMonth.GetInsertSql
        Dim isNewConn As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, SqlParametercoll, sql)
        Try
            GetDBVal(parSqlCm)
            If isNewConn Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If isNewConn Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If

        Finally
            If isNewConn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    Public Shared Function DeleteData(ByVal parBgtYear As Int32, ByVal parBgtNo As Int32, _
      Optional ByVal parBgtmMonth As Int32 = 0, Optional ByVal parBgtmMoney As Double = -1, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim sql As String
        Dim SqlParametercoll As New ParameterCollection
        Dim myparm As SqlClient.SqlParameter


        myparm = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt, 0)
        myparm.Value = IIf(parBgtYear > 0, parBgtYear, System.Data.SqlTypes.SqlInt16.Null)
        SqlParametercoll.Add(myparm)


        myparm = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int, 0)
        myparm.Value = IIf(parBgtNo > 0, parBgtNo, System.Data.SqlTypes.SqlInt32.Null)
        SqlParametercoll.Add(myparm)


        ' Here the month is SmallInt, while UpdateData and InsertData send it as Int.
        myparm = New SqlClient.SqlParameter("@parBgtmMonth", SqlDbType.SmallInt, 0)
        myparm.Value = IIf(parBgtmMonth > 0, parBgtmMonth, System.Data.SqlTypes.SqlInt16.Null)
        SqlParametercoll.Add(myparm)


        ' GetDeleteSql gets 0 as its first argument along with the bgtNo and month, while
        ' @parBgtYear is still supplied in the parameter set.
        sql = DALBgtMonth.GetDeleteSql(0, parBgtNo, parBgtmMonth)
        Dim isNewConn As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, SqlParametercoll, sql)
        Try
            GetDBVal(parSqlCm)
            If isNewConn Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If isNewConn Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If

        Finally
            If isNewConn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    Public Shared Function GetSelectData(Optional ByVal parBgtYear As Int32 = 0, Optional ByVal parBgtNo As Int32 = 0, _
 Optional ByVal parSelectTxt As String = Nothing, _
 Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
 Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
 Optional ByRef parCn As System.Data.SqlClient.SqlConnection = Nothing _
 , Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As DataTable

        Try
            Dim sql As String
            Dim SqlParametercoll As New ParameterCollection
            Dim myparm As System.Data.SqlClient.SqlParameter
            Try
                '生成查询语句
                If parBgtYear > 0 Then
                    ' A year of 0 adds no @parBgtYear parameter, so the SQL from GetSelectSql,
                    ' which also receives 0, must not use that placeholder.
                    myparm = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt, 0)
                    myparm.Value = parBgtYear
                    SqlParametercoll.Add(myparm)
                End If
                If parBgtNo > 0 Then
                    myparm = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int, 0)
                    myparm.Value = parBgtNo
                    SqlParametercoll.Add(myparm)
                End If
                ' The builder gets 0 for its second and fourth arguments. parSelectTxt,
                ' parWhereTxt and parOrderTxt are passed as written.
                sql = DALBgtMonth.GetSelectSql(parBgtYear, 0, parBgtNo, 0, _
                        parSelectTxt, _
                    parWhereTxt, parOrderTxt)
                ' The caller's command, connection and transaction, or Nothing, go to
                ' CreateSqlCommand with the SQL and parameters. The table that GetDBTable returns
                ' is handed back directly.
                Return GetDBTable(CreateSqlCommand(sql, SqlParametercoll, parSqlCm, parCn, parTrans))
            Catch ex As System.Exception
                Throw ex
            End Try
        Finally
            ' The connection is closed unless a transaction was passed in, so a caller's open
            ' transaction keeps its connection. This runs on success and on failure.
            If parTrans Is Nothing Then CloseCn(parCn)
        End Try
    End Function
End Class
