' Reads and writes rows of the mmsTrashBoxAttachment table, whose key is the pair trashNo and
' attNo. Shared functions build the SQL text, and the data methods fill a ParameterCollection from
' TableDBParameter to match that text's placeholders. They then pass both to DBSQLTool, which
' prepares the command, connection and transaction. In UpdateData, InsertData and DeleteData, the
' Boolean from CheckConnection decides whether the method itself commits, rolls back and disposes,
' or leaves that to a caller that passed its own transaction. The AutoUpdateDataToDBSrv overloads
' hand whole DataTables to SqlDmlPreparation instead of building SQL here.
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData.SqlDmlPreparation.CmType
Imports MyAutoUpdateDBData
Imports DB.EMail.DAT.DataModule

Imports System.Data.SqlClient
Imports MyDBTools
Imports MyAutoUpdateDBData.EnumClass
Imports MyDataTableTool
Imports DB.EMail.DAT.DataModule.mmsTrashBoxAttachment

Namespace DAL
''' <summary>
''' Holds only Shared members and no instance state. Each data method takes optional ByRef command,
''' connection and transaction arguments, so a caller can run several calls inside one transaction
''' it owns.
''' </summary>
Public Class mmsTrashBoxAttachment

#Region " Static SQL "
    ''' <summary>
    ''' Deletes at most the one row matching both key columns. "Where 1=1" lets every real condition
    ''' start with "And". DeleteData supplies the two values for the placeholders.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim strDeleteSql As String = " Delete From  " & TableName & vbCrLf
        strDeleteSql &= " Where 1=1 " & vbCrLf
        strDeleteSql &= " And trashNo = @partrashNo" & vbCrLf
        strDeleteSql &= " And attNo = @parattNo" & vbCrLf
        strDeleteSql &= "; "

        Return strDeleteSql
    End Function

    ''' <summary>
    ''' trashNo is not in the SET list but attNo is, and the row is found by the old key
    ''' placeholders. This lets attNo be changed while trashNo stays fixed. UpdateData fills the old
    ''' key from the new key when no old key is given.
    ''' </summary>
    Public Shared Function GetEditSql() As String
        Dim strEditSql As String = " Update " & TableName & " Set " & vbCrLf
        strEditSql &= "               attNo = @parattNo, mailYear = @parmailYear " & vbCrLf
        strEditSql &= ", mailNo = @parmailNo, attFileName = @parattFileName " & vbCrLf
        strEditSql &= ", attExtension = @parattExtension, attContent = @parattContent " & vbCrLf
        strEditSql &= ", attContentType = @parattContentType, attLength = @parattLength " & vbCrLf
        strEditSql &= ", attMemo = @parattMemo, attDesc = @parattDesc " & vbCrLf
        strEditSql &= "                    Where 1=1 " & vbCrLf
        strEditSql &= "                And trashNo = @parOldtrashNo" & vbCrLf
        strEditSql &= "                And attNo = @parOldattNo" & vbCrLf
        Return strEditSql
    End Function

    Public Shared Function GetInsertSql() As String
        Dim strInsertSql As String = " Insert Into " & TableName & " ( " & vbCrLf
        strInsertSql &= "trashNo , attNo , mailYear , mailNo" & vbCrLf
        strInsertSql &= " , attFileName , attExtension , attContent" & vbCrLf
        strInsertSql &= " , attContentType , attLength , attMemo" & vbCrLf
        strInsertSql &= " , attDesc                       " & vbCrLf
        strInsertSql &= "                                  ) Values (" & vbCrLf
        strInsertSql &= "@partrashNo , @parattNo , @parmailYear , @parmailNo" & vbCrLf
        strInsertSql &= " , @parattFileName , @parattExtension , @parattContent" & vbCrLf
        strInsertSql &= " , @parattContentType , @parattLength , @parattMemo" & vbCrLf
        strInsertSql &= " , @parattDesc                       " & vbCrLf
        strInsertSql &= "                            )"
        ' IDENT_CURRENT returns the last identity value generated for the named table in any
        ' session or scope. It is assigned to @parNewtrashNo, which InsertData must declare as a
        ' parameter.
        strInsertSql &= " ; Select @parNewtrashNo =IDENT_CURRENT('" & mmsTrashBoxAttachment.TableName & "') "
        Return strInsertSql
    End Function

    Public Shared Function GetSelectSql( _
                Optional ByVal partrashNo As Integer = 0 _
                , Optional ByVal parattNo As Integer = 0 _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing _
                        ) As String
        Dim strSelectSql = ""
        ' In VB a string compared with Nothing treats Nothing as "", so an empty parSelectTxt also
        ' falls back to "Select *". A custom value replaces the whole clause, so it must include
        ' the Select keyword.
        If parSelectTxt <> Nothing Then
            '自訂選取的欄位
            strSelectSql = parSelectTxt
        Else
            strSelectSql = " Select * "
        End If
        strSelectSql &= "  From  " & TableName & vbCrLf
        strSelectSql &= "                                Where 1=1 " & vbCrLf
        ' A key filter is added only for a positive value, so 0 means "any value" for that key.
        If partrashNo > 0 Then
            strSelectSql &= " And trashNo =  @partrashNo"
        End If
        If parattNo > 0 Then
            strSelectSql &= " And attNo =  @parattNo"
        End If
        ' The text is appended verbatim, straight after the previous condition with no separator.
        ' It must therefore begin with a space and "And".
        If parWhereTxt <> Nothing Then
            '自訂where條件
            strSelectSql &= parWhereTxt
        End If
        ' Order By is always emitted, so parOrderTxt must hold only the column list. The default
        ' "1" sorts by the first selected column.
        strSelectSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            '自訂排序
            strSelectSql &= parOrderTxt
        Else
            strSelectSql &= "  1  "
        End If

        Return strSelectSql

    End Function

    ''' <summary>
    ''' This name goes into every SQL string. It is also stamped on every returned DataTable, which
    ''' AutoUpdateDataToDBSrv later reads to find its target table.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "mmsTrashBoxAttachment"
        End Get
    End Property

#End Region



#Region " Update Function(新增/修改/刪除) "
    '更新資料 (可再細部分insert跟update)
    Public Shared Function UpdateData(ByVal parTrashNo As Integer, ByVal parAttNo As Integer _
                        , Optional ByVal parMailYear As Integer = 0 _
                        , Optional ByVal parMailNo As Integer = 0 _
                        , Optional ByVal parAttFileName As String = Nothing _
                        , Optional ByVal parAttExtension As String = Nothing _
                        , Optional ByVal parAttContent As String = Nothing _
                        , Optional ByVal parAttContentType As String = Nothing _
                        , Optional ByVal parAttLength As Integer = 0 _
                        , Optional ByVal parAttMemo As String = Nothing _
                        , Optional ByVal parAttDesc As String = Nothing _
                        , Optional ByVal parOldTrashNo As Integer = 0 _
                        , Optional ByVal parOldAttNo As Integer = 0 _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        ) As String
        ' Set by CheckConnection. True means this call opened its own connection and transaction
        ' and must finish them. False means the caller's transaction is used and left open.
        Dim pbol_InLocalTransaction As Boolean '內部是否開啟交易機制 

        '設定 parameter 的 value
        Dim pc_and_para As New ParameterCollection
        ' Every column is always in the SET list. An omitted optional argument is therefore
        ' written with its default (0 or Nothing) instead of leaving the stored value untouched.
        pc_and_para.Add(TableDBParameter.trashNo(parTrashNo))
        ' IIf evaluates both branches and returns Object, hence the CInt. A zero old key means
        ' "same as new". For example, UpdateData(7, 2) updates row 7/2 in place, while
        ' UpdateData(7, 3, parOldAttNo:=2) moves attachment 2 of trash entry 7 to number 3.
        pc_and_para.Add(TableDBParameter.OldtrashNo(CInt(IIf(parOldTrashNo <> 0, parOldTrashNo, parTrashNo))))
        pc_and_para.Add(TableDBParameter.attNo(parAttNo))
        pc_and_para.Add(TableDBParameter.OldattNo(CInt(IIf(parOldAttNo <> 0, parOldAttNo, parAttNo))))
        pc_and_para.Add(TableDBParameter.mailYear(parMailYear))
        pc_and_para.Add(TableDBParameter.mailNo(parMailNo))
        pc_and_para.Add(TableDBParameter.attFileName(parAttFileName))
        pc_and_para.Add(TableDBParameter.attExtension(parAttExtension))
        pc_and_para.Add(TableDBParameter.attContent(parAttContent))
        pc_and_para.Add(TableDBParameter.attContentType(parAttContentType))
        pc_and_para.Add(TableDBParameter.attLength(parAttLength))
        pc_and_para.Add(TableDBParameter.attMemo(parAttMemo))
        pc_and_para.Add(TableDBParameter.attDesc(parAttDesc))


        ' Receives the command, transaction and connection ByRef along with the SQL and
        ' parameters. After this call parSqlCm is ready to execute with the edit SQL.
        pbol_InLocalTransaction = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pc_and_para, GetEditSql)
        Try

            ' Executes the UPDATE. Any scalar result is discarded, and success is reported only as
            ' "Y".
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' The rollback happens only for a transaction this method opened. With a caller's
            ' transaction, the exception propagates and the caller decides.
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup runs only when the resources are locally owned. A caller's command and
            ' connection stay open for its further calls.
            If pbol_InLocalTransaction = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same flow as UpdateData, but with the insert batch and no old key. The returned value is "Y"
    ''' on success.
    ''' </summary>
    Public Shared Function InsertData(ByVal parTrashNo As Integer, ByVal parAttNo As Integer _
                        , Optional ByVal parMailYear As Integer = 0 _
                        , Optional ByVal parMailNo As Integer = 0 _
                        , Optional ByVal parAttFileName As String = Nothing _
                        , Optional ByVal parAttExtension As String = Nothing _
                        , Optional ByVal parAttContent As String = Nothing _
                        , Optional ByVal parAttContentType As String = Nothing _
                        , Optional ByVal parAttLength As Integer = 0 _
                        , Optional ByVal parAttMemo As String = Nothing _
                        , Optional ByVal parAttDesc As String = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        ) As String
        Dim pbol_InLocalTransaction As Boolean '內部是否開啟交易機制 

        '設定 parameter 的 value
        Dim pc_and_para As New ParameterCollection
        pc_and_para.Add(TableDBParameter.trashNo(parTrashNo))
        pc_and_para.Add(TableDBParameter.attNo(parAttNo))
        pc_and_para.Add(TableDBParameter.mailYear(parMailYear))
        pc_and_para.Add(TableDBParameter.mailNo(parMailNo))
        pc_and_para.Add(TableDBParameter.attFileName(parAttFileName))
        pc_and_para.Add(TableDBParameter.attExtension(parAttExtension))
        pc_and_para.Add(TableDBParameter.attContent(parAttContent))
        pc_and_para.Add(TableDBParameter.attContentType(parAttContentType))
        pc_and_para.Add(TableDBParameter.attLength(parAttLength))
        pc_and_para.Add(TableDBParameter.attMemo(parAttMemo))
        pc_and_para.Add(TableDBParameter.attDesc(parAttDesc))
        ' Declares the variable the batch assigns IDENT_CURRENT to. Without this parameter, SQL
        ' Server rejects the batch with an undeclared variable error.
        pc_and_para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parNewtrashNo", 0, SqlDbType.Int))


        ' The command built here runs the whole batch: the INSERT followed by the identity
        ' assignment.
        pbol_InLocalTransaction = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pc_and_para, GetInsertSql)
        Try

            ' Executes the INSERT batch. A duplicate trashNo/attNo pair, or any other database
            ' error, goes to the Catch.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If pbol_InLocalTransaction = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Declared without an As clause, so it returns Object. The value is "Y" on success.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parTrashNo As Integer _
                        , ByVal parAttNo As Integer _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        )
        Dim pbol_InLocalTransaction As Boolean '內部是否開啟交易機制 

        '設定 parameter 的 value
        Dim pc_and_para As New ParameterCollection
        pc_and_para.Add(TableDBParameter.trashNo(parTrashNo))
        pc_and_para.Add(TableDBParameter.attNo(parAttNo))


        ' Only the two key parameters are supplied, matching the two placeholders in GetDeleteSql.
        pbol_InLocalTransaction = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pc_and_para, GetDeleteSql)
        Try

            ' Deleting a key that does not exist raises no error here. The method still returns
            ' "Y".
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If pbol_InLocalTransaction = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region " Query Function (查詢) "
    ''' <summary>
    ''' parParams lets the caller pass parameters for placeholders in parWhereTxt. The key
    ''' parameters are added to that same collection object, so the caller's collection gains them
    ''' after the call.
    ''' </summary>
    Public Shared Function GetSelectDT( _
                    Optional ByVal parTrashNo As Integer = 0 _
                    , Optional ByVal parAttNo As Integer = 0 _
                    , Optional ByVal parSelectTxt As String = Nothing _
                    , Optional ByVal parWhereTxt As String = Nothing _
                    , Optional ByVal parOrderTxt As String = Nothing _
                    , Optional ByRef parParams As ParameterCollection = Nothing _
                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                            ) As DataTable

        Dim tmpParams As ParameterCollection = parParams
        If tmpParams Is Nothing Then
            tmpParams = New ParameterCollection
        End If


        ' A parameter is added only for a nonzero key, in step with GetSelectSql emitting the
        ' matching placeholder.
        If parTrashNo <> 0 Then
            tmpParams.Add(TableDBParameter.trashNo(parTrashNo))
        End If

        If parAttNo <> 0 Then
            tmpParams.Add(TableDBParameter.attNo(parAttNo))
        End If


        Try
            ' CreateSqlCommand joins the SQL and parameters with either the caller's command,
            ' connection and transaction or ones it sets up itself.
            Dim cmSelect As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parTrashNo, parAttNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim dtResult As DataTable = MyDBTools.DBSQLTool.GetDBTable(cmSelect)
            ' Naming the table lets it be passed straight to AutoUpdateDataToDBSrv, which takes
            ' the target table from DataTable.TableName.
            dtResult.TableName = TableName
            Return dtResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region " Get Empty DataTable "
    ''' <summary>
    ''' The condition " And 1=2" is never true. The query returns zero rows but the full column
    ''' schema that Select * gives, at the cost of one database round trip.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(, , , " And 1=2 ")
    End Function
    ''' <summary>
    ''' Built in memory with every column typed as string. It adds OldtrashNo and OldattNo columns
    ''' alongside the table's columns to hold the original key, as UpdateData's old-key arguments
    ''' do.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("trashNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldtrashNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldattNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attFileName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attExtension", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContent", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContentType", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attLength", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attMemo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("attDesc", DataColumnTool.DataColumnDataType.TypeString))
        dt.TableName = TableName
        Return dt
    End Function

#End Region

#Region " Get Primary Key Data Table  "
    ''' <summary>
    ''' Returns only the key columns of matching rows. Unlike GetSelectDT, it closes the connection
    ''' afterwards when the caller gave no transaction.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT( _
                    Optional ByVal parTrashNo As Integer = 0 _
                    , Optional ByVal parAttNo As Integer = 0 _
                    , Optional ByVal parSelectTxt As String = Nothing _
                    , Optional ByVal parWhereTxt As String = Nothing _
                    , Optional ByVal parOrderTxt As String = Nothing _
                    , Optional ByRef parParams As ParameterCollection = Nothing _
                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                ) As DataTable
        '設定 parameter 的 value
        Dim pc_and_para As ParameterCollection = parParams
        If pc_and_para Is Nothing Then
            pc_and_para = New ParameterCollection
        End If
        If parTrashNo <> 0 Then
            pc_and_para.Add(TableDBParameter.trashNo(parTrashNo))
        End If
        If parAttNo <> 0 Then
            pc_and_para.Add(TableDBParameter.attNo(parAttNo))
        End If

        ' Passed as the custom select list, so GetSelectSql appends the From, Where and Order By
        ' clauses to it.
        Dim strSelect As String = " Select trashNo, attNo"
        Try
            Dim cmdGetPrimaryKeyData As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parTrashNo, parAttNo, strSelect, parWhereTxt, parOrderTxt), pc_and_para, parSqlCm, parSqlCn, parSqlTrans)
            Dim dataResult As DataTable = DBSQLTool.GetDBTable(cmdGetPrimaryKeyData)
            dataResult.TableName = TableName
            Return dataResult

        Catch ex As Exception
            Throw ex
        Finally
            '關閉資料庫連線
            If parSqlTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function
#End Region

#Region " Get Primary Key Empty DataTable  "
    ''' <summary>
    ''' Built in memory with Int32 key columns named through TablePKColName. No TableName is set on
    ''' this table.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim dt As New DataTable
        Dim dcol As DataColumn

        '設定dt資料行
        dcol = New DataColumn
        dcol.ColumnName = TablePKColName.trashNo
        dcol.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dcol)
        dcol = New DataColumn
        dcol.ColumnName = TablePKColName.attNo
        dcol.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dcol)

        Return dt
    End Function

#End Region

#Region " Get Max Primary Key Code for Insert Data "
    Public Shared Function GetMaxPKCode( _
                        Optional ByVal parTrashNo As Integer = 0 _
                        , Optional ByVal parAttNo As Integer = 0 _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        ) As String

        '設定 parameter 的 value
        Dim pc_and_para As New ParameterCollection
        If parTrashNo <> 0 Then
            pc_and_para.Add(TableDBParameter.trashNo(parTrashNo))
        End If
        If parAttNo <> 0 Then
            pc_and_para.Add(TableDBParameter.attNo(parAttNo))
        End If

        Dim strSelect As String = ""
        ' A comma is inserted only when an earlier Max expression is already present. With both
        ' keys at 0 the list becomes "Max(trashNo) As trashNo, Max(attNo) As attNo".
        If parTrashNo = 0 Then
            If strSelect <> Nothing Then
                strSelect &= ", "
            End If
            strSelect &= "Max(trashNo) As trashNo"
        End If
        If parAttNo = 0 Then
            If strSelect <> Nothing Then
                strSelect &= ", "
            End If
            strSelect &= "Max(attNo) As attNo"
        End If
        strSelect = " Select " & strSelect

        Try
            Dim cmdGetPrimaryKeyData As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parTrashNo, parAttNo, strSelect, Nothing, Nothing), pc_and_para, parSqlCm, parSqlCn, parSqlTrans)

            ' Appending "" turns the scalar into a string. No matching rows (Max gives NULL) is
            ' expected to arrive here as an empty string.
            Dim resultCode As String = MyDBTools.DBSQLTool.GetDBVal(cmdGetPrimaryKeyData) & ""
            ' An empty result starts numbering at "1". Otherwise the value is parsed with CDbl and
            ' incremented, so "3" becomes "4".
            If resultCode = "" Then
                resultCode = "1"
            ElseIf IsNumeric(resultCode) = True Then
                resultCode = CStr(CDbl(resultCode) + 1)
            Else
                resultCode = CStr(CDbl(resultCode) + 1)
            End If
            Return resultCode

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " Get Data for DDL  "
    ''' <summary>
    ''' Returns the two key columns for list controls by delegating to GetSelectDT. The select list
    ''' is fixed to those columns whatever parSelectTxt holds.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL( _
                           Optional ByVal parTrashNo As Integer = 0 _
                           , Optional ByVal parAttNo As Integer = 0 _
                           , Optional ByVal parSelectTxt As String = Nothing _
                           , Optional ByVal parWhereTxt As String = Nothing _
                           , Optional ByVal parOrderTxt As String = Nothing _
                           , Optional ByRef parParams As ParameterCollection = Nothing _
                           , Optional ByRef parSqlCm As SqlCommand = Nothing _
                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                           ) As DataTable


        Dim strSelect As String = " Select trashNo, attNo"

        Try
            Return mmsTrashBoxAttachment.GetSelectDT(parTrashNo, parAttNo, strSelect, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#End Region

    '使用AutoUpdateDB時才需自行寫, 否則預設的就行了 
#Region " AutoUpdateDataToDBSrv (Sync Data From Client to DbSrv) "

    ''' <summary>
    ''' Writes the rows of parDT to the database through SqlDmlPreparation, using the DML type the
    ''' caller chooses. This overload uses the two-argument CheckConnection, which works from the
    ''' transaction and connection only.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType, _
                                                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                                Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                            )
        Dim pbol_InLocalTransaction As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim objATS As New SqlDmlPreparation
            With objATS
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table is read from the DataTable itself, so parDT must carry a real
                ' table name, as the query methods here set.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            '有區域的connection且需要做transaction
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If pbol_InLocalTransaction = True Then
                '有區域的transaction需要做rollback
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Closes the local connection and disposes the local transaction. Both run whether the
            ' write succeeded or failed.
            If pbol_InLocalTransaction = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes every table of parDS in the order of parDS.Tables, sending each through the DataTable
    ''' overload.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, _
                                           Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                           Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                           Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                            )

        Dim pbol_InLocalTransaction As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each dt As DataTable In parDS.Tables
                ' Each table is passed the same connection and transaction. A failure in any table
                ' reaches the Catch below, which rolls back a transaction this overload opened.
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next
            '有區域的connection且需要做transaction
            If pbol_InLocalTransaction = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If pbol_InLocalTransaction = True Then
                '有區域的transaction需要做rollback
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If pbol_InLocalTransaction = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub


#End Region

End Class
End Namespace
