' Provides shared data-access routines for the codActPayeeKind table: SQL text builders for
' select, insert, edit and delete, wrappers that bind every column as a parameter and run that
' SQL, readers that return DataTables, and a helper that proposes the next numeric code. The
' Get*Sql functions only produce text. InsertData, UpdateData and DeleteData pair that text with
' parameters from DataModule.codActPayeeKind.TableDBParameter and hand both to
' DBSQLTool.CheckConnection before executing. The methods that run SQL, other than GetEmptyDT,
' take an optional command, connection and transaction by reference, so several calls can share
' one unit of work. DataTables read from the database carry TableName, which AutoUpdateDataToDBSrv
' uses as the target table when writing a table back.
Imports MyDBTools
Imports MyDataTableTool

Namespace DAL
''' <summary>
''' All members are Shared, so the class keeps no state; calls share work only through the command,
''' connection and transaction the caller passes.
''' </summary>
Public Class CodActPayeeKind
    Public Shared Function GetDeleteSql() As String
        Dim strSQL As String
        strSQL = " Update codActPayeeKind Set " & vbNewLine &
                        "pekModifyUser = @parpekModifyUser" & vbNewLine &
                        ", pekModifyDTime = @parpekModifyDTime" & vbNewLine &
                 " Where 1=1 " & vbNewLine &
                 " And pekCode = @parpekCode" & vbNewLine &
                 "; " & vbNewLine &
                 " Delete From  CodActPayeeKind" & vbNewLine &
                 " Where 1=1 " & vbNewLine &
                 " And pekCode = @parpekCode" & vbNewLine &
                 "; "
        Return strSQL
    End Function

    Public Shared Function GetEditSql() As String
        Dim strSQL As String
        strSQL = " Update CodActPayeeKind Set " & vbNewLine &
                 "               pekCode = @parpekCode, pekName = @parpekName " & vbNewLine &
                 ", pekLevel = @parpekLevel, pekAliasNo = @parpekAliasNo " & vbNewLine &
                 ", pekAliasName = @parpekAliasName, pekStopFlag = @parpekStopFlag " & vbNewLine &
                 ", pekStopDate = @parpekStopDate, pekCreateUser = @parpekCreateUser " & vbNewLine &
                 ", pekCreateDTime = @parpekCreateDTime, pekModifyUser = @parpekModifyUser, pekModifyDTime = @parpekModifyDTime " & vbNewLine &
                 "                    Where 1=1 " & vbNewLine &
                 "                And pekCode = @parOldpekCode" & vbNewLine

        Return strSQL
    End Function

    ''' <summary>
    ''' The column list and the Values list are in the same order, and each placeholder matches a
    ''' parameter InsertData adds, one per column.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim strSQL As String
        strSQL = " Insert Into CodActPayeeKind ( " & vbNewLine &
                          "pekCode , pekName , pekLevel" & vbNewLine &
                          " , pekAliasNo , pekAliasName , pekStopFlag" & vbNewLine &
                          " , pekStopDate , pekCreateUser , pekCreateDTime" & vbNewLine &
                          " , pekModifyUser , pekModifyDTime                       " & vbNewLine &
                                          "                                  ) Values (" & vbNewLine &
                                          "@parpekCode , @parpekName , @parpekLevel" & vbNewLine &
                                          " , @parpekAliasNo , @parpekAliasName , @parpekStopFlag" & vbNewLine &
                                          " , @parpekStopDate , @parpekCreateUser , @parpekCreateDTime" & vbNewLine &
                                          " , @parpekModifyUser , @parpekModifyDTime                       " & vbNewLine &
                                         "                            )"

        Return strSQL
    End Function

    Public Shared Function GetSelectSql(Optional ByVal parpekCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String

        Dim strSQL As String

        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            strSQL = " Select * "
        End If

        strSQL += "  From  CodActPayeeKind" & vbNewLine &
                "                                Where 1=1 " & vbNewLine

        ' Only the placeholder is added here; the caller must put a pekCode parameter in the
        ' collection, as GetSelectDT and GetPrimaryKeyDataDT do under the same test.
        If parpekCode <> Nothing Then
            strSQL += " And pekCode =  @parpekCode"
        End If

        If parWhereTxt <> Nothing Then
            strSQL += parWhereTxt
        End If

        strSQL += "  Order By  "

        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            ' Default ordering is by the first selected column, which is pekCode in the key-only
            ' and drop-down queries.
            strSQL += "  1  "
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Assigned to every DataTable this class reads from the database, so AutoUpdateDataToDBSrv,
    ''' which takes the target from parDT.TableName, writes such a table back here.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "codActPayeeKind"
        End Get

    End Property

    ''' <summary>
    ''' Binds every column plus OldpekCode, runs GetEditSql and returns "Y" when the statement
    ''' completes; a failure is rolled back when this call owns the connection and is then rethrown.
    ''' parPekLevel defaults to 0, so an omitted level is written as 0 rather than left unchanged.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parPekCode As String, Optional ByVal parPekName As String = Nothing, Optional ByVal parPekLevel As Integer = 0,
                                     Optional ByVal parPekAliasNo As String = Nothing, Optional ByVal parPekAliasName As String = Nothing, Optional ByVal parPekStopFlag As String = Nothing,
                                     Optional ByVal parPekStopDate As String = Nothing, Optional ByVal parPekCreateUser As String = Nothing, Optional ByVal parPekCreateDTime As String = Nothing,
                                     Optional ByVal parPekModifyUser As String = Nothing, Optional ByVal parPekModifyDTime As String = Nothing, Optional ByVal parOldPekCode As String = Nothing,
                                     Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim bNewConnect As Boolean

        '宣告參數
        Dim Params As DBBaseTool.ParameterCollection
        Params = New DBBaseTool.ParameterCollection

        '將所有傳進來的參數放進參數陣列內
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))
        ' With no old code given, OldpekCode equals the new code, so the row is matched on its
        ' current key and the key stays the same.
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.OldpekCode(CStr(IIf(parOldPekCode <> Nothing, parOldPekCode, parPekCode))))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekName(parPekName))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekLevel(parPekLevel))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekAliasNo(parPekAliasNo))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekAliasName(parPekAliasName))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekStopFlag(parPekStopFlag))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekStopDate(parPekStopDate))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCreateUser(parPekCreateUser))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCreateDTime(parPekCreateDTime))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyUser(parPekModifyUser))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyDTime(parPekModifyDTime))

        '檢查連線是否有帶入
        bNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetEditSql)

        ' When CheckConnection returns True, this method owns the command, connection and
        ' transaction and commits, rolls back and disposes them itself. Otherwise the caller's
        ' transaction is left open for the caller to finish.
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If bNewConnect = True Then
                ' The commit runs inside Try, before Finally closes the connection, so the change
                ' is made permanent while the connection is still open.
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bNewConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Only objects this call set up are released; a caller's command and connection stay
            ' usable for further calls in the same transaction.
            If bNewConnect = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Binds one parameter per column in the same order as GetInsertSql and runs it, returning "Y"
    ''' on success. pekLevel defaults to 0 when omitted. Connection ownership, commit and rollback
    ''' follow the same rule as UpdateData.
    ''' </summary>
    Public Shared Function InsertData(ByVal parPekCode As String, Optional ByVal parPekName As String = Nothing, Optional ByVal parPekLevel As Integer = 0,
                                      Optional ByVal parPekAliasNo As String = Nothing, Optional ByVal parPekAliasName As String = Nothing, Optional ByVal parPekStopFlag As String = Nothing,
                                      Optional ByVal parPekStopDate As String = Nothing, Optional ByVal parPekCreateUser As String = Nothing, Optional ByVal parPekCreateDTime As String = Nothing,
                                      Optional ByVal parPekModifyUser As String = Nothing, Optional ByVal parPekModifyDTime As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim bNewConnect As Boolean

        '宣告參數
        Dim Params As DBBaseTool.ParameterCollection
        Params = New DBBaseTool.ParameterCollection

        '將所有傳進來的參數放進參數陣列內
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekName(parPekName))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekLevel(parPekLevel))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekAliasNo(parPekAliasNo))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekAliasName(parPekAliasName))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekStopFlag(parPekStopFlag))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekStopDate(parPekStopDate))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCreateUser(parPekCreateUser))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCreateDTime(parPekCreateDTime))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyUser(parPekModifyUser))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyDTime(parPekModifyDTime))

        '檢查連線是否有帶入
        bNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetInsertSql)

        Try
            'sqlCm = sql Command，及新增資料到資料庫，執行SQL指令
            DBSQLTool.GetDBVal(parSqlCm)
            If bNewConnect = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bNewConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bNewConnect = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Needs only the key and the modify user and time, because GetDeleteSql stamps those before
    ''' deleting. Returns "Y" typed as Object. Failures are rolled back only when this call opened
    ''' the connection, then rethrown.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parPekCode As String, Optional ByVal parPekModifyUser As String = Nothing, Optional ByVal parPekModifyDTime As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As Object

        Dim bNewConnect As Boolean

        '宣告參數
        Dim Params As DBBaseTool.ParameterCollection
        Params = New DBBaseTool.ParameterCollection

        '將所有傳進來的參數放進參數陣列內
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyUser(parPekModifyUser))
        Params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekModifyDTime(parPekModifyDTime))

        '檢查連線是否有帶入
        bNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetDeleteSql)

        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If bNewConnect = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bNewConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bNewConnect = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads rows through GetSelectSql and returns them as a DataTable named TableName. When
    ''' parParams is given, that same collection receives the pekCode parameter, so the caller's
    ''' object is changed. Parameters used by parWhereTxt can be placed in it beforehand. Nothing is
    ''' closed or disposed here.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parPekCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim params As DBBaseTool.ParameterCollection = parParams
        If (params Is Nothing) Then params = New DBBaseTool.ParameterCollection
        ' Added under the same test GetSelectSql uses for its pekCode condition, so the
        ' placeholder and the parameter appear together or not at all.
        If parPekCode <> Nothing Then params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))

        Try
            Dim strSQL As String = GetSelectSql(parPekCode, parSelectTxt, parWhereTxt, parOrderTxt)
            ' The caller's command, connection and transaction are passed, so the query runs in its
            ' unit of work.
            Dim sqlCm As SqlClient.SqlCommand = DBSQLTool.CreateSqlCommand(strSQL, params, parSqlCm, parSqlCn, parSqlTrans)
            Dim dt As DataTable = DBSQLTool.GetDBTable(sqlCm)
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The condition 1=2 is never true, so the query returns no rows while the DataTable still gets
    ''' every table column with its database types, ready for new rows.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Dim strWhereTxt As String = " And 1=2 "
        Return GetSelectDT(parWhereTxt:=strWhereTxt)
    End Function

    ''' <summary>
    ''' Builds a similar shape by hand with no database call. Every column is a string, pekLevel
    ''' included, and it adds OldpekCode, which is not a table column. The names match the
    ''' parameters UpdateData binds, so a row can describe an edit that changes the key.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldpekCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekLevel", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekAliasNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekAliasName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekStopFlag", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekStopDate", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekCreateUser", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekCreateDTime", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekModifyUser", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("pekModifyDTime", DataColumnTool.DataColumnDataType.TypeString))

        dt.TableName = TableName
        Return dt
    End Function

    ''' <summary>
    ''' Filters like GetSelectDT but selects only pekCode, which is also the default Order By
    ''' column. If no transaction was passed, Finally calls DBSQLTool.CloseCn on parSqlCn, so a
    ''' caller's connection without a transaction is closed after this read.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parPekCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim params As DBBaseTool.ParameterCollection = parParams
        If (params Is Nothing) Then params = New DBBaseTool.ParameterCollection
        If Not (parPekCode = Nothing) Then params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))
        Dim strSelectTxt As String = " Select pekCode"

        Try
            Dim strSQL As String = GetSelectSql(parPekCode, strSelectTxt, parWhereTxt, parOrderTxt)
            Dim sqlCm As SqlClient.SqlCommand = DBSQLTool.CreateSqlCommand(strSQL, params, parSqlCm, parSqlCn, parSqlTrans)
            Dim dt As DataTable = DBSQLTool.GetDBTable(sqlCm)
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-column string table named from TablePKColName without a query; unlike
    ''' GetEmptyDTByStringType it sets no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim dt As New DataTable
        Dim dc As DataColumn

        dc = New DataColumn
        dc.ColumnName = DB.ActPayee.DAT.DataModule.codActPayeeKind.TablePKColName.pekCode
        dc.DataType = System.Type.GetType("System.String")
        dt.Columns.Add(dc)

        Return dt
    End Function

    ''' <summary>
    ''' Proposes the next code as the largest existing code plus one. Each trimmed code is
    ''' left-padded with zeros to 40 characters so that the string Max follows numeric order: "9"
    ''' and "10" become …0009 and …0010, and Max picks the second, where unpadded "9" would win.
    ''' Passing parPekCode limits the search to that one code.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parPekCode As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim params As New DBBaseTool.ParameterCollection
        If parPekCode <> Nothing Then params.Add(DB.ActPayee.DAT.DataModule.codActPayeeKind.TableDBParameter.pekCode(parPekCode))
        Dim strSelectTxt As String = " Select Max(Right(Replicate('0', 40) + RTrim(pekCode), 40)) As pekCode"

        Try
            Dim strSQL As String = GetSelectSql(parPekCode, strSelectTxt)
            Dim sqlComm As SqlClient.SqlCommand = DBSQLTool.CreateSqlCommand(strSQL, params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing result into an empty string, which the next test treats
            ' as no existing code.
            Dim strID As String = DBSQLTool.GetDBVal(sqlComm) & ""
            ' No existing code gives "1". Otherwise CDbl drops the padding zeros: a maximum of
            ' …0010 becomes 11, returned without padding. Both branches convert the same way, so a
            ' code that is not numeric makes CDbl throw.
            If strID = "" Then
                strID = "1"
            Else
                If IsNumeric(strID) Then
                    strID = CDbl(strID) + CDbl(1)
                Else
                    strID = CDbl(strID) + CDbl(1)
                End If
            End If
            Return strID
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the key plus an unnamed display column for a drop-down list, indented by one
    ''' full-width space per level above 1. Level 3, code A01, name Cash gives two full-width spaces
    ''' then "A01 Cash". In SQL Server, REPLICATE with a negative count returns NULL, so a level
    ''' below 1 makes the display column NULL. Other arguments pass straight to GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parPekCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim strSelectTxt As String = " Select pekCode, REPLICATE ('　', pekLevel - 1 ) + pekCode + ' ' +pekName "

        Try
            Return GetSelectDT(parPekCode:=parPekCode, parSelectTxt:=strSelectTxt, parWhereTxt:=parWhereTxt, parOrderTxt:=parOrderTxt, parParams:=parParams, parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows of parDT through SqlDmlPreparation to the table named by parDT.TableName,
    ''' with parSqlDMLType choosing the kind of statement. This CheckConnection overload takes only
    ''' the transaction and connection. When it returns True, this method commits or rolls back,
    ''' then closes the connection and disposes the transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bNewConnect As Boolean
        bNewConnect = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim Obj As MyAutoUpdateDBData.SqlDmlPreparation = New MyAutoUpdateDBData.SqlDmlPreparation
            With Obj
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With
            ' The commit follows UpdateData, so a failure there goes to Catch and is rolled back
            ' instead.
            If bNewConnect = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bNewConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bNewConnect = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes each table of parDS in order through the DataTable overload, giving every one the
    ''' same connection and transaction so they share one unit of work. When this overload opened
    ''' the connection, one commit after the loop, or one rollback on failure, covers all tables.
    ''' The loop stops at the first table that fails.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bNewConnect As Boolean
        bNewConnect = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each DT As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(DT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If bNewConnect = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bNewConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bNewConnect = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
