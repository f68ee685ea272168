' Builds typed SQL Server parameters for one budget-set record keyed by year and number, then runs
' the insert, update, delete or select statement that DALBgtBudgetSet supplies, through the
' DBSQLTool helpers. Each write method turns "empty" inputs (zero or negative numbers, Nothing or
' empty strings) into SQL NULL. It then lets DBSQLTool.CheckConnection prepare the command on the
' ByRef command, connection and transaction. When that call returns True, the method commits or
' rolls back and releases those objects itself; otherwise the caller's transaction is left for the
' caller to finish. Writes return "Y" on success and rethrow any failure; the select returns a
' DataTable.
Imports System.Data.SqlClient
Imports MyDBTools
Imports ToolsFun
''' <summary>
''' Holds only Shared functions and no fields, so no state is shared between calls; each call builds
''' its own parameter collection.
''' </summary>
Public Class BLLBgtBudgetSet

    ''' <summary>
    ''' Updates a record. The new key and all column values are always sent, and an optional
    ''' argument left at its default goes to the statement as NULL. parOldBgsYear and parOldBgsNo
    ''' fill separate old-key parameters, so the old key can differ from the new one. The ByRef
    ''' command, connection and transaction let the call join a caller's open transaction.
    ''' </summary>
    Public Shared Function UpdateData( _
          ByVal parBgsYear As Integer, _
          ByVal parBgsNo As Integer, _
          Optional ByVal parBgsDate As String = Nothing, _
          Optional ByVal parBgsTeaCode As String = Nothing, _
          Optional ByVal parBgsMarkUnitNo As String = Nothing, _
          Optional ByVal parBgsMarkUnitSubNo As String = Nothing, _
          Optional ByVal parBgsMarkUserNo As String = Nothing, _
          Optional ByVal parBgsOutlayYear As Integer = 0, _
          Optional ByVal parBgsBgtSourceCode As String = Nothing, _
          Optional ByVal parBgsKind As String = Nothing, _
          Optional ByVal parBgsValKind As String = Nothing, _
          Optional ByVal parBgsTotal As Double = 0, _
          Optional ByVal parBgsMemo As String = Nothing, _
          Optional ByVal parBgmNo As Integer = 0, _
          Optional ByVal parBgsRateFlag As String = Nothing, _
          Optional ByVal parBgsEditName As String = Nothing, _
          Optional ByVal parBgsEditDtime As String = Nothing, _
          Optional ByVal parBgsBidFlag As String = Nothing, _
          Optional ByVal parAcmNo1 As Integer = 0, _
          Optional ByVal parAcmNo2 As Integer = 0, _
          Optional ByVal parAcmYear As Integer = 0, _
          Optional ByVal parAcmNo As Integer = 0, _
          Optional ByVal parBgsSubKind As String = Nothing, _
          Optional ByVal parOldBgsYear As Integer = 0, _
          Optional ByVal parOldBgsNo As Integer = 0, _
          Optional ByRef parSqlCm As SqlCommand = Nothing, _
          Optional ByRef parSqlCn As SqlConnection = Nothing, _
          Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' True means this call must itself commit or roll back, and must dispose the command and
        ' close the connection; False means those objects belong to the caller.
        Dim tmpConnect As Boolean '是否自主聯結資料庫

        '檢查DB連結
        Dim tmpParameterCollection As New DBBaseTool.ParameterCollection
        '建立參數集合        
        Dim tmpParameter As SqlParameter
        '建立參數

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parOldBgsYear", SqlDbType.SmallInt, 0)
        ' The old year falls back to the new year, and then to NULL. For example, parOldBgsYear=0
        ' and parBgsYear=100 give @parOldBgsYear=100; parOldBgsYear=99 gives 99 whatever the new
        ' year is.
        tmpParameter.Value = IIf(parOldBgsYear > 0, parOldBgsYear, IIf(parBgsYear > 0, parBgsYear, SqlTypes.SqlInt16.Null))
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsYear", SqlDbType.SmallInt, 0)
        ' A year of 0 or below is sent as a typed SqlInt16 NULL rather than the number. The 0
        ' passed as size leaves SqlClient to infer it, which matters only for the VarChar and
        ' NVarChar parameters below.
        tmpParameter.Value = IIf(parBgsYear > 0, parBgsYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parOldBgsNo", SqlDbType.Int, 0)
        ' Same fallback as the old year. parOldBgsNo=0 with parBgsNo=5 gives @parOldBgsNo=5, so
        ' unless the caller says otherwise the old-key and new-key parameters carry identical
        ' values.
        tmpParameter.Value = IIF(parOldBgsNo > 0,parOldBgsNo,IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null))
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsDate", SqlDbType.DateTime, 0)
        ' In VB, comparing a String with Nothing treats Nothing as "", so both Nothing and ""
        ' become NULL. Any other text is passed as a string to a DateTime parameter and is
        ' converted when the command runs.
        tmpParameter.Value = IIf(parBgsDate <> Nothing, parBgsDate, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsTeaCode", SqlDbType.VarChar, 0)
        ' The same Nothing-or-empty test applies to every string column below. A value of " " is
        ' not empty and is sent as is.
        tmpParameter.Value = IIf(parBgsTeaCode <> Nothing, parBgsTeaCode, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUnitNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUnitNo <> Nothing, parBgsMarkUnitNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUnitSubNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUnitSubNo <> Nothing, parBgsMarkUnitSubNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUserNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUserNo <> Nothing, parBgsMarkUserNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsOutlayYear", SqlDbType.SmallInt, 0)
        ' An outlay year of 0, the default, is sent as NULL rather than as zero.
        tmpParameter.Value = IIf(parBgsOutlayYear > 0, parBgsOutlayYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsBgtSourceCode", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsBgtSourceCode <> Nothing, parBgsBgtSourceCode, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsKind <> Nothing, parBgsKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsValKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsValKind <> Nothing, parBgsValKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsTotal", SqlDbType.Money, 0)
        ' Only a positive total is sent as a number. A total of 0 or any negative amount, such as
        ' -50, is sent as a SqlMoney NULL.
        tmpParameter.Value = IIf(parBgsTotal > 0, parBgsTotal, SqlTypes.SqlMoney.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMemo", SqlDbType.NVarChar, 0)
        ' The memo and the editor name are NVarChar and keep Unicode text; the other code and flag
        ' columns are VarChar.
        tmpParameter.Value = IIf(parBgsMemo <> Nothing, parBgsMemo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgmNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parBgmNo > 0, parBgmNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsRateFlag", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsRateFlag <> Nothing, parBgsRateFlag, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsEditName", SqlDbType.NVarChar, 0)
        tmpParameter.Value = IIF(parBgsEditName<>Nothing,parBgsEditName,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsEditDtime", SqlDbType.DateTime, 0)
        ' The edit time is passed as a string, just like the budget date, and is converted to
        ' DateTime only when the command runs.
        tmpParameter.Value = IIF(parBgsEditDtime<>Nothing,parBgsEditDtime,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsBidFlag", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIF(parBgsBidFlag<>Nothing,parBgsBidFlag,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        ' Each of the four Acm numbers is sent as NULL when 0 or negative. Three use SmallInt, and
        ' the last uses Int.
        tmpParameter.Value = IIf(parAcmNo1 > 0, parAcmNo1, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parAcmNo2 > 0, parAcmNo2, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsSubKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsSubKind <> Nothing, parBgsSubKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        ' CheckConnection gets the ByRef command, transaction and connection together with the
        ' parameters and the edit SQL. Its Boolean result decides ownership for the rest of the
        ' method, so it must run before the Try block uses parSqlCm.
        tmpConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParameterCollection, DALBgtBudgetSet.GetEditSql)
        Try
            ' The scalar value that GetDBVal returns is discarded, so the function can only return
            ' "Y" or throw.
            DBSQLTool.GetDBVal(parSqlCm)
            ' The transaction is committed only when this call owns it. A caller's transaction
            ' stays open so that further statements can join it.
            If tmpConnect Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If tmpConnect Then
                ' The rollback runs before the rethrow, so a failed update leaves nothing pending
                ' on a transaction this call created.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Only objects this call owns are released. A caller-supplied command and connection
            ' remain usable after the method returns.
            If tmpConnect Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a record with the same column parameters as UpdateData, but without the old-key
    ''' pair, and runs them against DALBgtBudgetSet.GetInsertSql. It follows the same ownership,
    ''' commit and cleanup rules.
    ''' </summary>
    Public Shared Function InsertData( _
          ByVal parBgsYear As Integer, _
          ByVal parBgsNo As Integer, _
          Optional ByVal parBgsDate As String = Nothing, _
          Optional ByVal parBgsTeaCode As String = Nothing, _
          Optional ByVal parBgsMarkUnitNo As String = Nothing, _
          Optional ByVal parBgsMarkUnitSubNo As String = Nothing, _
          Optional ByVal parBgsMarkUserNo As String = Nothing, _
          Optional ByVal parBgsOutlayYear As Integer = 0, _
          Optional ByVal parBgsBgtSourceCode As String = Nothing, _
          Optional ByVal parBgsKind As String = Nothing, _
          Optional ByVal parBgsValKind As String = Nothing, _
          Optional ByVal parBgsTotal As Double = 0, _
          Optional ByVal parBgsMemo As String = Nothing, _
          Optional ByVal parBgmNo As Integer = 0, _
          Optional ByVal parBgsRateFlag As String = Nothing, _
          Optional ByVal parBgsEditName As String = Nothing, _
          Optional ByVal parBgsEditDtime As String = Nothing, _
          Optional ByVal parBgsBidFlag As String = Nothing, _
          Optional ByVal parAcmNo1 As Integer = 0, _
          Optional ByVal parAcmNo2 As Integer = 0, _
          Optional ByVal parAcmYear As Integer = 0, _
          Optional ByVal parAcmNo As Integer = 0, _
          Optional ByVal parBgsSubKind As String = Nothing, _
          Optional ByRef parSqlCm As SqlCommand = Nothing, _
          Optional ByRef parSqlCn As SqlConnection = Nothing, _
          Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim tmpConnect As Boolean '是否自主聯結資料庫

        '檢查DB連結
        Dim tmpParameterCollection As New DBBaseTool.ParameterCollection
        '建立參數集合        
        Dim tmpParameter As SqlParameter
        '建立參數

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsYear", SqlDbType.SmallInt, 0)
        ' A year of 0 or below becomes NULL here as well, so the key columns receive NULL when the
        ' caller passes 0.
        tmpParameter.Value = IIf(parBgsYear > 0, parBgsYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsDate", SqlDbType.DateTime, 0)
        ' Nothing and "" both become NULL, just as in UpdateData; any other text is converted to
        ' DateTime when the command runs.
        tmpParameter.Value = IIf(parBgsDate <> Nothing, parBgsDate, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsTeaCode", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsTeaCode <> Nothing, parBgsTeaCode, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUnitNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUnitNo <> Nothing, parBgsMarkUnitNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUnitSubNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUnitSubNo <> Nothing, parBgsMarkUnitSubNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMarkUserNo", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsMarkUserNo <> Nothing, parBgsMarkUserNo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsOutlayYear", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parBgsOutlayYear > 0, parBgsOutlayYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsBgtSourceCode", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsBgtSourceCode <> Nothing, parBgsBgtSourceCode, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsKind <> Nothing, parBgsKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsValKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsValKind <> Nothing, parBgsValKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsTotal", SqlDbType.Money, 0)
        ' A total of 0 or below is again sent as NULL, so inserting a zero total stores NULL, not
        ' 0.
        tmpParameter.Value = IIf(parBgsTotal > 0, parBgsTotal, SqlTypes.SqlMoney.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsMemo", SqlDbType.NVarChar, 0)
        tmpParameter.Value = IIf(parBgsMemo <> Nothing, parBgsMemo, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgmNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parBgmNo > 0, parBgmNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsRateFlag", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsRateFlag <> Nothing, parBgsRateFlag, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsEditName", SqlDbType.NVarChar, 0)
        tmpParameter.Value = IIF(parBgsEditName<>Nothing,parBgsEditName,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsEditDtime", SqlDbType.DateTime, 0)
        tmpParameter.Value = IIF(parBgsEditDtime<>Nothing,parBgsEditDtime,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsBidFlag", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIF(parBgsBidFlag<>Nothing,parBgsBidFlag,DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parAcmNo1 > 0, parAcmNo1, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parAcmNo2 > 0, parAcmNo2, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        tmpParameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsSubKind", SqlDbType.VarChar, 0)
        tmpParameter.Value = IIf(parBgsSubKind <> Nothing, parBgsSubKind, DBNull.Value)
        tmpParameterCollection.Add(tmpParameter)

        ' Same preparation step as the update, but bound to the insert SQL. The Boolean it returns
        ' governs the commit, rollback and dispose steps below.
        tmpConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParameterCollection, DALBgtBudgetSet.GetInsertSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If tmpConnect Then parSqlTrans.Commit()
            ' "Y" is reached only after the command runs and, when this call owns the transaction,
            ' after the commit succeeds.
            Return "Y"
        Catch ex As Exception
            If tmpConnect Then
                ' Rolling back here discards the failed insert before the exception reaches the
                ' caller.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' A caller's connection is never closed here, because the caller may still need it for
            ' its own transaction.
            If tmpConnect Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes by key only. The year and number are the only parameters, and the ownership rules
    ''' are the same as for the other writes.
    ''' </summary>
    Public Shared Function DeleteData( _
          ByVal parBgsYear As Integer, _
          ByVal parBgsNo As Integer, _
          Optional ByRef parSqlCm As SqlCommand = Nothing, _
          Optional ByRef parSqlCn As SqlConnection = Nothing, _
          Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' Same ownership flag as in the update and insert methods.
        Dim tmpConnect As Boolean '是否自主聯結資料庫

        '檢查DB連結
        Dim tmpParameterCollection As New DBBaseTool.ParameterCollection
        '建立參數集合        
        Dim tmpParameter As SqlParameter
        '建立參數

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsYear", SqlDbType.SmallInt, 0)
        ' Non-positive keys become NULL instead of being rejected. The outcome of such a call
        ' rests on the SQL from GetDeleteSql.
        tmpParameter.Value = IIf(parBgsYear > 0, parBgsYear, SqlTypes.SqlInt16.Null)
        tmpParameterCollection.Add(tmpParameter)

        '參數化Sql Server參數
        tmpParameter = New SqlParameter("@parBgsNo", SqlDbType.Int, 0)
        tmpParameter.Value = IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null)
        tmpParameterCollection.Add(tmpParameter)

        ' Bound to the delete SQL; the Boolean result again decides who commits and who cleans up.
        tmpConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParameterCollection, DALBgtBudgetSet.GetDeleteSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If tmpConnect Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If tmpConnect Then
                ' When this call owns the transaction, the rollback runs before the exception is
                ' rethrown.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If tmpConnect Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads records into a DataTable. Both keys are optional filters, and free-text select, where
    ''' and order clauses go to the SQL builder together with them.
    ''' </summary>
    Public Shared Function GetSelectData( _
          Optional ByVal parBgsYear As Integer = 0, _
          Optional ByVal parBgsNo As Integer = 0, _
          Optional ByVal parSelectTxt As String = Nothing, _
          Optional ByVal parWhereTxt As String = Nothing, _
          Optional ByVal parOrderTxt As String = Nothing, _
          Optional ByRef parSqlCm As SqlCommand = Nothing, _
          Optional ByRef parCn As SqlConnection = Nothing, _
          Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable

        Try
            ' The collection lives inside the Try, so a failure while building parameters also
            ' passes through the Finally cleanup.
            Dim tmpParameterCollection As New DBBaseTool.ParameterCollection
            '建立參數集合        
            Dim tmpParameter As SqlParameter
            '建立參數
            If parBgsYear > 0 Then
                tmpParameter = New SqlParameter("@parBgsYear", SqlDbType.SmallInt, 0)
                tmpParameter.Value = parBgsYear
                tmpParameterCollection.Add(tmpParameter)
            End If

            ' A number of 0 or below likewise adds no @parBgsNo parameter.
            If parBgsNo > 0 Then
                tmpParameter = New SqlParameter("@parBgsNo", SqlDbType.Int, 0)
                tmpParameter.Value = parBgsNo
                tmpParameterCollection.Add(tmpParameter)
            End If

            ' A caller's command, connection and transaction are used when given.
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(DALBgtBudgetSet.GetSelectSql(parBgsYear, parBgsNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParameterCollection, parSqlCm, parCn, parTrans))

        Catch ex As Exception
            ' No error handling happens here: the exception is passed on unchanged, and the
            ' connection cleanup in Finally still runs.
            Throw ex
        Finally
            ' A connection that carries the caller's transaction stays open for the caller.
            If parTrans Is Nothing Then DBSQLTool.CloseCn(parCn)
        End Try
    End Function
End Class
