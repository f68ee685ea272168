Imports MyDBTools
Imports MyDBTools.SqlDBProfile
Imports MyDBTools.DBBaseTool
Imports DB.ExchangeRate.DAT.DataModule
Imports MyDataTableTool
Imports MyAutoUpdateDBData

Namespace DAL
''' <summary>
''' Reads and writes rows of the ActPayTrlExchangeRate table, where each row is identified by four
''' integer keys: acmYear, acmTrlNo, acpTrlNo and aceNo. The Get*Sql functions build parameterized
''' SQL text. Each data method fills a ParameterCollection through
''' DataModule.actPayTrlExchangeRate.TableDBParameter and hands the SQL and parameters to DBSQLTool.
''' Query methods return DataTables named from TableName, and AutoUpdateDataToDBSrv later writes a
''' DataTable back through SqlDmlPreparation to the table that name points at. The write methods
''' share one transaction pattern: the Boolean returned by DBSQLTool.CheckConnection decides whether
''' the method itself commits, rolls back and closes, or leaves that to the caller. In the optional
''' integer keys, Nothing means 0, so a zero key is treated as not given.
''' </summary>
Public Class ActPayTrlExchangeRate
    ''' <summary>
    ''' @Name Sql
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        ' Removes the row matched by all four key parameters, so @paracmYear, @paracmTrlNo,
        ' @paracpTrlNo and @paraceNo must all be bound, as DeleteData does. The Where 1=1 lets
        ' every key condition begin with And.
        GetDeleteSql = " Delete From  ActPayTrlExchangeRate" & vbCrLf & _
                      " Where 1=1 " & vbCrLf & _
                      " And acmYear = @paracmYear" & vbCrLf & _
                      " And acmTrlNo = @paracmTrlNo" & vbCrLf & _
                      " And acpTrlNo = @paracpTrlNo" & vbCrLf & _
                      " And aceNo = @paraceNo" & vbCrLf & _
                      "; "
    End Function
    ''' <summary>
    ''' @Name Sql
    ''' </summary>
    Public Shared Function GetEditSql() As String
        ' Every column, keys included, is set from the @par* parameters, while the row is found
        ' through the @parOld* parameters, so a key can be changed in the same statement.
        ' UpdateData fills each @parOld* from the new value when no old key is given, so a plain
        ' update matches the row by its current key.
        GetEditSql = " Update ActPayTrlExchangeRate Set " & vbCrLf & _
                      "               acmYear = @paracmYear, acmTrlNo = @paracmTrlNo " & vbCrLf & _
                       ", acpTrlNo = @paracpTrlNo, aceNo = @paraceNo " & vbCrLf & _
                       ", crnCode = @parcrnCode, crnCName = @parcrnCName " & vbCrLf & _
                       ", crnEName = @parcrnEName, crnSign = @parcrnSign " & vbCrLf & _
                       ", aceMoney = @paraceMoney, acdTrlPayCnt = @paracdTrlPayCnt " & vbCrLf & _
                      "                    Where 1=1 " & vbCrLf & _
                      "                And acmYear = @parOldacmYear" & vbCrLf & _
                      "                And acmTrlNo = @parOldacmTrlNo" & vbCrLf & _
                      "                And acpTrlNo = @parOldacpTrlNo" & vbCrLf & _
                      "                And aceNo = @parOldaceNo" & vbCrLf
    End Function
    ''' <summary>
    ''' @Name Sql
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        ' The column list and the Values list are in the same order, with ten entries each. A
        ' column added to one must be added at the same position in the other and to the parameter
        ' list in InsertData.
        GetInsertSql = " Insert Into ActPayTrlExchangeRate ( " & vbCrLf & _
                      "acmYear , acmTrlNo , acpTrlNo" & vbCrLf & _
                       " , aceNo , crnCode , crnCName" & vbCrLf & _
                       " , crnEName , crnSign , aceMoney" & vbCrLf & _
                       " , acdTrlPayCnt                       " & vbCrLf & _
                       "                                  ) Values (" & vbCrLf & _
                       "@paracmYear , @paracmTrlNo , @paracpTrlNo" & vbCrLf & _
                       " , @paraceNo , @parcrnCode , @parcrnCName" & vbCrLf & _
                       " , @parcrnEName , @parcrnSign , @paraceMoney" & vbCrLf & _
                       " , @paracdTrlPayCnt                       " & vbCrLf & _
                       "                            )"
    End Function
    ''' <summary>
    ''' @Name Sql
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = Nothing, _
                                        Optional ByVal paracmTrlNo As Integer = Nothing, _
                                        Optional ByVal paracpTrlNo As Integer = Nothing, _
                                        Optional ByVal paraceNo As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing) As String
        ' In Visual Basic, String <> Nothing is also False for an empty string, so passing ""
        ' behaves like omitting the select list. A caller's text replaces Select * and must
        ' include the Select keyword itself, as GetPrimaryKeyDataDT and GetMaxPKCode do.
        If parSelectTxt <> Nothing Then
            GetSelectSql = parSelectTxt
        Else
            GetSelectSql = " Select * "
        End If
        GetSelectSql &= "  From  ActPayTrlExchangeRate" & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf
        ' Integer arguments default to Nothing, which is 0, so a key filter is added only for a
        ' positive value. The matching parameter must be in the command's collection. Example:
        ' GetSelectSql(0, 12) yields Select * From ActPayTrlExchangeRate Where 1=1 And acmTrlNo =
        ' @paracmTrlNo Order By 1.
        If paracmYear > Nothing Then GetSelectSql &= " And acmYear =  @paracmYear"
        If paracmTrlNo > Nothing Then GetSelectSql &= " And acmTrlNo =  @paracmTrlNo"
        If paracpTrlNo > Nothing Then GetSelectSql &= " And acpTrlNo =  @paracpTrlNo"
        If paraceNo > Nothing Then GetSelectSql &= " And aceNo =  @paraceNo"
        ' Extra conditions are appended with no separator after the last key condition, so
        ' parWhereTxt must begin with a space and And, as GetEmptyDT's " And 1=2 " does.
        If parWhereTxt <> Nothing Then GetSelectSql &= parWhereTxt

        GetSelectSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            GetSelectSql &= parOrderTxt
        Else
            ' When the caller gives no order, Order By 1 sorts by the first selected column and
            ' keeps the trailing Order By keyword valid.
            GetSelectSql &= "  1  "
        End If
    End Function
    ''' <summary>
    ''' @Name Default TableName
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            ' The DataTables from GetSelectDT, GetPrimaryKeyDataDT and GetEmptyDTByStringType take
            ' this name, and AutoUpdateDataToDBSrv writes to the table named by the DataTable's
            ' TableName.
            TableName = "actPayTrlExchangeRate"
        End Get
    End Property
    ''' <summary>
    ''' @Name 修改資料 (by ByPk, SqlTrans, Values), 以SqlTrans 作為判斷, 須自行commit/rollback
    ''' </summary>
    Public Overloads Shared Function UpdateData(ByVal parAcmYear As Integer, _
                                       ByVal parAcmTrlNo As Integer, _
                                       ByVal parAcpTrlNo As Integer, _
                                       ByVal parAceNo As Integer, _
                                       Optional ByVal parCrnCode As String = Nothing, _
                                       Optional ByVal parCrnCName As String = Nothing, _
                                       Optional ByVal parCrnEName As String = Nothing, _
                                       Optional ByVal parCrnSign As String = Nothing, _
                                       Optional ByVal parAceMoney As Double = Nothing, _
                                       Optional ByVal parAcdTrlPayCnt As String = Nothing, _
                                       Optional ByVal parOldAcmYear As Integer = Nothing, _
                                       Optional ByVal parOldAcmTrlNo As Integer = Nothing, _
                                       Optional ByVal parOldAcpTrlNo As Integer = Nothing, _
                                       Optional ByVal parOldAceNo As Integer = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Builds the update parameters, runs GetEditSql and returns "Y"; any failure is rethrown
        ' after the rollback below. Every column is written, so omitted optional values are sent
        ' as their defaults (for example 0 for aceMoney) rather than kept from the stored row.
        Dim mlocParams As DBBaseTool.ParameterCollection
        Dim mlocIsExistTrans As Boolean

        mlocParams = New DBBaseTool.ParameterCollection
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        ' A zero old key means that key is not being changed, so the old-key parameter repeats the
        ' new value. Example: to move a row from aceNo 3 to 4, pass parAceNo 4 and parOldAceNo 3;
        ' the other three old keys fall back to their new values.
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.OldacmYear(IIf(parOldAcmYear <> Nothing, parOldAcmYear, parAcmYear)))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.OldacmTrlNo(IIf(parOldAcmTrlNo <> Nothing, parOldAcmTrlNo, parAcmTrlNo)))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.OldacpTrlNo(IIf(parOldAcpTrlNo <> Nothing, parOldAcpTrlNo, parAcpTrlNo)))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.OldaceNo(IIf(parOldAceNo <> Nothing, parOldAceNo, parAceNo)))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnCode(parCrnCode))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnCName(parCrnCName))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnEName(parCrnEName))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnSign(parCrnSign))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceMoney(parAceMoney))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acdTrlPayCnt(parAcdTrlPayCnt))

        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and SQL, and GetDBVal then runs parSqlCm. The Boolean result decides
        ' ownership: when True, this method commits or rolls back and then disposes the command
        ' and closes the connection; when False, the caller must commit or roll back.
        mlocIsExistTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mlocParams, GetEditSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            If mlocIsExistTrans Then
                ' The commit comes only after the statement has run, and only when the flag is
                ' True; with a False flag nothing is committed here.
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            ' The rollback runs before the exception is rethrown, so by the time the caller sees
            ' the error, the owned transaction has already been undone.
            If mlocIsExistTrans Then
                parSqlTrans.Rollback()
            End If

            Throw ex
        Finally
            ' This cleanup runs on both the success and failure paths, but only when the flag is
            ' True; with a False flag the caller's command and connection are not closed here and
            ' can be used for further statements.
            If mlocIsExistTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' @Name 新增資料 (by Values), 以SqlTrans 作為判斷, 須自行commit/rollback
    ''' </summary>
    Public Overloads Shared Function InsertData(ByVal parAcmYear As Integer, _
                                       ByVal parAcmTrlNo As Integer, _
                                       ByVal parAcpTrlNo As Integer, _
                                       ByVal parAceNo As Integer, _
                                       Optional ByVal parCrnCode As String = Nothing, _
                                       Optional ByVal parCrnCName As String = Nothing, _
                                       Optional ByVal parCrnEName As String = Nothing, _
                                       Optional ByVal parCrnSign As String = Nothing, _
                                       Optional ByVal parAceMoney As Double = Nothing, _
                                       Optional ByVal parAcdTrlPayCnt As String = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Follows the same pattern as UpdateData but with GetInsertSql. All ten columns are bound,
        ' so omitted optional values are inserted as their defaults (for example 0 for aceMoney),
        ' and the four keys are sent even when zero.
        Dim mlocParams As DBBaseTool.ParameterCollection
        Dim mlocIsExistTrans As Boolean

        mlocParams = New DBBaseTool.ParameterCollection
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnCode(parCrnCode))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnCName(parCrnCName))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnEName(parCrnEName))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.crnSign(parCrnSign))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceMoney(parAceMoney))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acdTrlPayCnt(parAcdTrlPayCnt))
        ' Same ownership rule as UpdateData: commit, rollback and cleanup happen here only when
        ' CheckConnection returns True.
        mlocIsExistTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mlocParams, GetInsertSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            If mlocIsExistTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If mlocIsExistTrans Then
                parSqlTrans.Rollback()
            End If

            Throw ex
        Finally
            If mlocIsExistTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' @Name 刪除資料 (by PK, Optional SqlTrans), 如有SqlTrans, 則不會commit/rollback
    ''' </summary>
    Public Overloads Shared Function DeleteData(ByVal parAcmYear As Integer, _
                                       ByVal parAcmTrlNo As Integer, _
                                       ByVal parAcpTrlNo As Integer, _
                                       ByVal parAceNo As Integer, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Binds only the four key parameters that GetDeleteSql uses. The function has no declared
        ' return type, so its "Y" result comes back as Object.
        Dim mlocParams As DBBaseTool.ParameterCollection
        Dim mlocIsExistTrans As Boolean

        mlocParams = New DBBaseTool.ParameterCollection
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))

        ' Same ownership rule as UpdateData: with a True result this call commits or rolls back
        ' and closes the connection; otherwise the caller finishes the transaction.
        mlocIsExistTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mlocParams, GetDeleteSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            If mlocIsExistTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If mlocIsExistTrans Then
                parSqlTrans.Rollback()
            End If

            Throw ex
        Finally
            If mlocIsExistTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' @Name 從資料庫撈出資料表（DataTable）
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parAcmYear As Integer = Nothing, _
                                       Optional ByVal parAcmTrlNo As Integer = Nothing, _
                                       Optional ByVal parAcpTrlNo As Integer = Nothing, _
                                       Optional ByVal parAceNo As Integer = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        '將參數分離 做成class內使用的 區域變數
        Dim mlocParams As DBBaseTool.ParameterCollection = parParams

        '如果 傳入值是 null 則 new 一組空白的出來
        If mlocParams Is Nothing Then mlocParams = New DBBaseTool.ParameterCollection

        '之後 使用 mlocParams 代入參數 與 傳遞

        If parAcmYear <> Nothing Then
            ' When parParams is given, mlocParams is that same collection object, so the key
            ' parameters added here also appear in the caller's collection after the call;
            ' parameters used by parWhereTxt can be supplied the same way. A key parameter is
            ' added when non-zero, while GetSelectSql adds its condition only when positive.
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        If parAcpTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAceNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))
        End If

        Try
            Dim mlocRtnTable As DataTable
            ' GetSelectSql and mlocParams are built from the same key arguments, so each
            ' condition's parameter is present. CreateSqlCommand combines them with the optional
            ' command, connection and transaction, and GetDBTable returns the rows. Example:
            ' parAcmTrlNo 12 with everything else omitted returns all columns of the rows whose
            ' acmTrlNo is 12, ordered by the first column.
            mlocRtnTable = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcmTrlNo, parAcpTrlNo, parAceNo, parSelectTxt, parWhereTxt, parOrderTxt), mlocParams, parSqlCm, parSqlCn, parSqlTrans))
            ' Naming the table lets the result go straight to AutoUpdateDataToDBSrv, which uses
            ' TableName as the target.
            mlocRtnTable.TableName = TableName
            Return mlocRtnTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' @Name 取得空白DataTable，(無資料)
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        ' The always-false condition returns no rows but keeps the column set and types of Select
        ' *, giving an empty table with the database schema to fill.
        Return GetSelectDT(,,,, , " And 1=2 ")
    End Function
    ''' <summary>
    ''' @Name 取得空白DataTable，(無資料)，因為有些DBNull 塞不進去型別，建空table再塞資料
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' Every column is created as a string column, including the Old* copies of the four keys,
        ' which match GetEditSql's @parOld* names. This lets values be placed in the table before
        ' they are converted to their database types.
        Dim mlocRtnTable As New DataTable
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmYear", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmYear", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmTrlNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmTrlNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpTrlNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacpTrlNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("aceNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldaceNo", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("crnCode", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("crnCName", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("crnEName", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("crnSign", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("aceMoney", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        mlocRtnTable.Columns.Add(DataColumnTool.GetNewDataColumnObj("acdTrlPayCnt", _
                                        MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))

        ' Named like the query results, so the table can be passed to AutoUpdateDataToDBSrv as the
        ' same target.
        mlocRtnTable.TableName = TableName
        Return mlocRtnTable
    End Function
    ''' <summary>
    ''' @Name 取出此table 最主要的key, 並且為distinct
    ''' </summary>
    Public Overloads Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = Nothing, _
                                       Optional ByVal parAcmTrlNo As Integer = Nothing, _
                                       Optional ByVal parAcpTrlNo As Integer = Nothing, _
                                       Optional ByVal parAceNo As Integer = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        '限定是class內 所使用的 區域變數
        Dim mlocParams As New DBBaseTool.ParameterCollection

        ' Uses a fresh parameter collection holding only the non-zero keys, so any parameter
        ' referenced by parWhereTxt must be one of these four.
        If parAcmYear <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        If parAcpTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAceNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))
        End If

        ' The select list is fixed to the four key columns, replacing whatever parSelectTxt holds.
        Dim mlocSelect As String = " Select acmYear, acmTrlNo, acpTrlNo, aceNo"

        Try
            Dim mlocRtnTable As DataTable
            mlocRtnTable = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcmTrlNo, parAcpTrlNo, parAceNo, mlocSelect, parWhereTxt, parOrderTxt), mlocParams, parSqlCm, parSqlCn, parSqlTrans))
            mlocRtnTable.TableName = TableName
            Return mlocRtnTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' @Name 取出此table 最主要的key, 並且為distinct, 並且為全空白
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Builds the key-only schema without a query: four Int32 columns named from
        ' TablePKColName, in the same order as the key select list, with no rows.
        Dim mlocRtnTable As New DataTable

        Dim mlocDataColumn As DataColumn

        mlocDataColumn = New DataColumn
        mlocDataColumn.ColumnName = DataModule.actPayTrlExchangeRate.TablePKColName.acmYear
        mlocDataColumn.DataType = System.Type.GetType("System.Int32")
        mlocRtnTable.Columns.Add(mlocDataColumn)

        mlocDataColumn = New DataColumn
        mlocDataColumn.ColumnName = DataModule.actPayTrlExchangeRate.TablePKColName.acmTrlNo
        mlocDataColumn.DataType = System.Type.GetType("System.Int32")
        mlocRtnTable.Columns.Add(mlocDataColumn)

        mlocDataColumn = New DataColumn
        mlocDataColumn.ColumnName = DataModule.actPayTrlExchangeRate.TablePKColName.acpTrlNo
        mlocDataColumn.DataType = System.Type.GetType("System.Int32")
        mlocRtnTable.Columns.Add(mlocDataColumn)

        mlocDataColumn = New DataColumn
        mlocDataColumn.ColumnName = DataModule.actPayTrlExchangeRate.TablePKColName.aceNo
        mlocDataColumn.DataType = System.Type.GetType("System.Int32")
        mlocRtnTable.Columns.Add(mlocDataColumn)

        Return mlocRtnTable
    End Function
    ''' <summary>
    ''' @Name 取出所有key, 與條件相符的資料，為最大的 PKCode
    ''' </summary>
    Public Overloads Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = Nothing, _
                                           Optional ByVal parAcmTrlNo As Integer = Nothing, _
                                           Optional ByVal parAcpTrlNo As Integer = Nothing, _
                                           Optional ByVal parAceNo As Integer = Nothing, _
                                           Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                           Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                           Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Supplied (non-zero) keys become filters, and each omitted key is returned as its
        ' maximum. For example, giving acmYear, acmTrlNo and acpTrlNo and omitting aceNo asks for
        ' the next aceNo under those three values.
        Dim mlocParams As New DBBaseTool.ParameterCollection

        If parAcmYear <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        If parAcpTrlNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAceNo <> Nothing Then
            mlocParams.Add(DataModule.actPayTrlExchangeRate.TableDBParameter.aceNo(parAceNo))
        End If

        '處理 mlocSelectTxt
        Dim mlocSelectTxt As String
        ' mlocSelectTxt starts as Nothing, which compares equal to an empty string, so the first
        ' Max term gets no leading comma and each later term does. Example: omitting acpTrlNo and
        ' aceNo gives Select Max(acpTrlNo) As acpTrlNo, Max(aceNo) As aceNo.
        If parAcmYear = Nothing Then
            If mlocSelectTxt <> Nothing Then
                mlocSelectTxt &= ", "
            End If
            mlocSelectTxt &= "Max(acmYear) As acmYear"
        End If
        If parAcmTrlNo = Nothing Then
            If mlocSelectTxt <> Nothing Then
                mlocSelectTxt &= ", "
            End If
            mlocSelectTxt &= "Max(acmTrlNo) As acmTrlNo"
        End If
        If parAcpTrlNo = Nothing Then
            If mlocSelectTxt <> Nothing Then
                mlocSelectTxt &= ", "
            End If
            mlocSelectTxt &= "Max(acpTrlNo) As acpTrlNo"
        End If
        If parAceNo = Nothing Then
            If mlocSelectTxt <> Nothing Then
                mlocSelectTxt &= ", "
            End If
            mlocSelectTxt &= "Max(aceNo) As aceNo"
        End If
        mlocSelectTxt = " Select " & mlocSelectTxt

        Try
            Dim mlocSqlCm As SqlClient.SqlCommand
            ' No order or extra where text is passed, so GetSelectSql appends Order By 1, which
            ' refers to the first aggregate column.
            mlocSqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcmTrlNo, parAcpTrlNo, parAceNo, mlocSelectTxt), mlocParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim mlocMaxVal As String
            ' Appending an empty string turns a Nothing or DBNull value into "", which is what the
            ' query yields when Max finds no matching rows.
            mlocMaxVal = DBSQLTool.GetDBVal(mlocSqlCm) & ""
            ' Example: with aceNo values 1, 2 and 4 under the given keys, Max is 4 and the result
            ' is "5"; with no rows the result is "1". The sum is a Double assigned to a String, so
            ' the key comes back as text.
            If mlocMaxVal = "" Then
                mlocMaxVal = "1"
            Else
                If IsNumeric(mlocMaxVal) Then
                    mlocMaxVal = CDbl(mlocMaxVal) + 1
                Else
                    mlocMaxVal = CDbl(mlocMaxVal) + 1 '先預留部分，如果還有其他決定
                End If
            End If
            Return mlocMaxVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' @Name 從資料庫撈出資料表，供DDL用，資料來源為 GetSelectDT，只撈主鍵欄位
    ''' </summary>
    Public Overloads Shared Function GetSelectDataForDDL(Optional ByVal parAcmYear As Integer = Nothing, _
                                       Optional ByVal parAcmTrlNo As Integer = Nothing, _
                                       Optional ByVal parAcpTrlNo As Integer = Nothing, _
                                       Optional ByVal parAceNo As Integer = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        ' Delegates to GetSelectDT with the select list fixed to the four key columns, so the
        ' result carries only keys. The key filters, where text, order and connection objects pass
        ' through unchanged.
        Dim mlocSelect As String = " Select acmYear, acmTrlNo, acpTrlNo, aceNo"
        Try
            Return GetSelectDT(parAcmYear, parAcmTrlNo, parAcpTrlNo, parAceNo, mlocSelect, parWhereTxt, parOrderTxt, , parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '使用Framework的AutoUpdateDBData

    ''' <summary>
    ''' @Name 使用dataTable更新資料到db
    ''' </summary>
    Public Overloads Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, _
                                            ByVal parSqlDMLType As EnumClass.SqlDMLType, _
                                            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' A Nothing table is ignored before any connection or transaction is checked.
        If parDT Is Nothing Then
            Exit Sub
        End If

        '以SqlTrans 作為判斷, 須自行commit/rollback
        Dim mlocIsExistTrans As Boolean
        ' This CheckConnection overload takes only the transaction and connection. As in
        ' UpdateData, a True result makes this call responsible for commit, rollback and closing.
        mlocIsExistTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' SqlDmlPreparation receives parDT as its source, together with the connection,
            ' transaction and DML type. The table it updates is named by parDT.TableName, which
            ' the query methods set from TableName.
            Dim mlocSqlDmlPreparation As New SqlDmlPreparation
            With mlocSqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With

            '以SqlTrans 作為判斷, 須自行commit/rollback
            If mlocIsExistTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If mlocIsExistTrans Then
                parSqlTrans.Rollback()
            End If

            Throw ex
        Finally
            ' When this call owns them, the connection is closed through DBSQLTool.CloseCn and the
            ' transaction is disposed, on both the success and failure paths.
            If mlocIsExistTrans Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' @Name 使用dataSet更新資料到db
    ''' </summary>
    Public Overloads Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, _
                                            ByVal parSqlDMLType As EnumClass.SqlDMLType, _
                                            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)

        '以SqlTrans 作為判斷, 須自行commit/rollback
        Dim mlocIsExistTrans As Boolean
        ' The connection is checked once, before the loop, and the same connection and transaction
        ' variables are passed to each table; tables are written in the order of parDS.Tables.
        mlocIsExistTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            For Each tempDT As DataTable In parDS.Tables
                ' Each inner call runs its own CheckConnection on these variables, so whether it
                ' commits on its own follows that call's result; the commit or rollback below
                ' follows this method's outer result.
                AutoUpdateDataToDBSrv(tempDT, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next

            '以SqlTrans 作為判斷, 須自行commit/rollback
            If mlocIsExistTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If mlocIsExistTrans Then
                ' A failure in any table is rolled back here when the outer flag is True, and the
                ' exception is then rethrown.
                parSqlTrans.Rollback()
            End If

            Throw ex
        Finally
            If mlocIsExistTrans Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
