Imports System.Data.SqlClient
Imports ToolsFun
Imports MyDBTools
Imports MyDBTools.DBSQLTool
''' <summary>
''' Inserts, updates, deletes and queries rows of the actMainAtt table using parameterized SQL. Each
''' write method turns its arguments into SqlParameters, sending most numbers that are not above 0
''' and any empty or missing string as database NULL. It pairs them with SQL text from the matching
''' Get...Sql builder and passes both, with the optional command, connection and transaction, to
''' CheckConnection. When CheckConnection returns True, the write method commits or rolls back and
''' then disposes the command and connection itself. Otherwise the caller's transaction stays open
''' for the caller to finish. GetSelectData and GetSelectSql add a filter and a parameter only for
''' the keys that are supplied, and return the matching rows as a DataTable.
''' </summary>
Public Class ActMainAtt
    '**
    ' * UpdateData
    ' *
    ' * @param  integer $parAcmYear
    ' * @param  integer $parAcmNo
    ' * @param  integer $parAcmNo1
    ' * @param  integer $parAttNo
    ' * @param  string $parAtkCode
    ' * @param  string $parAtmCode
    ' * @param  integer $parAtdNo
    ' * @param  string $parAtkName
    ' * @param  string $parAtmName
    ' * @param  string $parAtdNameHtml
    ' * @param  string $parAcmAttContent
    ' * @param  string $parAcmAttMemo
    ' * @param  integer $parAcmAttOrderNo
    ' * @return string
    ' *     
    ' * @throws Exception
    ' */
    Public Overloads Shared Function UpdateData(ByVal parAcmYear As Integer _
                                                , ByVal parAcmNo As Integer _
                                                , ByVal parAcmNo1 As Integer _
                                                , ByVal parAttNo As Integer _
                                                , ByVal parAtkCode As String _
                                                , Optional ByVal parAtmCode As String = Nothing _
                                                , Optional ByVal parAtdNo As Integer = Nothing _
                                                , Optional ByVal parAtkName As String = Nothing _
                                                , Optional ByVal parAtmName As String = Nothing _
                                                , Optional ByVal parAtdNameHtml As String = Nothing _
                                                , Optional ByVal parAcmAttContent As String = Nothing _
                                                , Optional ByVal parAcmAttMemo As String = Nothing _
                                                , Optional ByVal parAcmAttOrderNo As Integer = Nothing _
                                                , Optional ByVal parOldAcmYear As Integer = Nothing _
                                                , Optional ByVal parOldAcmNo As Integer = Nothing _
                                                , Optional ByVal parOldAcmNo1 As Integer = Nothing _
                                                , Optional ByVal parOldAttNo As Integer = Nothing _
                                                , Optional ByVal parOldAtkCode As String = Nothing _
                                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '------------------------------------------------------------------------------------------
        '設所需資料庫參數
        '------------------------------------------------------------------------------------------
        Dim Parameters As New DBBaseTool.ParameterCollection

        ' One variable is reused for every parameter, but each New SqlParameter is a fresh object
        ' before it is added, so reassigning it never changes a parameter already in the
        ' collection.
        Dim parDbCtl As SqlParameter

        parDbCtl = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt)
        ' Each key has an old and a new parameter, and the old ones feed the Where clause of
        ' GetEditSql. An omitted Optional Integer arrives as 0, so when no old value above 0 is
        ' given the new one is used, and the row is found by its new key and left with the same
        ' key. Example: parAcmYear=5 and parOldAcmYear=0 give @parOldAcmYear=5; 0 in both gives
        ' NULL.
        parDbCtl.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        ' Year, acmNo1, attNo, atdNo and the order numbers are sent as SmallInt, so their values
        ' must fit that type (at most 32767); acmNo alone is sent as Int.
        parDbCtl = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parOldAcmNo", SqlDbType.Int)
        parDbCtl.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parDbCtl.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parOldAcmNo1", SqlDbType.SmallInt)
        ' acmNo1 follows a different rule: the new value is kept whenever it is 0 or more, and
        ' only negatives become NULL, but the old value must be above 0 to be used. Example:
        ' parOldAcmNo1=0 with parAcmNo1=3 gives @parOldAcmNo1=3, because an old value of 0 counts
        ' as not given.
        parDbCtl.Value = IIf(parOldAcmNo1 > 0, parOldAcmNo1, IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null))
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parOldAttNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parOldAttNo > 0, parOldAttNo, IIf(parAttNo > 0, parAttNo, SqlTypes.SqlInt16.Null))
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAttNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAttNo > 0, parAttNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parOldAtkCode", SqlDbType.VarChar)
        ' For strings, VB's <> Nothing treats Nothing and "" alike, so an empty old code falls
        ' back to the new code just as a missing one does; if both are empty, @parOldAtkCode is
        ' DBNull.
        parDbCtl.Value = IIf(parOldAtkCode <> Nothing, parOldAtkCode, IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value))
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtkCode", SqlDbType.VarChar)
        parDbCtl.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        ' GetEditSql assigns every column, so any optional argument left out (empty string, or 0
        ' for atdNo and acmAttOrderNo) writes NULL over the stored value. A partial update
        ' therefore clears the columns it does not pass.
        parDbCtl = New SqlParameter("@parAtmCode", SqlDbType.VarChar)
        parDbCtl.Value = IIf(parAtmCode <> Nothing, parAtmCode, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtdNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAtdNo > 0, parAtdNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtkName", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtkName <> Nothing, parAtkName, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtmName", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtmName <> Nothing, parAtmName, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtdNameHtml", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtdNameHtml <> Nothing, parAtdNameHtml, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttContent", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAcmAttContent <> Nothing, parAcmAttContent, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttMemo", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAcmAttMemo <> Nothing, parAcmAttMemo, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttOrderNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmAttOrderNo > 0, parAcmAttOrderNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        'conn ?
        Dim pSelf As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Parameters,
                                               GetEditSql())

        '------------------------------------------------------------------------------------------
        '用交易方式處理資料
        '------------------------------------------------------------------------------------------
        Try
            ' Runs the command that CheckConnection set up with this SQL and these parameters; any
            ' exception skips the commit below and goes to the Catch.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' The commit happens only when this call owns the transaction. A caller-supplied
            ' transaction is left uncommitted so the caller can commit it together with its other
            ' work.
            If pSelf Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If pSelf Then
                ' With its own transaction, this call undoes the failed update before passing the
                ' exception on. With a caller's transaction nothing is rolled back here, so the
                ' caller must roll back.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If pSelf Then
                ' Runs after both commit and rollback, but only when this call owns the objects. A
                ' caller's command and connection stay open for further use.
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

        ' "Y" is reached only when no exception was raised; failures never return a value, they
        ' throw.
        Return "Y"
    End Function

    '**
    ' * InsertData
    ' *
    ' * @param  integer $parAcmYear
    ' * @param  integer $parAcmNo
    ' * @param  integer $parAcmNo1
    ' * @param  integer $parAttNo
    ' * @param  string $parAtkCode
    ' * @param  string $parAtmCode
    ' * @param  integer $parAtdNo
    ' * @param  string $parAtkName
    ' * @param  string $parAtmName
    ' * @param  string $parAtdNameHtml
    ' * @param  string $parAcmAttContent
    ' * @param  string $parAcmAttMemo
    ' * @param  integer $parAcmAttOrderNo
    ' * @return string Y:OK
    ' *
    ' * @throws Exception
    ' */
    Public Overloads Shared Function InsertData(ByVal parAcmYear As Integer _
                                                , ByVal parAcmNo As Integer _
                                                , ByVal parAcmNo1 As Integer _
                                                , ByVal parAttNo As Integer _
                                                , ByVal parAtkCode As String _
                                                , Optional ByVal parAtmCode As String = Nothing _
                                                , Optional ByVal parAtdNo As Integer = Nothing _
                                                , Optional ByVal parAtkName As String = Nothing _
                                                , Optional ByVal parAtmName As String = Nothing _
                                                , Optional ByVal parAtdNameHtml As String = Nothing _
                                                , Optional ByVal parAcmAttContent As String = Nothing _
                                                , Optional ByVal parAcmAttMemo As String = Nothing _
                                                , Optional ByVal parAcmAttOrderNo As Integer = Nothing _
                                                , Optional ByVal parAcmAtkOrderNo As Integer = Nothing _
                                                , Optional ByVal parAcmAtmOrderNo As Integer = Nothing _
                                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '------------------------------------------------------------------------------------------
        '設所需資料庫參數
        '------------------------------------------------------------------------------------------
        Dim Parameters As New DBBaseTool.ParameterCollection

        ' Same parameter pattern as UpdateData, but with no old-key parameters, and with two extra
        ' order numbers that only GetInsertSql uses.
        Dim parDbCtl As SqlParameter

        parDbCtl = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parDbCtl.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        ' acmNo1 is sent as given, with no NULL mapping, so 0 is stored as 0 and a negative value
        ' is sent unchanged instead of as NULL.
        parDbCtl.Value = parAcmNo1
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAttNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAttNo > 0, parAttNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtkCode", SqlDbType.VarChar)
        parDbCtl.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtmCode", SqlDbType.VarChar)
        parDbCtl.Value = IIf(parAtmCode <> Nothing, parAtmCode, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtdNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAtdNo > 0, parAtdNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtkName", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtkName <> Nothing, parAtkName, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtmName", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtmName <> Nothing, parAtmName, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAtdNameHtml", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAtdNameHtml <> Nothing, parAtdNameHtml, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttContent", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAcmAttContent <> Nothing, parAcmAttContent, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttMemo", SqlDbType.NVarChar)
        parDbCtl.Value = IIf(parAcmAttMemo <> Nothing, parAcmAttMemo, DBNull.Value)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAttOrderNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmAttOrderNo > 0, parAcmAttOrderNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        ' Both extra order numbers follow the rule of above 0 or NULL. They appear in GetInsertSql
        ' but not in GetEditSql, so UpdateData never changes them once a row is inserted.
        parDbCtl = New SqlParameter("@parAcmAtkOrderNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmAtkOrderNo > 0, parAcmAtkOrderNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmAtmOrderNo", SqlDbType.SmallInt)
        parDbCtl.Value = IIf(parAcmAtmOrderNo > 0, parAcmAtmOrderNo, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        'conn ?
        Dim pSelf As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Parameters,
                                               GetInsertSql())

        '------------------------------------------------------------------------------------------
        '用交易方式處理資料
        '------------------------------------------------------------------------------------------
        Try
            ' Same ownership rules as UpdateData: commit, rollback and disposal happen here only
            ' when CheckConnection returned True.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            If pSelf Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If pSelf Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If pSelf Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

        Return "Y"
    End Function

    '**
    ' * DeleteData
    ' *
    ' * @param  integer $parAcmYear
    ' * @param  integer $parAcmNo
    ' * @param  integer $parAcmNo1
    ' * @param  integer $parAttNo
    ' * @param  string $parAtkCode
    ' * @param  object  SqlCommand(Optional)
    ' * @return string Y:OK
    ' *
    ' * @throws Exception
    ' */
    Public Overloads Shared Function DeleteData(ByVal parAcmYear As Integer _
                                                , ByVal parAcmNo As Integer _
                                                , ByVal parAcmNo1 As Integer _
                                                , Optional ByVal parAttNo As Integer = Nothing _
                                                , Optional ByVal parAtkCode As String = Nothing _
                                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '------------------------------------------------------------------------------------------
        '設所需資料庫參數
        '------------------------------------------------------------------------------------------
        Dim Parameters As New DBBaseTool.ParameterCollection

        ' Year, number and acmNo1 are always sent and always filtered on. attNo and atkCode are
        ' optional and only narrow the delete further.
        Dim parDbCtl As SqlParameter

        parDbCtl = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' A 0 here sends NULL, and under SQL Server's default ANSI_NULLS setting "acmYear = NULL"
        ' is never true, so such a call deletes no rows.
        parDbCtl.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo", SqlDbType.Int)
        parDbCtl.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        parDbCtl = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        parDbCtl.Value = parAcmNo1
        Parameters.Add(DirectCast(parDbCtl, IDataParameter))

        ' Parameters are added under the same tests that GetDeleteSql uses to add its clauses, so
        ' the parameter list and the placeholders match; change both together. Example: parAttNo=0
        ' with a non-empty code deletes every row with that year, number, acmNo1 and code,
        ' whatever its attNo.
        If parAttNo > 0 Then
            parDbCtl = New SqlParameter("@parAttNo", SqlDbType.SmallInt)
            parDbCtl.Value = IIf(parAttNo > 0, parAttNo, SqlTypes.SqlInt16.Null)
            Parameters.Add(DirectCast(parDbCtl, IDataParameter))
        End If

        ' An empty string counts as Nothing here, so passing "" does not filter on atkCode.
        If parAtkCode <> Nothing Then
            parDbCtl = New SqlParameter("@parAtkCode", SqlDbType.VarChar)
            parDbCtl.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
            Parameters.Add(DirectCast(parDbCtl, IDataParameter))
        End If

        'conn ?
        Dim pSelf As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Parameters,
                                               GetDeleteSql(parAcmYear, parAcmNo, parAcmNo1, parAttNo, parAtkCode))

        '------------------------------------------------------------------------------------------
        '用交易方式處理資料
        '------------------------------------------------------------------------------------------
        Try
            ' Runs the delete through MsDbFun.GetDbExec, with commit, rollback and disposal
            ' following the same pSelf rules as the other write methods.
            MsDbFun.GetDbExec(parSqlCm, Nothing, Nothing, -1)
            If pSelf Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If pSelf Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If pSelf Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

        Return "Y"
    End Function

    '**
    ' * GetSelectData
    ' *
    ' * @param  integer $parAcmYear
    ' * @param  integer $parAcmNo
    ' * @param  integer $parAcmNo1
    ' * @param  integer $parAttNo
    ' * @param  string $parAtkCode
    ' * @param  object  SqlCommand(Optional)
    ' * @return DataTable
    ' *
    ' * @throws Exception
    ' */
    Public Overloads Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing _
                                                   , Optional ByVal parAcmNo As Integer = Nothing _
                                                   , Optional ByVal parAcmNo1 As Integer = Nothing _
                                                   , Optional ByVal parAttNo As Integer = Nothing _
                                                   , Optional ByVal parAtkCode As String = Nothing _
                                                   , Optional ByVal parSelectTxt As String = Nothing _
                                                   , Optional ByVal parWhereTxt As String = Nothing _
                                                   , Optional ByVal parOrderTxt As String = Nothing _
                                                   , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                   , Optional ByRef parCn As SqlConnection = Nothing _
                                                   , Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        ' The query runs on a new command built from only the SQL text and these parameters;
        ' parSqlCm and parTrans are not passed to it. The Finally calls CloseConn on parCn whether
        ' the query succeeds or fails.
        Try
            '取得SQL參數
            Dim Parameters As New DBBaseTool.ParameterCollection

            ' Each filter parameter is added under the same test GetSelectSql uses to add its
            ' placeholder, keeping names and placeholders in step.
            If parAcmYear > 0 Then
                Dim ParDbCtl As New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
                ParDbCtl.Value = parAcmYear
                Parameters.Add(DirectCast(ParDbCtl, IDataParameter))
            End If

            If parAcmNo > 0 Then
                Dim ParDbCtl As New SqlParameter("@parAcmNo", SqlDbType.Int)
                ParDbCtl.Value = parAcmNo
                Parameters.Add(DirectCast(ParDbCtl, IDataParameter))
            End If

            ' The test here is "> -1", so the default 0 still adds @parAcmNo1, while GetSelectSql
            ' filters on acmNo1 only when it is above 0. An acmNo1 of 0 therefore sends the
            ' parameter but applies no filter.
            If parAcmNo1 > -1 Then
                Dim ParDbCtl As New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
                ParDbCtl.Value = parAcmNo1
                Parameters.Add(DirectCast(ParDbCtl, IDataParameter))
            End If

            If parAttNo > 0 Then
                Dim ParDbCtl As New SqlParameter("@parAttNo", SqlDbType.SmallInt)
                ParDbCtl.Value = parAttNo
                Parameters.Add(DirectCast(ParDbCtl, IDataParameter))
            End If

            ' As elsewhere, both Nothing and "" skip the atkCode filter.
            If parAtkCode <> Nothing Then
                Dim ParDbCtl As New SqlParameter("@parAtkCode", SqlDbType.VarChar)
                ParDbCtl.Value = parAtkCode
                Parameters.Add(DirectCast(ParDbCtl, IDataParameter))
            End If

            '取得SQL指令
            Dim SQLCmd As String = GetSelectSql(parAcmYear, parAcmNo, parAcmNo1, parAttNo, parAtkCode, parSelectTxt, parWhereTxt, parOrderTxt)
            '執行SQL指令
            Return MsDbFun.GetDbTable(DBSQLTool.CreateSqlCommand(SQLCmd, Parameters, Nothing, Nothing, Nothing), Nothing, Nothing, -1)

        Catch ex As Exception '錯誤處理
            Throw ex
        Finally
            ' Runs after both return and throw, so the connection argument is handed to CloseConn
            ' on every path.
            MsDbFun.CloseConn(parCn)
        End Try
    End Function

    '**
    ' * 取得[刪除]SQL指令
    ' * @return String SQL指令
    ' */
    Public Shared Function GetDeleteSql(ByVal parAcmYear As Integer _
                                        , ByVal parAcmNo As Integer _
                                        , ByVal parAcmNo1 As Integer _
                                        , Optional ByVal parAttNo As Integer = Nothing _
                                        , Optional ByVal parAtkCode As String = Nothing) As String
        '@parAcmYear as smallint, @parAcmNo as int, @parAcmNo1 as smallint, @parAttNo as smallint
        '@parAtkCode as varchar[20]
        Dim SQLCmd As String = " Delete From  actMainAtt" & vbCrLf & _
                               "               Where 1=1 " & vbCrLf & _
                               "                   And acmYear = @paracmYear" & vbCrLf & _
                               "                   And acmNo = @paracmNo" & vbCrLf & _
                               "                   And acmNo1 = @paracmNo1" & vbCrLf
        ' The base text always filters on the three required keys, and the optional clauses are
        ' appended under the same tests DeleteData uses for its parameters. Example: parAttNo=3
        ' with no code adds only "And attNo = @parattNo".
        If parAttNo > 0 Then
            SQLCmd &= "                   And attNo = @parattNo" & vbCrLf
        End If

        ' Nothing and "" both skip this clause.
        If parAtkCode <> Nothing Then
            SQLCmd &= "                   And atkCode = @paratkCode" & vbCrLf
        End If
        ' Each appended clause ends in vbCrLf, so the next clause starts on its own line.
        Return SQLCmd
    End Function

    '**
    ' * 取得[修改]SQL指令
    ' * @return String SQL指令
    ' */
    Public Shared Function GetEditSql() As String
        '@parAcmYear as smallint, @parAcmNo as int, @parAcmNo1 as smallint, @parAttNo as smallint
        '@parAtdNo as smallint
        '@parAtmCode as varchar[20]
        '@parAtkCode as varchar[20]
        '@parAtkName as nvarchar[500]
        '@parAtmName as nvarchar[500]
        '@parAtdNameHtml as nvarchar[500]
        '@parAcmAttContent as nvarchar(max), @parAcmAttMemo as nvarchar[500], @parAcmAttOrderNo as smallint
        Dim SQLCmd As String = " Update actMainAtt Set " & vbCrLf & _
                               "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
                               ", acmNo1 = @paracmNo1, attNo = @parattNo " & vbCrLf & _
                               ", atkCode = @paratkCode, atmCode = @paratmCode " & vbCrLf & _
                               ", atdNo = @paratdNo, atkName = @paratkName " & vbCrLf & _
                               ", atmName = @paratmName, atdNameHtml = @paratdNameHtml " & vbCrLf & _
                               ", acmAttContent = @paracmAttContent, acmAttMemo = @paracmAttMemo, acmAttOrderNo = @paracmAttOrderNo " & vbCrLf & _
               "                    Where 1=1 " & vbCrLf & _
               "                And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf & _
               "                And acmNo1 = @parOldacmNo1 And attNo = @parOldattNo" & vbCrLf & _
               "                And atkCode = @parOldatkCode" & vbCrLf
        ' The Set list writes every column, key columns included, while the Where matches on the
        ' @parOld... parameters. Example: @parattNo=2 and @parOldattNo=5 move the row with attNo 5
        ' to attNo 2. When the old values fall back to the new ones, the keys are rewritten
        ' unchanged.
        Return SQLCmd
    End Function

    '**
    ' * 取得[新增]SQL指令
    ' * @return String SQL指令
    ' */
    Public Shared Function GetInsertSql() As String
        '@parAcmYear as smallint, @parAcmNo as int, @parAcmNo1 as smallint, @parAttNo as smallint
        '@parAtdNo as smallint
        '@parAtmCode as varchar[20]
        '@parAtkCode as varchar[20]
        '@parAtkName as nvarchar[500]
        '@parAtmName as nvarchar[500]
        '@parAtdNameHtml as nvarchar[500]
        '@parAcmAttContent as nvarchar(max), @parAcmAttMemo as nvarchar[500], @parAcmAttOrderNo as smallint
        Dim SQLCmd As String = " Insert Into actMainAtt ( " & vbCrLf & _
                               "acmYear , acmNo , acmNo1" & vbCrLf & _
                               " , attNo , atkCode , atmCode" & vbCrLf & _
                               " , atdNo , atkName , atmName" & vbCrLf & _
                               " , atdNameHtml , acmAttContent , acmAttMemo" & vbCrLf & _
                               " , acmAttOrderNo, acmAtkOrderNo, acmAtmOrderNo " & vbCrLf & _
                               "                                  ) Values (" & vbCrLf & _
                               "@paracmYear , @paracmNo , @paracmNo1" & vbCrLf & _
                               " , @parattNo , @paratkCode , @paratmCode" & vbCrLf & _
                               " , @paratdNo , @paratkName , @paratmName" & vbCrLf & _
                               " , @paratdNameHtml , @paracmAttContent , @paracmAttMemo" & vbCrLf & _
                               " , @paracmAttOrderNo, @parAcmAtkOrderNo, @parAcmAtmOrderNo " & vbCrLf & _
                               "                            )"
        ' The fifteen columns and fifteen placeholders are listed in the same order and match the
        ' fifteen parameters InsertData adds; a column added here needs a parameter there.
        Return SQLCmd
    End Function

    '**
    ' * 取得[查詢]SQL指令
    ' * @return String SQL指令
    ' */
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = Nothing _
                                        , Optional ByVal paracmNo As Integer = Nothing _
                                        , Optional ByVal paracmNo1 As Integer = Nothing _
                                        , Optional ByVal parattNo As Integer = Nothing _
                                        , Optional ByVal paratkCode As String = Nothing _
                                        , Optional ByVal parSelectTxt As String = Nothing _
                                        , Optional ByVal parWhereTxt As String = Nothing _
                                        , Optional ByVal parOrderTxt As String = Nothing)
        'default value
        Dim SQLCmd As String
        ' parSelectTxt replaces the default " Select * " verbatim, so it must start with Select
        ' and stop before From, which is appended right after it.
        If parSelectTxt <> Nothing Then
            SQLCmd = parSelectTxt
        Else
            SQLCmd = " Select * "
        End If
        ' "Where 1=1" gives every optional filter below a valid place to begin with " And",
        ' whether or not an earlier filter was added.
        SQLCmd &= "  From  actMainAtt" & vbCrLf & _
                  "                                Where 1=1 " & vbCrLf
        '@paracmYear as smallint, @paracmNo as int, @paracmNo1 as smallint, @parattNo as smallint
        '@paratkCode as varchar[20]  
        If paracmYear > 0 Then 
            SQLCmd &= " And acmYear =  @paracmYear"
        End If
        If paracmNo > 0 Then 
            SQLCmd &= " And acmNo =  @paracmNo"
        End If
        ' Only values above 0 filter, so acmNo1 = 0 can never be selected through this argument;
        ' parWhereTxt can still add such a condition.
        If paracmNo1 > 0 Then 
            SQLCmd &= " And acmNo1 =  @paracmNo1"
        End If
        If parattNo > 0 Then 
            SQLCmd &= " And attNo =  @parattNo"
        End If
        If paratkCode <> Nothing Then 
            SQLCmd &= " And atkCode =  @paratkCode"
        End If
        ' parWhereTxt is appended directly after the last filter with no separator, so it must
        ' start with a space and its own And or Or, for example " And atdNo = 1".
        If parWhereTxt <> Nothing Then
            SQLCmd &= parWhereTxt
        End If

        'order by

        SQLCmd &= "  Order By  "
        ' Without parOrderTxt, rows are ordered by the first column of the select list (ordinal
        ' 1). parOrderTxt must be only the column list, because "Order By" is already written.
        If parOrderTxt <> Nothing Then
            SQLCmd &= parOrderTxt
        Else
            SQLCmd &= "  1  "
        End If
        ' Example: paracmNo=5 and parattNo=2 with all else left out give " Select * From
        ' actMainAtt Where 1=1 And acmNo = @paracmNo And attNo = @parattNo Order By 1" (spacing
        ' trimmed).
        Return SQLCmd
    End Function


End Class
