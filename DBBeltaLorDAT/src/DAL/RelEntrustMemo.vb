' Builds and runs SQL Server statements for the RelEntrustMemo table, whose rows link three string
' keys: ActKeys, PrjCaseKeys and MemoKeys. The Get*Sql methods produce parameterized text with
' @par placeholders. The data methods pair that text with a ParameterCollection built from
' TableDBParameter and hand both to the imported connection helpers. Every read goes through
' GetSelectSql, which always inner-joins ficEntrustMemo on a year:number form of MemoKeys. Writes
' take an optional command, connection and transaction, and the Boolean from CheckConnection
' decides whether the method itself commits, rolls back and releases them. Most returned
' DataTables are named after the table, which the AutoUpdateDataToDBSrv overloads use as the
' target for SqlDmlPreparation.
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool.DataTableTool
Imports MyDataTableTool.DataColumnTool
Imports System.Data.SqlClient
Imports System.Linq

Imports MyAutoUpdateDBData.SqlDmlPreparation
Imports MyAutoUpdateDBData.EnumClass.SqlDMLType
Imports MyAutoUpdateDBData.AutoGenSqlByDT
Imports MyAutoUpdateDBData
Imports DB.BeltaLor.DAT.DataModule.RelEntrustMemo

Namespace DAL
''' <summary>
''' Every member is Shared and the class holds no fields, so each call builds its SQL text and
''' parameter collection afresh.
''' </summary>
Public Class RelEntrustMemo

#Region "SqlCommand Sub 1-1 < 取得 刪除資料 > Function GetDeleteSql() As String"
    ''' <summary>
    ''' 傳回刪除資料之Sql語法
    ''' </summary>
    ''' <returns>刪除資料之SQL語法</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDeleteSql() As String
        Dim SBSql As String = ""

        ' The three keys together pick the row to remove, and DeleteData supplies a parameter for
        ' each placeholder; 'Where 1=1' lets every condition start with And.
        SBSql = " Delete From  " & TableName & vbCrLf
        SBSql = SBSql & " Where 1=1 "  & vbCrLf
        SBSql = SBSql & " And ActKeys = @parActKeys" & vbCrLf
        SBSql = SBSql & " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf
        SBSql = SBSql & " And MemoKeys = @parMemoKeys" & vbCrLf
        SBSql = SBSql & "; "

        Return SBSql
    End Function
#End Region

#Region "SqlCommand Sub 1-2 < 取得 更新資料 > Function GetEditSql() As String"
    ''' <summary>
    ''' 傳回更新資料之Sql語法
    ''' </summary>
    ''' <returns>更新資料之Sql語法</returns>
    ''' <remarks></remarks>
    Public Shared Function GetEditSql() As String
        Dim SBSql As String = ""

        ' The @parOld* placeholders locate the existing row and the @par* ones hold its new
        ' values, so changing a key is a single UPDATE rather than a delete and insert.
        SBSql = " Update " & TableName & " Set " & vbCrLf
        SBSql = SBSql & "               " & TableColName.ActKeys & " = @parActKeys, " & TableColName.PrjCaseKeys & " = @parPrjCaseKeys, " & TableColName.MemoKeys & " = @parMemoKeys "     & vbCrLf
        SBSql = SBSql & "                    Where 1=1 " & vbCrLf
        ' No line break follows this condition; the leading space of the next piece keeps the two
        ' And clauses apart in the SQL text.
        SBSql = SBSql & "                And " & TableColName.ActKeys & " = @parOldActKeys"
        SBSql = SBSql & " And " & TableColName.PrjCaseKeys & " = @parOldPrjCaseKeys          "      & vbCrLf
        SBSql = SBSql & "    And " & TableColName.MemoKeys & " = @parOldMemoKeys" & vbCrLf

        Return SBSql
    End Function
#End Region

#Region "SqlCommand Sub 1-3 < 取得 新增資料 > Function GetInsertSql() As String"
    ''' <summary>
    ''' 傳回新增資料之Sql語法
    ''' </summary>
    ''' <returns>新增資料之Sql語法</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetInsertSql() As String
        Dim SBSql As String = ""

        ' The column list and the Values list follow the same order (ActKeys, PrjCaseKeys,
        ' MemoKeys), and InsertData adds exactly these three parameters.
        SBSql = " Insert Into " & TableName & " ( " & vbCrLf
        SBSql = SBSql & TableColName.ActKeys & " , " & TableColName.PrjCaseKeys & " , " & TableColName.MemoKeys & vbCrLf
        SBSql = SBSql & "                                  ) Values (" & vbCrLf
        SBSql = SBSql & "@parActKeys , @parPrjCaseKeys , @parMemoKeys" & vbCrLf & "                            )"

        Return SBSql
    End Function
#End Region

#Region "SqlCommand Sub 1-4 < 取得 查詢資料 > Function GetSelectSql(...) As String"
    ''' <summary>
    ''' 傳回查詢資料之Sql語法
    ''' </summary>
    ''' <returns>查詢資料之Sql語法</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetSelectSql(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing _
                                , Optional ByVal parMemoKeys As String = Nothing _
                                , Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing _
                                , Optional parOrderTxt As String = Nothing) As String
        Dim SBSql As String

        ' VB compares a String with Nothing as if Nothing were an empty string, so both Nothing
        ' and "" select the default. A custom list must carry its own Select keyword, as the
        ' callers' " Select ..." strings do.
        If parSelectTxt <> Nothing Then
            SBSql = parSelectTxt
        Else
            SBSql = " Select * "
        End If

        ' The table gets alias R and ficEntrustMemo gets alias E; the key column names in the
        ' filters below are left unqualified.
        SBSql = SBSql & " " & " From  " & TableName & " R " & vbCrLf
        ' Inner join: a link row appears only when MemoKeys equals the memo's left-trimmed year, a
        ' colon and its left-trimmed number. For example, memoYear " 112" with memoNo "7" matches
        ' MemoKeys "112:7". With Select * the result carries the columns of both tables.
        SBSql = SBSql & "       Join ficEntrustMemo E On LTrim(memoYear) + ':' + LTrim(memoNo)=MemoKeys " & vbCrLf
        SBSql = SBSql & "   Where 1=1 " & vbCrLf

        ' Each filter is added only for a non-empty key. GetSelectDT, GetPrimaryKeyDataDT and
        ' GetMaxPKCode add the parameter under the same test, so every placeholder written here
        ' has a matching parameter.
        If parActKeys <> Nothing Then
            SBSql = SBSql & " And " & TableColName.ActKeys & " =  @parActKeys"
        End If

        If parPrjCaseKeys <> Nothing Then
            SBSql = SBSql & " And " & TableColName.PrjCaseKeys & " =  @parPrjCaseKeys"
        End If

        If parMemoKeys <> Nothing Then
            SBSql = SBSql & " And " & TableColName.MemoKeys & " =  @parMemoKeys"
        End If

        '其他客製化處理之條件
        If parWhereTxt <> Nothing Then
            ' Appended verbatim right after the key filters, so the text must open with its own
            ' And or Or and a leading space, as GetEmptyDT's " And 1=2 " does. Any placeholders in
            ' it need parameters passed in through GetSelectDT's parParams.
            SBSql = SBSql & parWhereTxt
        End If

        '排序欄位設定
        SBSql = SBSql & " " & " Order By  "
        ' Without a custom order the query ends in 'Order By 1', which sorts by the first column
        ' of the select list.
        If parOrderTxt <> Nothing Then
            SBSql = SBSql & parOrderTxt
        Else
            SBSql = SBSql & " " & " 1 " & " "
        End If

        Return SBSql
    End Function
#End Region

#Region "Table Name Property"
    ''-------------------------------------------------
    ''-------------------------------------------------
    Public  Shared ReadOnly Property TableName As String
        Get
            ' This is the physical table name. It also becomes the TableName of the DataTables
            ' returned here, and AutoUpdateDataToDBSrv reads it back from parDT.TableName as its
            ' target.
            Return "RelEntrustMemo"
        End Get
    End Property
#End Region

#Region "SqlCommand Sub 2-1 < 更新資料 > Function UpdateData(...) As String----------------"
    ''' <summary>
    ''' 更新資料
    ''' </summary>
    ''' <returns>Success 成功 Failure 失敗</returns>
    ''' <remarks></remarks>
    Public  Shared Function UpdateData(ByVal parActKeys As String _
                            , ByVal parPrjCaseKeys As String _
                            , ByVal parMemoKeys As String _
                           , Optional ByVal parOldActKeys As String = Nothing _
                           , Optional ByVal parOldPrjCaseKeys As String = Nothing _
                           , Optional ByVal parOldMemoKeys As String = Nothing _
                           , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                           , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                           , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim BlnCheckConnection As Boolean
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

        '-------------------------------------------------
        ' 參數設定值
        '-------------------------------------------------
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        ' IIf picks the old key when one is given and the new key otherwise; an empty old key
        ' counts as missing. UpdateData("A","P","M") matches row A/P/M and writes the same values
        ' back. Adding parOldMemoKeys "M0" moves row A/P/M0 to MemoKeys M.
        Params.Add(TableDBParameter.OldActKeys(IIf(parOldActKeys <> Nothing, parOldActKeys, parActKeys)))
        Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        Params.Add(TableDBParameter.OldPrjCaseKeys(IIf(parOldPrjCaseKeys <> Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
        Params.Add(TableDBParameter.MemoKeys(parMemoKeys))
        Params.Add(TableDBParameter.OldMemoKeys(IIf(parOldMemoKeys <> Nothing, parOldMemoKeys, parMemoKeys)))

        '-------------------------------------------------
        'Check Connection a Open
        '-------------------------------------------------
        BlnCheckConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetEditSql())

        Try

            ' GetDBVal executes parSqlCm after CheckConnection has been handed the edit SQL and
            ' the parameters. Its return value is ignored, so only an exception signals failure.
            GetDBVal(parSqlCm)
            ' Commit happens only when the flag is True; with False nothing is committed here, and
            ' the work waits on whoever holds the transaction.
            If BlnCheckConnection Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace, after
            ' the work is undone if this method holds the transaction.
            If BlnCheckConnection Then parSqlTrans.Rollback()
            Throw
        Finally
            ' Only what this method set up is released. A False flag leaves the command and
            ' connection open for the caller's further statements.
            If BlnCheckConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "SqlCommand Sub 2-2 < 新增資料 > Function InsertData(ByVal parDBBaseInfo As DBBaseInfo) As String"
    ''' <summary>
    ''' 新增資料-----in MultiPrimaryKey Table
    ''' </summary>
    ''' <returns>Success 成功 Failure 失敗</returns>
    ''' <remarks></remarks>
    Public  Shared Function InsertData(ByVal parActKeys As String _
                            , ByVal parPrjCaseKeys As String _
                            , ByVal parMemoKeys As String _
                          , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                          , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                          , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim BlnCheckConnection As Boolean
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

        '-------------------------------------------------
        ' 參數設定值
        '-------------------------------------------------
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        Params.Add(TableDBParameter.MemoKeys(parMemoKeys))

        '-------------------------------------------------
        'Check Connection a Open
        '-------------------------------------------------
        BlnCheckConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetInsertSql())

        Try

            ' Same flow as UpdateData, but with the insert SQL and only the three key parameters;
            ' a failing insert surfaces as the exception from GetDBVal.
            GetDBVal(parSqlCm)
            If BlnCheckConnection Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If BlnCheckConnection Then parSqlTrans.Rollback()
            Throw
        Finally
            If BlnCheckConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region


#Region "SqlCommand Sub 2-3-1 < 刪除資料 > Sub DeleteData(...)"

    ''' <summary>刪除一筆資料</summary>
    ''' <returns>成功與否</returns>
    ''' <remarks></remarks>
    Public  Shared Function DeleteData(ByVal parActKeys As String _
                            , ByVal parPrjCaseKeys As String _
                            , ByVal parMemoKeys As String _
                          , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                          , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                          , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)
        Dim BlnCheckConnection As Boolean
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

        '-------------------------------------------------
        ' 參數設定值
        '-------------------------------------------------
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        Params.Add(TableDBParameter.MemoKeys(parMemoKeys))

        '-------------------------------------------------
        'Check Connection a Open
        '-------------------------------------------------
        BlnCheckConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetDeleteSql)

        Try
            GetDBVal(parSqlCm)
            If BlnCheckConnection Then parSqlTrans.Commit()
            ' The function has no As clause, so "Y" is returned as an Object.
            Return "Y"
        Catch ex As Exception
            If BlnCheckConnection Then parSqlTrans.Rollback()
            Throw
        Finally
            If BlnCheckConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
#End Region

#Region "SqlCommand Sub 3-1 < 取得 查詢資料 之 DataTable > Function GetSelectDT(...) As DataTable"
    ''' <summary>
    ''' 查詢資料
    ''' </summary>
    ''' <returns>查詢資料集DataTable</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetSelectDT(Optional ByVal parActKeys As String = Nothing _
                              , Optional ByVal parPrjCaseKeys As String = Nothing _
                              , Optional ByVal parMemoKeys As String = Nothing _
                              , Optional parSelectTxt As String = Nothing _
                              , Optional parWhereTxt As String = Nothing _
                              , Optional parOrderTxt As String = Nothing _
                              , Optional ByVal parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                              , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                              , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                              , Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As DataTable
        ' A caller's collection is reused and also receives the key parameters, so extra
        ' parameters for placeholders in parWhereTxt or parSelectTxt can travel with it.
        If parParams Is Nothing Then parParams = New MyDBTools.DBBaseTool.ParameterCollection

        If parActKeys <> Nothing Then parParams.Add(TableDBParameter.ActKeys(parActKeys))
        If parPrjCaseKeys <> Nothing Then parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))

        ' A caller connection alone, or a caller transaction alone, is enough to leave closing to
        ' the caller. The test is taken before the query runs, so it reflects only what was passed
        ' in.
        Dim IsOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            '------------------------------------------------------------------------------------
            'Sql 命令設定 Start
            '------------------------------------------------------------------------------------
            Dim SBSql As String = GetSelectSql(parActKeys, parPrjCaseKeys _
                                    , parMemoKeys, parSelectTxt, parWhereTxt, parOrderTxt)

            ' The query runs on the caller's command, connection and transaction when given.
            Dim DT As DataTable = CreateSqlCommand(SBSql, parParams, parSqlCm, parSqlCn, parTrans).GetDBTable

            ' Naming the DataTable after the table lets it go straight back into
            ' AutoUpdateDataToDBSrv, which takes its target from parDT.TableName.
            DT.TableName = TableName
            Return DT
        Catch ex As Exception
            Throw
        Finally
            ' parSqlCn goes to CloseCn only when the caller supplied none; a caller's connection is left open.
            If IsOwnCn Then CloseCn(parSqlCn) 'Close Database Connection 
        End Try
    End Function
#End Region

#Region "SqlCommand Sub 3-1-1 < 取得 空白 之 DataTable > Function GetEmptyDT() As DataTable"
    ''' <summary>
    ''' Table 空白 之 DataTable
    ''' </summary>
    ''' <returns>查詢資料集DataTable-空白</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetEmptyDT() As DataTable
        ' 1=2 is never true, so the query returns no rows but does return the full column set of
        ' the joined Select *, ready to be filled.
        Dim parWhereTxt As String = " And 1=2 "
        Dim parSqlCm As System.Data.SqlClient.SqlCommand = Nothing
        Dim parSqlCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim parTrans As System.Data.SqlClient.SqlTransaction = Nothing

        ' Nothing is passed for every key, select, order and parameter argument, so GetSelectDT
        ' builds a new collection and closes the connection it opened.
        Return GetSelectDT(Nothing, Nothing, Nothing, Nothing, parWhereTxt, Nothing, Nothing, parSqlCm, parSqlCn, parTrans)
    End Function

    ''' <summary>
    ''' Table 空白 之 DataTable------ByStringType
    ''' </summary>
    ''' <returns>查詢資料集DataTable-空白，所有欄位皆為String型態</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetEmptyDTByStringType() As DataTable
        ' Built in memory without a query: no rows, and every column is String whatever its
        ' database type. Each key column is followed by a column named from TablePKColNameOld.
        Dim DT As New DataTable

        DT.Columns.Add(GetNewDataColumnObj(TableColName.ActKeys, DataColumnDataType.TypeString))
        DT.Columns.Add(GetNewDataColumnObj(TablePKColNameOld.OldActKeys, DataColumnDataType.TypeString))
        DT.Columns.Add(GetNewDataColumnObj(TableColName.PrjCaseKeys, DataColumnDataType.TypeString))
        DT.Columns.Add(GetNewDataColumnObj(TablePKColNameOld.OldPrjCaseKeys, DataColumnDataType.TypeString))
        DT.Columns.Add(GetNewDataColumnObj(TableColName.MemoKeys, DataColumnDataType.TypeString))
        DT.Columns.Add(GetNewDataColumnObj(TablePKColNameOld.OldMemoKeys, DataColumnDataType.TypeString))


        DT.TableName = TableName
        Return DT
    End Function

#End Region

#Region "SQLCommand Sub 3-3-1 < 用 Primary Key 取得 查詢資料 之 DataTable > GetPrimaryKeyDataDT()"
    ''' <summary>
    ''' 關聯型Table PrimaryKey資料取出
    ''' </summary>    
    ''' <returns>只有PrimaryKey欄位 的資料集DataTable</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetPrimaryKeyDataDT(Optional ByVal parActKeys As String = Nothing _
                                      , Optional ByVal parPrjCaseKeys As String = Nothing _
                                      , Optional ByVal parMemoKeys As String = Nothing _
                                      , Optional parSelectTxt As String = Nothing _
                                      , Optional parWhereTxt As String = Nothing _
                                      , Optional parOrderTxt As String = Nothing _
                                      , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                      , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                      , Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As DataTable
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

        '-------------------------------------------------
        ' 參數設定值
        '-------------------------------------------------
        If parActKeys <> Nothing Then Params.Add(TableDBParameter.ActKeys(parActKeys))
        If parPrjCaseKeys <> Nothing Then Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then Params.Add(TableDBParameter.MemoKeys(parMemoKeys))

        'Sql
        Dim SBSql As String = " Select " & TableColName.ActKeys & ", " & TableColName.PrjCaseKeys & ", " & TableColName.MemoKeys

        Dim IsOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            ' The select list names only the three key columns, but the join in GetSelectSql still
            ' applies, so a key row without a matching memo is left out.
            Dim DT As DataTable = CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, parMemoKeys _
                            , SBSql, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parTrans).GetDBTable
            DT.TableName = TableName
            Return DT
        Catch ex As Exception
            Throw
        Finally
            If IsOwnCn Then CloseCn(parSqlCn) 'Close Database Connection 
        End Try
    End Function


#End Region

#Region "PubMethod 取得關聯型Table-空白的 PrimaryKey 資料 >  GetPrimaryKeyEmptyDT() As DataTable"
    ''' <summary>
    ''' 關聯型Table-空白的 PrimaryKey資料 
    ''' </summary>
    ''' <returns>只有PrimaryKey欄位-空白 的資料集DataTable</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Holds only the three key columns, all String and named from TablePKColName; no query
        ' runs and no rows are added.
        Dim DT As New DataTable
        Dim DC As DataColumn

        DC = New DataColumn
        DC.ColumnName = TablePKColName.ActKeys
        DC.DataType = Type.GetType("System.String")
        DT.Columns.Add(DC)

        DC = New DataColumn
        DC.ColumnName = TablePKColName.PrjCaseKeys
        DC.DataType = Type.GetType("System.String")
        DT.Columns.Add(DC)

        DC = New DataColumn
        DC.ColumnName = TablePKColName.MemoKeys
        DC.DataType = Type.GetType("System.String")
        DT.Columns.Add(DC)

        Return DT
    End Function

#End Region

#Region "SqlCommand GetMaxPKCode() As String  取得關聯型Table Primary Key 資料的已存在 Max Value"

    ''' <summary>
    ''' 關聯型Table PrimaryKey資料 的已存在 Max Value
    ''' </summary>    
    ''' <returns>目前已存在的最大Code Value + 1的值
    ''' </returns>
    ''' <remarks></remarks>
    Public  Shared Function GetMaxPKCode(Optional ByVal parActKeys As String = Nothing _
                                      , Optional ByVal parPrjCaseKeys As String = Nothing _
                                      , Optional ByVal parMemoKeys As String = Nothing _
                                      , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                      , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                      , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String

        ' Keys that are passed in become filters, and keys left empty become Max() columns of the
        ' same query.
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection
        Dim SBSql As String '客製化Sql
        Dim MaxNum As String '暫存最大值
        '-------------------------------------------------
        ' 參數設定值
        '-------------------------------------------------
        If parActKeys <> Nothing Then Params.Add(TableDBParameter.ActKeys(parActKeys))
        If parPrjCaseKeys <> Nothing Then Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then Params.Add(TableDBParameter.MemoKeys(parMemoKeys))

        'Sql
        If parActKeys = Nothing Then
            ' SBSql starts as Nothing, which compares equal to Nothing, so the first Max item gets
            ' no leading comma and each later one does.
            If SBSql <> Nothing Then SBSql = SBSql & ", "
            SBSql = SBSql & "Max(" & TableColName.ActKeys & ") " & "As " & TableColName.ActKeys
        End If

        If parPrjCaseKeys = Nothing Then
            If SBSql <> Nothing Then SBSql = SBSql & ", "
            SBSql = SBSql & "Max(" & TableColName.PrjCaseKeys & ") " & "As " & TableColName.PrjCaseKeys
        End If

        If parMemoKeys = Nothing Then
            If SBSql <> Nothing Then SBSql = SBSql & ", "
            SBSql = SBSql & "Max(" & TableColName.MemoKeys & ") " & "As " & TableColName.MemoKeys
        End If

        ' With only parActKeys "A1" given, this yields the Max of the PrjCaseKeys and MemoKeys
        ' columns. GetSelectSql then adds the join, the ActKeys filter on @parActKeys and 'Order
        ' By 1'.
        SBSql = " Select " & SBSql

        Try

            ' Concatenating "" turns a Nothing result from GetDBVal into the empty string tested
            ' next.
            MaxNum = CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, parMemoKeys, SBSql) _
                                                   , Params, parSqlCm, parSqlCn, parSqlTrans).GetDBVal & ""
            ' The method returns the next number, not the current maximum. No value gives "1".
            ' "41" gives "42". "007" gives "8", because the Double sum drops leading zeros. A
            ' key of year and number, "113:41", gives "113:42".
            If MaxNum = "" Then
                MaxNum = "1"
            ElseIf IsNumeric(MaxNum) Then
                MaxNum = CDbl(MaxNum) + 1
            Else
                '純字串
                MaxNum = MaxNum.Substring(0, MaxNum.LastIndexOf(":") + 1) & CStr(CDbl(MaxNum.Substring(MaxNum.LastIndexOf(":") + 1)) + 1)
            End If

            Return MaxNum
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "SqlCommand Sub -2-1 用 單一PKey Code 取得 查詢資料 之 DataTable < GetSelectDataForDDL(..) As DataTable"

    ''' <summary>
    ''' 關聯型Table 取得單一PKeyCode查詢資料 ,客製化選項可在Function內容修改
    ''' </summary>    
    ''' <returns>取得單一PKeyCode的資料集DataTable</returns>
    ''' <remarks></remarks>
    Public  Shared Function GetSelectDataForDDL(Optional ByVal parActKeys As String = Nothing _
                                      , Optional ByVal parPrjCaseKeys As String = Nothing _
                                      , Optional ByVal parMemoKeys As String = Nothing _
                                      , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                      , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                      , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As DataTable
        ' Returns the three key columns of the joined rows; each key given narrows the result.
        Dim Params As New MyDBTools.DBBaseTool.ParameterCollection
        Dim SBSql As String

        '-------------------------------------------------
        ' Sql 參數設定值
        '-------------------------------------------------
        If parActKeys <> Nothing Then Params.Add(TableDBParameter.ActKeys(parActKeys))
        If parPrjCaseKeys <> Nothing Then Params.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then Params.Add(TableDBParameter.MemoKeys(parMemoKeys))

        'Sql
        SBSql = " Select " & TableColName.ActKeys & ", " & TableColName.PrjCaseKeys & ", " & TableColName.MemoKeys

        Try
            ' GetSelectDT adds the key parameters itself; the keys, the select list and the
            ' caller's command, connection and transaction are passed on.
            Return GetSelectDT(parActKeys, parPrjCaseKeys, parMemoKeys, SBSql, , , , parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#Region "Sub Sp-AUTO: 自動新增修改資料到DB (DataTable) Sub AutoUpdateDataToDBSrv(DT,SqlDMLType,...)"
    ''' <summary>
    ''' 依據所給定SqlDMLType，自動整理資料新增修改刪除到資料庫
    ''' </summary>
    ''' <param name="parDT">DataTable資料集</param>
    ''' <param name="parSqlDMLType">Sql資料異動暫存類型</param>
    ''' <param name="parSqlCm">****Ref type參數:SqlCommand</param>
    ''' <param name="parSqlCn">****Ref type參數:SqlConnection</param>
    ''' <param name="parSqlTrans">****Ref type參數:SqlTransaction</param>
    ''' <remarks></remarks>
    Public  Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
                                                  , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                                  , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                  , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                  , Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim BlnCheckConnection As Boolean '確認並開啟連線
        ' 取得暫存Columns資料字串
        Dim StrColumns As String = GetSqlTxtByDataTable(parDT, parSqlDMLType)

        '-------------------------------------------------
        'Check Connection a Open
        '-------------------------------------------------
        BlnCheckConnection = CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' SqlDmlPreparation does the row work. It receives the DataTable, the connection and
            ' transaction as they stand after CheckConnection, the DML type, and the target table
            ' taken from parDT.TableName, and UpdateData then applies the changes.
            Dim ObjSqlDml As New SqlDmlPreparation
            With ObjSqlDml
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With

            'Committransaction
            If BlnCheckConnection Then parSqlTrans.Commit()
        Catch ex As Exception
            ' As in the single-row methods, commit and rollback depend on the flag from the
            ' two-argument CheckConnection.
            If BlnCheckConnection Then parSqlTrans.Rollback()
            Throw
        Finally
            '離開時關閉連結
            If BlnCheckConnection Then
                ' Here the release closes the connection through CloseCn and disposes the
                ' transaction; no command is disposed.
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "Sub Sp-AUTO: (DataTables)資料集 自動新增修改資料到DB (DataSet) Sub AutoUpdateDataToDBSrv(DS,SqlDMLType,...)"
    ''' <summary>
    ''' (DataTables)資料集 依據所給定SqlDMLType，自動整理資料新增修改刪除到資料庫
    ''' </summary>
    ''' <param name="parDS">DataTables資料集</param>
    ''' <param name="parSqlDMLType">Sql資料異動暫存類型</param>
    ''' <param name="parSqlCm">****Ref type參數:SqlCommand</param>
    ''' <param name="parSqlCn">****Ref type參數:SqlConnection</param>
    ''' <param name="parSqlTrans">****Ref type參數:SqlTransaction</param>
    ''' <remarks></remarks>
    Public  Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
                                                  , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                                  , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                  , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                  , Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim BlnCheckConnection As Boolean '確認並開啟連線

        '-------------------------------------------------
        'Check Connection a Open
        '-------------------------------------------------
        BlnCheckConnection = CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' Tables are sent one by one in parDS.Tables order, each through the DataTable
            ' overload with this method's connection and transaction; parSqlCm is not passed on.
            ' The first exception stops the loop and reaches the Catch below, so later tables are
            ' not sent.
            For Each DT As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(DT, parSqlDMLType _
                                      , parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
            Next

            'Committransaction
            If BlnCheckConnection Then parSqlTrans.Commit()
        Catch ex As Exception
            ' Commit or rollback happens once for the whole DataSet, after the loop, and only when
            ' this method's flag is set.
            If BlnCheckConnection Then parSqlTrans.Rollback()
            Throw
        Finally
            '離開時關閉連結
            If BlnCheckConnection Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region

End Class
End Namespace
