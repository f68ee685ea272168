' Builds SQL text and runs insert, update, delete and select against the ficEntrustMemo table,
' whose rows are keyed by memoYear plus memoNo. The Get...Sql functions only produce text with
' @par placeholders. The data methods fill a ParameterCollection through TableDBParameter and hand
' it, with that text, to CheckConnection or CreateSqlCommand. Every data method takes an optional
' command, connection and transaction, so several calls can share one transaction. When a write
' method's CheckConnection result is True, that method commits, rolls back and closes the
' connection itself; otherwise the caller does. The AutoUpdateDataToDBSrv overloads instead push
' whole DataTables or DataSets through MyAutoUpdateDBData.
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool.DataColumnTool
Imports System.Data.SqlClient
Imports DB.BeltaLor.DAT.DataModule.ficEntrustMemo
Imports DB.Base.BIZ
Imports DB.BasicData.DAT


Namespace DAL

Public Class ficEntrustMemo 

    Public Shared Function GetDeleteSql() As String

        Dim strSql As String = " Delete From  ficEntrustMemo" & vbCrLf & _
                " Where 1=1 " & vbCrLf & _
                " And memoYear = @parmemoYear" & vbCrLf & _
                " And memoNo = @parmemoNo" & vbCrLf & _
                "; "

        Return strSql
    End Function

    Public Shared Function GetEditSql() As String

        ' The key columns are also in the SET list while the WHERE uses the @parOld... values, so
        ' one statement can move a row to a new key. If the old and new values are equal, the row
        ' is updated in place.
        Dim strSql As String = " Update ficEntrustMemo Set " & vbCrLf & _
                "               memoYear = @parmemoYear, memoNo = @parmemoNo " & vbCrLf & _
                ", Memo = @parMemo, memoAliasNo = @parmemoAliasNo " & vbCrLf & _
                ", memoShareFlag = @parmemoShareFlag, memoDelFlag = @parmemoDelFlag " & vbCrLf & _
                ", memoEditFlag = @parmemoEditFlag, memoShowFlag = @parmemoShowFlag " & vbCrLf & _
                "                    Where 1=1 " & vbCrLf & _
                "                And memoYear = @parOldmemoYear" & vbCrLf & _
                "                And memoNo = @parOldmemoNo" & vbCrLf

        Return strSql
    End Function

    Public Shared Function GetInsertSql() As String

        ' Column order here and in the Values list must stay paired; InsertData supplies all eight
        ' parameters.
        Dim strSql As String = " Insert Into ficEntrustMemo ( " & vbCrLf & _
                "memoYear , memoNo , Memo" & vbCrLf & _
                " , memoAliasNo , memoShareFlag , memoDelFlag" & vbCrLf & _
                " , memoEditFlag , memoShowFlag                       " & vbCrLf & _
                "                                  ) Values (" & vbCrLf & _
                "@parmemoYear , @parmemoNo , @parMemo" & vbCrLf & _
                " , @parmemoAliasNo , @parmemoShareFlag , @parmemoDelFlag" & vbCrLf & _
                " , @parmemoEditFlag , @parmemoShowFlag                       " & vbCrLf & _
                "                            )"

        Return strSql
    End Function

    Public Shared Function GetSelectSql(Optional ByVal parmemoYear As Integer = 0 _
                                    , Optional ByVal parmemoNo As Integer = 0 _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                   ) As String

        Dim strSql As String

        ' VB compares a String with Nothing as an empty string, so "" also falls back to Select *.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If


        ' Where 1=1 lets every later filter be appended as " And ..." without checking whether it
        ' is the first condition.
        strSql &= "  From  ficEntrustMemo" & vbCrLf & _
                "                                Where 1=1 " & vbCrLf

        ' A key filter is added only for positive values, so 0, the default, means no filter on
        ' that column.
        If parmemoYear > 0 Then
            strSql &= " And memoYear =  @parmemoYear"
        End If

        If parmemoNo > 0 Then
            strSql &= " And memoNo =  @parmemoNo"
        End If


        ' The text is appended raw right after the previous condition, so it must start with a
        ' space and And, as in GetEmptyDT's " And 1=2 ".
        If parWhereTxt <> Nothing Then
            strSql &= parWhereTxt
        End If

        ' Order By is always emitted, so a caller's order text must hold only the column list,
        ' without the keywords.
        strSql &= "  Order By  "

        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            ' Ordinal 1 sorts by the first selected column, which works with any select list.
            strSql &= "  1  "
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' Gives the DataTables returned by the select methods their name, which the AutoUpdate path
    ''' then reads back as the target table.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "ficEntrustMemo"
        End Get
    End Property

    ''' <summary>
    ''' Updates one row and returns "Y" on success; any failure is rethrown after a rollback when
    ''' this call owns the transaction. The old key values locate the row, and the new key values
    ''' are written.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parMemoYear As Integer,
                            ByVal parMemoNo As Integer,
                            Optional ByVal parMemo As String = Nothing,
                            Optional ByVal parMemoAliasNo As Integer = 0,
                            Optional ByVal parMemoShareFlag As String = Nothing,
                            Optional ByVal parMemoDelFlag As String = Nothing,
                            Optional ByVal parMemoEditFlag As String = Nothing,
                            Optional ByVal parMemoShowFlag As String = Nothing,
                            Optional ByVal parOldMemoYear As Integer = 0,
                            Optional ByVal parOldMemoNo As Integer = 0,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        Dim ParamList = New ParameterCollection
        ParamList.Add(TableDBParameter.memoYear(parMemoYear))
        ' A zero old key falls back to the new key. For example, parMemoNo 7 with parOldMemoNo 0
        ' updates row 7 in place, while parOldMemoNo 3 renumbers row 3 to 7.
        ParamList.Add(TableDBParameter.OldmemoYear(IIf(parOldMemoYear <> 0, parOldMemoYear, parMemoYear)))
        ParamList.Add(TableDBParameter.memoNo(parMemoNo))
        ParamList.Add(TableDBParameter.OldmemoNo(IIf(parOldMemoNo <> 0, parOldMemoNo, parMemoNo)))
        ParamList.Add(TableDBParameter.Memo(parMemo))
        ParamList.Add(TableDBParameter.memoAliasNo(parMemoAliasNo))
        ParamList.Add(TableDBParameter.memoShareFlag(parMemoShareFlag))
        ParamList.Add(TableDBParameter.memoDelFlag(parMemoDelFlag))
        ParamList.Add(TableDBParameter.memoEditFlag(parMemoEditFlag))
        ParamList.Add(TableDBParameter.memoShowFlag(parMemoShowFlag))

        ' The Boolean result decides who finishes the work. When it is True this method commits or
        ' rolls back and closes; when False the caller's transaction is left open for more
        ' statements.
        Dim bolSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParamList, GetEditSql)

        Try
            ' The command is run through GetDBVal even though no value is read; only success or an
            ' exception matters here.
            DBSQLTool.GetDBVal(parSqlCm)

            '### 自定義參數  End ###


            If bolSqlTrans = True Then parSqlTrans.Commit()

            Return ("Y")

        Catch ex As Exception

            ' Rollback runs only on a transaction this call owns, so a caller's shared transaction
            ' is left for the caller to roll back.
            If bolSqlTrans = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            ' Only a connection set up for this call is closed, so a connection passed in by the
            ' caller stays usable.
            If bolSqlTrans = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Inserts one row with every column passed explicitly; omitted strings go in as Nothing and
    ''' memoAliasNo as 0. It returns "Y" on success and follows the same commit, rollback and
    ''' cleanup pattern as UpdateData.
    ''' </summary>
    Public Shared Function InsertData(ByVal parMemoYear As Integer,
                            ByVal parMemoNo As Integer,
                            Optional ByVal parMemo As String = Nothing,
                            Optional ByVal parMemoAliasNo As Integer = 0,
                            Optional ByVal parMemoShareFlag As String = Nothing,
                            Optional ByVal parMemoDelFlag As String = Nothing,
                            Optional ByVal parMemoEditFlag As String = Nothing,
                            Optional ByVal parMemoShowFlag As String = Nothing,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim ParamList = New ParameterCollection
        ParamList.Add(TableDBParameter.memoYear(parMemoYear))
        ParamList.Add(TableDBParameter.memoNo(parMemoNo))
        ParamList.Add(TableDBParameter.Memo(parMemo))
        ParamList.Add(TableDBParameter.memoAliasNo(parMemoAliasNo))
        ParamList.Add(TableDBParameter.memoShareFlag(parMemoShareFlag))
        ParamList.Add(TableDBParameter.memoDelFlag(parMemoDelFlag))
        ParamList.Add(TableDBParameter.memoEditFlag(parMemoEditFlag))
        ParamList.Add(TableDBParameter.memoShowFlag(parMemoShowFlag))
        Dim bolSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParamList, GetInsertSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            '### 自定義參數  End ###


            If bolSqlTrans = True Then parSqlTrans.Commit()

            Return ("Y")

        Catch ex As Exception

            If bolSqlTrans = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If bolSqlTrans = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Removes the row for the given key and returns "Y". The return type is not declared, so the
    ''' result comes back as Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parMemoYear As Integer, ByVal parMemoNo As Integer,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim ParamList = New ParameterCollection

        ParamList.Add(TableDBParameter.memoYear(parMemoYear))
        ParamList.Add(TableDBParameter.memoNo(parMemoNo))

        Dim bolSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParamList, GetDeleteSql)

        Try

            DBSQLTool.GetDBVal(parSqlCm)
            If bolSqlTrans = True Then parSqlTrans.Commit()
            Return ("Y")

        Catch ex As Exception

            If bolSqlTrans = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If bolSqlTrans = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Thin pass-through to GetSelectDT with identical arguments.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parMemoYear As Integer = 0,
                             Optional ByVal parMemoNo As Integer = 0,
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing,
                             Optional ByVal parOrderTxt As String = Nothing,
                             Optional ByRef parParams As ParameterCollection = Nothing,
                             Optional ByRef parSqlCm As SqlCommand = Nothing,
                             Optional ByRef parSqlCn As SqlConnection = Nothing,
                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        Return GetSelectDT(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

    End Function

    ''' <summary>
    ''' Runs GetSelectSql and returns the result as a DataTable named after this table. It reuses a
    ''' caller's connection and transaction when given, so it can read uncommitted rows inside that
    ''' transaction.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parMemoYear As Integer = 0,
                             Optional ByVal parMemoNo As Integer = 0,
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing,
                             Optional ByVal parOrderTxt As String = Nothing,
                             Optional ByRef parParams As ParameterCollection = Nothing,
                             Optional ByRef parSqlCm As SqlCommand = Nothing,
                             Optional ByRef parSqlCn As SqlConnection = Nothing,
                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable


        Dim ParamList = parParams

        ' A caller may pass parameters for its own parWhereTxt placeholders. The key parameters
        ' are added to that same collection, so the caller's collection is changed by this call.
        If ParamList Is Nothing Then ParamList = New ParameterCollection

        ' Parameters are added under the same nonzero test that GetSelectSql uses to emit filters,
        ' keeping placeholders and values in step for positive keys.
        If parMemoYear <> 0 Then
            ParamList.Add(TableDBParameter.memoYear(parMemoYear))
        End If

        If parMemoNo <> 0 Then
            ParamList.Add(TableDBParameter.memoNo(parMemoNo))
        End If


        ' Ownership is decided before CreateSqlCommand runs, because the ByRef arguments may be
        ' filled in by that call.
        Dim bolOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
        Try

            Dim StrSql = GetSelectSql(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim dt As DataTable
            Dim mySqlCm = CreateSqlCommand(StrSql, ParamList, parSqlCm, parSqlCn, parSqlTrans)
            dt = GetDBTable(mySqlCm)
            ' Naming the table lets it be passed straight to AutoUpdateDataToDBSrv, which takes
            ' the target table from TableName.
            dt.TableName = TableName

            Return dt

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed only when the caller supplied neither connection nor
            ' transaction.
            If bolOwnCn Then DBSQLTool.CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' The always-false " And 1=2 " returns the real column schema from Select * with zero rows,
    ''' ready for rows to be added and sent back.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(parMemoYear:=0,
                                parSelectTxt:=Nothing, _
                                parWhereTxt:=" And 1=2 ",
                                parOrderTxt:=Nothing)
    End Function

    ''' <summary>
    ''' Builds the same columns offline as all-String columns, with no database call. It also adds
    ''' the Old... key columns that UpdateData uses to locate a row before its key changes.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt = New DataTable
        dt.Columns.Add(GetNewDataColumnObj("memoYear", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("OldmemoYear", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoNo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("OldmemoNo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("Memo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoAliasNo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoShareFlag", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoDelFlag", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoEditFlag", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memoShowFlag", DataColumnDataType.TypeString))

        ' The name must match the real table, since the AutoUpdate path uses it as the target.
        dt.TableName = TableName
        Return dt
    End Function

    ''' <summary>
    ''' Same flow as GetSelectDT but returns only the key columns. Filtering still comes from the
    ''' key arguments and parWhereTxt.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parMemoYear As Integer = 0,
                             Optional ByVal parMemoNo As Integer = 0,
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing,
                             Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByRef parParams As ParameterCollection = Nothing,
                             Optional ByRef parSqlCm As SqlCommand = Nothing,
                             Optional ByRef parSqlCn As SqlConnection = Nothing,
                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        Dim paramList = parParams

        If paramList Is Nothing Then paramList = New ParameterCollection

        If parMemoYear <> 0 Then
            paramList.Add(TableDBParameter.memoYear(parMemoYear))
        End If

        If parMemoNo <> 0 Then
            paramList.Add(TableDBParameter.memoNo(parMemoNo))
        End If

        ' Always overrides any passed select text, so only the key columns come back.
        parSelectTxt = " Select memoYear, memoNo"
        ' Ownership is decided before the command is created, as in GetSelectDT.
        Dim bolOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
        Try
            Dim StrSql = GetSelectSql(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim dt As DataTable
            Dim mySqlCm = CreateSqlCommand(StrSql, paramList, parSqlCm, parSqlCn, parSqlTrans)
            dt = GetDBTable(mySqlCm)

            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex
        Finally
            If bolOwnCn Then DBSQLTool.CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Key-only schema with both columns typed Int32, built locally. Unlike GetEmptyDTByStringType,
    ''' it carries no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable

        Dim dt As New DataTable

        Dim dc As DataColumn = Nothing


        dc = New DataColumn
        dc.ColumnName = TablePKColName.memoYear
        dc.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dc)


        dc = New DataColumn
        dc.ColumnName = TablePKColName.memoNo
        dc.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dc)


        Return dt
    End Function


    ''' <summary>
    ''' Returns the next key value as a string: the largest existing value plus one. Key arguments
    ''' that are given act as filters, and Max is taken over each key column left at 0.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parMemoYear As Integer = 0,
                             Optional ByVal parMemoNo As Integer = 0,
                             Optional ByRef parSqlCm As SqlCommand = Nothing,
                             Optional ByRef parSqlCn As SqlConnection = Nothing,
                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim paramList = New ParameterCollection

        If parMemoYear <> 0 Then
            paramList.Add(TableDBParameter.memoYear(parMemoYear))
        End If

        If parMemoNo <> 0 Then
            paramList.Add(TableDBParameter.memoNo(parMemoNo))
        End If

        Dim strSql, strData As String

        ' strSql starts as Nothing, so the first Max term gets no leading comma and a second term
        ' is joined with ", ".
        If parMemoYear = 0 Then
            If strSql <> Nothing Then
                strSql &= ", "
            End If
            strSql &= "Max(memoYear) As memoYear"
        End If

        If parMemoNo = 0 Then
            If strSql <> Nothing Then
                strSql &= ", "
            End If
            strSql &= "Max(memoNo) As memoNo"
        End If

        ' With parMemoYear 5 and parMemoNo 0 this becomes " Select Max(memoNo) As memoNo", and
        ' GetSelectSql then adds the memoYear filter.
        strSql = " Select " & strSql

        Try
            Dim mySqlCm = CreateSqlCommand(GetSelectSql(parMemoYear, parMemoNo, strSql), paramList, parSqlCm, parSqlCn, parSqlTrans)

            ' Appending "" turns a null or DBNull result into an empty string, so a missing value
            ' can be tested with one comparison.
            strData = DBSQLTool.GetDBVal(mySqlCm) & ""

            ' An empty result means no matching rows, so numbering starts at 1.
            If strData = "" Then
                strData = "1"
            Else
                If IsNumeric(strData) = True Then
                    ' With loose typing the string is converted to a number, added to, and stored
                    ' back as text, so "41" becomes "42".
                    strData = strData + 1
                Else
                    strData += 1
                End If
            End If
            Return strData

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Key-only list, for example for a drop-down. The filters, order, parameters and connection
    ''' handling all come from GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parMemoYear As Integer = 0,
                             Optional ByVal parMemoNo As Integer = 0,
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing,
                             Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByRef parParams As ParameterCollection = Nothing,
                             Optional ByRef parSqlCm As SqlCommand = Nothing,
                             Optional ByRef parSqlCn As SqlConnection = Nothing,
                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        Dim strSQL As String
        strSQL = " Select memoYear, memoNo"

        Try

            ' Only the key columns are selected. parSelectTxt is not passed on.
            Return GetSelectDT(parMemoYear, parMemoNo, strSQL, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes the rows of one DataTable to the table named by its TableName.
    ''' MyAutoUpdateDBData.SqlDmlPreparation does the writing, for the DML kind given by
    ''' parSqlDMLType.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim strSql = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType)

        ' This overload takes only the transaction and connection, since the write goes through
        ' SqlDmlPreparation rather than a single command.
        Dim bolSqlTrans = CheckConnection(parSqlTrans, parSqlCn)

        Try

            Dim mySqlDml = New MyAutoUpdateDBData.SqlDmlPreparation
            With mySqlDml
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target comes from the DataTable's own name, so tables from GetEmptyDT or
                ' GetSelectDT can be passed in directly.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            '### 自定義參數  End ###

            If bolSqlTrans = True Then parSqlTrans.Commit()

        Catch ex As Exception
            If bolSqlTrans = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If bolSqlTrans = True Then
                ' Owned resources are released here: the connection is closed and the transaction
                ' disposed.
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Writes every table of a DataSet in the DataSet's table order. Each table goes through the
    ''' DataTable overload using this call's connection and transaction, so all of them share one
    ''' transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim bolSqlTrans = CheckConnection(parSqlTrans, parSqlCn)
        Dim CurDT As DataTable
        Try

            ' The command argument is left empty. The shared connection and transaction are passed
            ' ByRef, so each table runs on the same ones.
            For Each CurDT In parDS.Tables  '獲取每個DataTable
                AutoUpdateDataToDBSrv(CurDT, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next

            '### 自定義參數  End ###
            If bolSqlTrans = True Then parSqlTrans.Commit()

        Catch ex As Exception

            ' If any table fails and this call owns the transaction, the rollback covers the work
            ' done on it for all tables so far.
            If bolSqlTrans = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolSqlTrans = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class

End Namespace
