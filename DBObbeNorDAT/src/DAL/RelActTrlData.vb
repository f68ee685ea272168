Imports MyDataTableTool.DataColumnTool
Imports DB.ObbeNor.DAT.DataModule.RelActTrlData
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

Namespace DAL
''' <summary>
''' Builds parameterized SQL for the RelActTrlData table, whose rows are keyed by Absence_No,
''' ActKeys, acvOutlayCode and acvPlanCode. It runs inserts, updates, deletes and selects through
''' the shared database helpers. The writing methods take an optional command, connection and
''' transaction, so several calls can share one transaction; when the caller passes none,
''' CheckConnection decides how each call runs.
''' </summary>
Public Class RelActTrlData

    ''' <summary>
    ''' Removes only the rows that match all four key columns. DeleteData supplies the four values
    ''' for these placeholders; acvOutlayYear plays no part in the match.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Return " Delete From  RelActTrlData
 Where 1=1 
 And Absence_No = @parAbsence_No
 And ActKeys = @parActKeys
 And acvOutlayCode = @paracvOutlayCode
 And acvPlanCode = @paracvPlanCode
; "
    End Function


    Public Shared Function GetEditSql() As String
        Return " Update RelActTrlData Set 
               Absence_No = @parAbsence_No, ActKeys = @parActKeys 
, acvOutlayCode = @paracvOutlayCode, acvPlanCode = @paracvPlanCode, acvOutlayYear = @paracvOutlayYear 
                    Where 1=1 
                And Absence_No = @parOldAbsence_No
                And ActKeys = @parOldActKeys
                And acvOutlayCode = @parOldacvOutlayCode
                And acvPlanCode = @parOldacvPlanCode
"
    End Function


    ''' <summary>
    ''' All five columns are written. acvOutlayYear is the only column outside the key, and
    ''' InsertData defaults it to 0.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Return " Insert Into RelActTrlData ( 
Absence_No , ActKeys , acvOutlayCode
 , acvPlanCode , acvOutlayYear                       
                                  ) Values (
@parAbsence_No , @parActKeys , @paracvOutlayCode
 , @paracvPlanCode , @paracvOutlayYear                       
                            )"
    End Function

    ''' <summary>
    ''' Assembles a SELECT for whichever filters are given. VB compares an empty string as equal to
    ''' Nothing, so a key argument that is Nothing or "" adds no condition. The callers use the same
    ''' test to decide whether to add the matching parameter, which keeps placeholders and
    ''' parameters in step.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parAbsence_No As String = Nothing _
                        , Optional ByVal parActKeys As String = Nothing _
                        , Optional ByVal paracvOutlayCode As String = Nothing _
                        , Optional ByVal paracvPlanCode As String = Nothing _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing) As String
        Dim SqlTxt As String
        ' Custom column text must carry its own Select keyword, as PkColTxt " Select Absence_No,
        ' ..." does in GetPrimaryKeyDataDT.
        If parSelectTxt <> Nothing Then
            SqlTxt = parSelectTxt
        Else
            SqlTxt = " Select * "
        End If

        ' Where 1=1 lets each optional filter, and parWhereTxt, begin with And no matter which
        ' filters come before it.
        SqlTxt += "  From  RelActTrlData
                                Where 1=1 
"

        If parAbsence_No <> Nothing Then
            SqlTxt += " And Absence_No =  @parAbsence_No"
        End If

        If parActKeys <> Nothing Then
            SqlTxt += " And ActKeys =  @parActKeys"
        End If

        If paracvOutlayCode <> Nothing Then
            SqlTxt += " And acvOutlayCode =  @paracvOutlayCode"
        End If

        If paracvPlanCode <> Nothing Then
            SqlTxt += " And acvPlanCode =  @paracvPlanCode"
        End If

        ' Appended as-is, so the text must begin with a space and And, for example " And 1=2 "
        ' from GetEmptyDT. Any placeholders it uses must be supplied by the caller through
        ' parParams.
        If parWhereTxt <> Nothing Then
            SqlTxt += parWhereTxt
        End If

        ' Without parOrderTxt the rows are sorted by ordinal 1, the first selected column, so
        ' Order By is never left empty.
        SqlTxt += "  Order By  "

        If parOrderTxt = Nothing Then
            SqlTxt += "  1  "
        Else
            SqlTxt += parOrderTxt
        End If

        Return SqlTxt
    End Function

    ''' <summary>
    ''' Set as the name of each DataTable that the select methods return. AutoUpdateDataToDBSrv
    ''' passes a table's name on as the target table.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "RelActTrlData"
        End Get

    End Property

    '更新資料到DB，Update
    Public Shared Function UpdateData(ByVal parAbsence_No As String _
                        , ByVal parActKeys As String _
                        , ByVal parAcvOutlayCode As String _
                        , ByVal parAcvPlanCode As String _
                        , Optional ByVal parAcvOutlayYear As Int32 = 0 _
                        , Optional ByVal parOldAbsence_No As String = Nothing _
                        , Optional ByVal parOldActKeys As String = Nothing _
                        , Optional ByVal parOldAcvOutlayCode As String = Nothing _
                        , Optional ByVal parOldAcvPlanCode As String = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        ' Every key gets both a current and an Old parameter, because GetEditSql uses the Old ones
        ' in its Where clause.
        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        ' When no old key is given, the new value also serves as the old one. Example:
        ' UpdateData("A1", "K", "O", "P", 5) matches the row keyed A1/K/O/P and rewrites only
        ' acvOutlayYear, to 5.
        Params.Add(TableDBParameter.OldAbsence_No(IIf(parOldAbsence_No <> Nothing, parOldAbsence_No, parAbsence_No)))
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        Params.Add(TableDBParameter.OldActKeys(IIf(parOldActKeys <> Nothing, parOldActKeys, parActKeys)))
        Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        Params.Add(TableDBParameter.OldacvOutlayCode(IIf(parOldAcvOutlayCode <> Nothing, parOldAcvOutlayCode, parAcvOutlayCode)))
        Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        Params.Add(TableDBParameter.OldacvPlanCode(IIf(parOldAcvPlanCode <> Nothing, parOldAcvPlanCode, parAcvPlanCode)))
        Params.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        ' CheckConnection prepares the command from the Edit SQL and these parameters, and its
        ' result decides ownership. Only when it is True does this method commit, roll back, and
        ' dispose the command and connection. Otherwise the caller's transaction stays open, and
        ' the caller must commit it.
        Dim IsInnerTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DAL.RelActTrlData.GetEditSql)
        Try
            GetDBVal(parSqlCm)
            ' A successful run returns "Y". Any error is rethrown, so "Y" is the only value this
            ' method returns.
            If IsInnerTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' Rollback happens only for a transaction this method owns; a transaction the caller
            ' owns is left for the caller to roll back.
            If IsInnerTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' A command and connection that the caller owns stay open, so later calls in the same
            ' transaction can reuse them.
            If IsInnerTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    '傳入參數新增資料到DB，Insert
    Public Shared Function InsertData(ByVal parAbsence_No As String _
                        , ByVal parActKeys As String _
                        , ByVal parAcvOutlayCode As String _
                        , ByVal parAcvPlanCode As String _
                        , Optional ByVal parAcvOutlayYear As Int32 = 0 _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        ' Follows the same pattern as UpdateData but without the Old parameters, since an insert
        ' does not look up an existing row.
        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        Params.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        ' The ownership result from CheckConnection governs commit, rollback and cleanup below,
        ' exactly as in UpdateData.
        Dim IsInnerTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DAL.RelActTrlData.GetInsertSql)
        Try
            GetDBVal(parSqlCm)
            If IsInnerTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsInnerTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInnerTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    '刪除條件為主鍵的資料，Delete
    Public Shared Function DeleteData(ByVal parAbsence_No As String _
                        , ByVal parActKeys As String _
                        , ByVal parAcvOutlayCode As String _
                        , ByVal parAcvPlanCode As String _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing)


        ' acvOutlayYear is not passed, because GetDeleteSql matches on the four key columns only.
        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        Params.Add(TableDBParameter.ActKeys(parActKeys))
        Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        ' Runs GetDeleteSql and returns "Y" on success or rethrows on failure. It follows the same
        ' transaction ownership rule as UpdateData.
        Dim IsInnerTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DAL.RelActTrlData.GetDeleteSql)
        Try
            GetDBVal(parSqlCm)
            If IsInnerTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsInnerTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInnerTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    '傳入參數取得符合條件的資料集 Select
    Public Shared Function GetSelectData(Optional ByVal parAbsence_No As String = Nothing _
                        , Optional ByVal parActKeys As String = Nothing _
                        , Optional ByVal parAcvOutlayCode As String = Nothing _
                        , Optional ByVal parAcvPlanCode As String = Nothing _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        '==================建立SQL的參數集合
        Dim Params As DBBaseTool.ParameterCollection = parParams
        ' The filter parameters are added to the caller's own collection when one is given. Extra
        ' parameters for placeholders in parWhereTxt belong in that collection.
        If Params Is Nothing Then Params = New DBBaseTool.ParameterCollection
        If parAbsence_No <> Nothing Then
            Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        End If

        If parActKeys <> Nothing Then
            Params.Add(TableDBParameter.ActKeys(parActKeys))
        End If

        If parAcvOutlayCode <> Nothing Then
            Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        End If

        If parAcvPlanCode <> Nothing Then
            Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        End If


        Try
            '==========================建立command並放入參數
            Dim RtnDT As DataTable = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAbsence_No, parActKeys, parAcvOutlayCode, parAcvPlanCode, parSelectTxt, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans))
            RtnDT.TableName = TableName
            Return RtnDT
        Catch ex As Exception
            Throw ex
        Finally
            ' With no transaction the connection is closed after the read. Inside a transaction it
            ' stays open for later statements.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    Public Shared Function GetSelectDT(Optional ByVal parAbsence_No As String = Nothing _
                        , Optional ByVal parActKeys As String = Nothing _
                        , Optional ByVal parAcvOutlayCode As String = Nothing _
                        , Optional ByVal parAcvPlanCode As String = Nothing _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        '==================建立SQL的參數集合
        Dim Params As DBBaseTool.ParameterCollection = parParams
        ' Uses the same filtering and execution as GetSelectData, so both methods build identical
        ' commands for identical arguments.
        If Params Is Nothing Then Params = New DBBaseTool.ParameterCollection
        If parAbsence_No <> Nothing Then
            Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        End If

        If parActKeys <> Nothing Then
            Params.Add(TableDBParameter.ActKeys(parActKeys))
        End If

        If parAcvOutlayCode <> Nothing Then
            Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        End If

        If parAcvPlanCode <> Nothing Then
            Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        End If


        Try
            '==========================建立command並放入參數
            Dim RtnDT As DataTable = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAbsence_No, parActKeys, parAcvOutlayCode, parAcvPlanCode, parSelectTxt, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans))
            RtnDT.TableName = TableName
            Return RtnDT
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the table's columns with no rows by passing " And 1=2 " as the Where text, which no
    ''' row satisfies.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        '' 沒有任何資料列的空表
        Dim strExcSQL As String = " And 1=2 "
        Return GetSelectDT(Nothing, Nothing, Nothing, Nothing, Nothing, strExcSQL)
    End Function

    ''' <summary>
    ''' Builds a row layout that matches UpdateData's arguments, including the Old key columns.
    ''' Every column is typed as string, even acvOutlayYear, which UpdateData takes as an integer.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim RtnDT As New DataTable
        RtnDT.Columns.Add(GetNewDataColumnObj("Absence_No", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("OldAbsence_No", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("ActKeys", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("OldActKeys", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("acvOutlayCode", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("OldacvOutlayCode", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("acvPlanCode", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("OldacvPlanCode", DataColumnDataType.TypeString))
        RtnDT.Columns.Add(GetNewDataColumnObj("acvOutlayYear", DataColumnDataType.TypeString))
        RtnDT.TableName = TableName
        Return RtnDT
    End Function

    ''' <summary>
    ''' Uses the same filters as GetSelectDT, but the column list is forced to the four key columns,
    ''' so parSelectTxt is ignored.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAbsence_No As String = Nothing _
                        , Optional ByVal parActKeys As String = Nothing _
                        , Optional ByVal parAcvOutlayCode As String = Nothing _
                        , Optional ByVal parAcvPlanCode As String = Nothing _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        '' 依照主鍵查詢整筆DataTable

        '==================建立SQL的參數集合
        Dim Params As DBBaseTool.ParameterCollection = parParams
        If Params Is Nothing Then Params = New DBBaseTool.ParameterCollection
        If parAbsence_No <> Nothing Then
            Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        End If

        If parActKeys <> Nothing Then
            Params.Add(TableDBParameter.ActKeys(parActKeys))
        End If

        If parAcvOutlayCode <> Nothing Then
            Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        End If

        If parAcvPlanCode <> Nothing Then
            Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        End If

        '==================主鍵欄位資料
        Dim PkColTxt As String = " Select Absence_No, ActKeys, acvOutlayCode, acvPlanCode"
        Try
            Dim RtnDT As DataTable = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAbsence_No, parActKeys, parAcvOutlayCode, parAcvPlanCode, PkColTxt, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans))
            RtnDT.TableName = TableName
            Return RtnDT
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Holds the four key column names taken from TablePKColName, each typed as string, with no
    ''' rows and no database query.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        '傳回只包含主鍵欄位的空資料表
        Dim rtnDT As New DataTable
        Dim PKCol As DataColumn
        PKCol = New DataColumn
        PKCol.ColumnName = DataModule.RelActTrlData.TablePKColName.Absence_No
        PKCol.DataType = System.Type.GetType("System.String")
        rtnDT.Columns.Add(PKCol)
        PKCol = New DataColumn
        PKCol.ColumnName = DataModule.RelActTrlData.TablePKColName.ActKeys
        PKCol.DataType = System.Type.GetType("System.String")
        rtnDT.Columns.Add(PKCol)
        PKCol = New DataColumn
        PKCol.ColumnName = DataModule.RelActTrlData.TablePKColName.acvOutlayCode
        PKCol.DataType = System.Type.GetType("System.String")
        rtnDT.Columns.Add(PKCol)
        PKCol = New DataColumn
        PKCol.ColumnName = DataModule.RelActTrlData.TablePKColName.acvPlanCode
        PKCol.DataType = System.Type.GetType("System.String")
        rtnDT.Columns.Add(PKCol)
        Return rtnDT
    End Function

    ''' <summary>
    ''' Computes the next value for the key columns that are not given as filters. Max is taken for
    ''' each omitted key, over the rows that match the given ones.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parAbsence_No As String = Nothing _
                                , Optional ByVal parActKeys As String = Nothing _
                                , Optional ByVal parAcvOutlayCode As String = Nothing _
                                , Optional ByVal parAcvPlanCode As String = Nothing _
                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '' 傳回本資料表, 給定資料內容的主鍵欄位資料中, 數值最大的值
        '' 如果傳入空白, 則表示傳入為數值, 傳出+1的值
        '==================建立SQL的參數集合
        Dim Params As New DBBaseTool.ParameterCollection
        If parAbsence_No <> Nothing Then
            Params.Add(TableDBParameter.Absence_No(parAbsence_No))
        End If

        If parActKeys <> Nothing Then
            Params.Add(TableDBParameter.ActKeys(parActKeys))
        End If

        If parAcvOutlayCode <> Nothing Then
            Params.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        End If

        If parAcvPlanCode <> Nothing Then
            Params.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        End If

        ' PkColTxt starts as Nothing, so the first Max term gets no leading comma and each later
        ' one does. Example: with only parAbsence_No given, the list becomes Max(ActKeys) As
        ' ActKeys, Max(acvOutlayCode) As acvOutlayCode, Max(acvPlanCode) As acvPlanCode.
        Dim PkColTxt As String
        If parAbsence_No = Nothing Then
            If PkColTxt <> Nothing Then PkColTxt += ", "
            PkColTxt += "Max(Absence_No) As Absence_No"
        End If

        If parActKeys = Nothing Then
            If PkColTxt <> Nothing Then PkColTxt += ", "
            PkColTxt += "Max(ActKeys) As ActKeys"
        End If

        If parAcvOutlayCode = Nothing Then
            If PkColTxt <> Nothing Then PkColTxt += ", "
            PkColTxt += "Max(acvOutlayCode) As acvOutlayCode"
        End If

        If parAcvPlanCode = Nothing Then
            If PkColTxt <> Nothing Then PkColTxt += ", "
            PkColTxt += "Max(acvPlanCode) As acvPlanCode"
        End If

        ' The Select keyword is added here because GetSelectSql expects custom column text to
        ' carry it.
        PkColTxt = " Select " & PkColTxt
        Try
            Dim rtnStr As String = DBSQLTool.GetDBVal(DBSQLTool.CreateSqlCommand(GetSelectSql(parAbsence_No, parActKeys, parAcvOutlayCode, parAcvPlanCode, PkColTxt), Params, parSqlCm, parSqlCn, parSqlTrans)) & ""
            ' An empty result gives "1". Otherwise the maximum is read as a number and increased
            ' by one, so "12" returns "13" and "007" returns "8". A maximum that CDbl cannot
            ' convert throws, and the error is rethrown.
            If rtnStr = "" Then
                rtnStr = "1"
            Else
                If IsNumeric(rtnStr) Then
                    rtnStr = CStr(CDbl(rtnStr) + 1)
                Else
                    rtnStr = CStr(CDbl(rtnStr) + 1)
                End If
            End If
            Return rtnStr
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns only the four key columns for list controls. Filtering, execution and closing the
    ''' connection are left to GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parAbsence_No As String = Nothing _
                                , Optional ByVal parActKeys As String = Nothing _
                                , Optional ByVal parAcvOutlayCode As String = Nothing _
                                , Optional ByVal parAcvPlanCode As String = Nothing _
                                , Optional ByVal parSelectTxt As String = Nothing _
                                , Optional ByVal parWhereTxt As String = Nothing _
                                , Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim sql As String = " Select Absence_No, ActKeys, acvOutlayCode, acvPlanCode"
        Try
            Return GetSelectDT(parAbsence_No, parActKeys, parAcvOutlayCode, parAcvPlanCode, sql, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows of parDT with the given DML type through SqlDmlPreparation, targeting the
    ''' table named by parDT.TableName.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim SqlTxt As String = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType, Nothing, Nothing, Nothing)
        ' This two-argument CheckConnection takes only the transaction and the connection. When it
        ' returns True, this method commits or rolls back, then closes the connection and disposes
        ' the transaction; otherwise the caller finishes them.
        Dim IsInnerTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            With New MyAutoUpdateDBData.SqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The DataTable's name selects the database table. Tables from GetEmptyDT and the
                ' select methods already carry RelActTrlData.
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If IsInnerTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If IsInnerTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInnerTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes every table in the DataSet with one DML type, all over the same connection and
    ''' transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim IsInnerTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' Each table goes through the DataTable overload with this method's connection and
            ' transaction. An error from any table reaches the Catch below, which rolls back when
            ' this overload owns the transaction.
            For Each DT As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(DT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If IsInnerTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If IsInnerTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInnerTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
