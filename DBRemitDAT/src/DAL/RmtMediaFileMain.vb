' Builds and runs the SQL for the rmtMediaFileMain table. Four shared functions return
' parameterised update, insert, delete and select text. The data methods pair that text with
' parameters from DataModule.rmtMediaFileMain.TableDBParameter and execute it through
' MyDBTools.DBSQLTool. Each write method takes an optional command, connection and transaction by
' reference; the Boolean from CheckConnection decides whether the method commits, rolls back and
' releases them itself or leaves that to a caller running several writes in one transaction. Read
' methods name their DataTables from the TableName property, and AutoUpdateDataToDBSrv writes to
' whatever table a DataTable names, so rows read here can be written back.
Imports System.Data
Imports System.Data.SqlClient

Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData

Imports DB.Remit.DAT.DataModule.rmtMediaFileMain
Imports DB.Remit.DAT.DataModule.rmtMediaFileMain.TableDBParameter

Namespace DAL
''' <summary>
''' All members are Shared and the class keeps no fields, so calls share nothing except the command,
''' connection and transaction objects a caller passes between them.
''' </summary>
Public Class RmtMediaFileMain

    Public Shared Function GetDeleteSql() As String
        Dim strSql As String
        strSql = " Update rmtMediaFileMain Set " & vbCrLf & "rmfModifyUser = @parrmfModifyUser" & vbCrLf & ", rmfModifyDTime = @parrmfModifyDTime" & vbCrLf & " Where 1=1 " & vbCrLf & " And rmfNo = @parrmfNo" & vbCrLf & "; " & vbCrLf & " Delete From  RmtMediaFileMain" & vbCrLf & " Where 1=1 " & vbCrLf & " And rmfNo = @parrmfNo" & vbCrLf & "; "
        Return strSql
    End Function

    Public Shared Function GetEditSql() As String
        Dim StrSql As String

        StrSql = " Update RmtMediaFileMain Set " & vbCrLf & _
                "               rmfNo = @parrmfNo, rmfBankCode = @parrmfBankCode " & vbCrLf & _
                ", rmfBankName = @parrmfBankName, rmfBranchCode = @parrmfBranchCode " & vbCrLf & _
                ", rmfBankAccount = @parrmfBankAccount, rmfOrgTaxID = @parrmfOrgTaxID " & vbCrLf & _
                ", rmfYearFormat = @parrmfYearFormat, rmfRecordLength = @parrmfRecordLength " & vbCrLf & _
                ", rmfBytesFlag = @parrmfBytesFlag, rmkCode = @parrmkCode " & vbCrLf & _
                ", rmfFileExtension = @parrmfFileExtension, rmfMemo = @parrmfMemo " & vbCrLf & _
                ", rmfDesc = @parrmfDesc, rmfStopFlag = @parrmfStopFlag " & vbCrLf & _
                ", rmfStopDate = @parrmfStopDate, rmfCreateUser = @parrmfCreateUser " & vbCrLf & _
                ", rmfCreateDTime = @parrmfCreateDTime, rmfModifyUser = @parrmfModifyUser " & vbCrLf & _
                ", rmfModifyDTime = @parrmfModifyDTime, rmfOrderNo = @parrmfOrderNo " & vbCrLf & _
                ", rmfSourNo = @parrmfSourNo, rmfTopNo = @parrmfTopNo " & vbCrLf & _
                ", mfnNo = @parmfnNo, tmtRptHeaderFlag = @partmtRptHeaderFlag " & vbCrLf & _
                ", rmtRptFooterFlag = @parrmtRptFooterFlag, rmtPageHeaderFlag = @parrmtPageHeaderFlag, rmtPageFooterFlag = @parrmtPageFooterFlag " & vbCrLf & _
                "                    Where 1=1 " & vbCrLf & _
                "                And rmfNo = @parOldrmfNo" & vbCrLf & _
            ""
        Return StrSql

    End Function

    ''' <summary>
    ''' Lists 27 columns and 27 placeholders in the same order, rmfNo among them, so the caller
    ''' chooses the key value. A new column must be added to both lists here and as a parameter in
    ''' InsertData, or the statement and its parameters no longer match.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim strSql As String
        strSql = " Insert Into RmtMediaFileMain ( " & vbCrLf & _
                     "rmfNo , rmfBankCode , rmfBankName" & vbCrLf & _
                      " , rmfBranchCode , rmfBankAccount , rmfOrgTaxID" & vbCrLf & _
                      " , rmfYearFormat , rmfRecordLength , rmfBytesFlag" & vbCrLf & _
                      " , rmkCode , rmfFileExtension , rmfMemo" & vbCrLf & _
                      " , rmfDesc , rmfStopFlag , rmfStopDate" & vbCrLf & _
                      " , rmfCreateUser , rmfCreateDTime , rmfModifyUser" & vbCrLf & _
                      " , rmfModifyDTime , rmfOrderNo , rmfSourNo" & vbCrLf & _
                      " , rmfTopNo , mfnNo , tmtRptHeaderFlag" & vbCrLf & _
                      " , rmtRptFooterFlag , rmtPageHeaderFlag , rmtPageFooterFlag" & vbCrLf & _
                      "                                  ) Values (" & vbCrLf & _
                      "@parrmfNo , @parrmfBankCode , @parrmfBankName" & vbCrLf & _
                      " , @parrmfBranchCode , @parrmfBankAccount , @parrmfOrgTaxID" & vbCrLf & _
                      " , @parrmfYearFormat , @parrmfRecordLength , @parrmfBytesFlag" & vbCrLf & _
                      " , @parrmkCode , @parrmfFileExtension , @parrmfMemo" & vbCrLf & _
                      " , @parrmfDesc , @parrmfStopFlag , @parrmfStopDate" & vbCrLf & _
                      " , @parrmfCreateUser , @parrmfCreateDTime , @parrmfModifyUser" & vbCrLf & _
                      " , @parrmfModifyDTime , @parrmfOrderNo , @parrmfSourNo" & vbCrLf & _
                      " , @parrmfTopNo , @parmfnNo , @partmtRptHeaderFlag" & vbCrLf & _
                      " , @parrmtRptFooterFlag , @parrmtPageHeaderFlag , @parrmtPageFooterFlag" & vbCrLf & _
                      "                            )"
        Return strSql
    End Function

    Public Shared Function GetSelectSql(Optional ByVal parrmfNo As Integer = Nothing _
                                                 , Optional ByVal parSelectTxt As String = Nothing _
                                                 , Optional ByVal parWhereTxt As String = Nothing _
                                                 , Optional ByVal parOrderTxt As String = Nothing _
                                                 ) As String
        Dim strSql As String
        ' VB compares a String with Nothing as if it were an empty string, so both Nothing and ""
        ' fall back to " Select *". A supplied select list must stop before FROM, which is
        ' appended next.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If

        strSql = strSql + "  From  RmtMediaFileMain" & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf
        ' parrmfNo defaults to 0, and a zero or negative key adds no filter, so the whole table is
        ' selected.
        If parrmfNo > 0 Then
            strSql = strSql + " And rmfNo =  @parrmfNo"
        End If

        ' parWhereTxt is appended unchanged, directly after the key filter with no separator. It
        ' must therefore begin with a space and " And ", as GetEmptyDT's " And 1=2 " does, and the
        ' caller must supply parameters for any placeholders it names.
        If parWhereTxt <> Nothing Then
            strSql = strSql + parWhereTxt
        End If

        ' ORDER BY is always emitted. Without parOrderTxt it sorts by ordinal 1, the first column
        ' of whatever select list was used, so the statement stays valid for any select list.
        strSql = strSql + "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql = strSql + parOrderTxt
        Else
            strSql = strSql + "  1  "
        End If
        Return strSql
    End Function

    ''' <summary>
    ''' Copied into the TableName of the DataTables these methods return. AutoUpdateDataToDBSrv
    ''' writes to the name a DataTable carries, so this value is what sends edited rows back to this
    ''' table.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "rmtMediaFileMain"
        End Get
    End Property

#Region " Update Data"
    ''' <summary>
    ''' Rewrites the whole row found by parOldRmfNo, or by parRmfNo when no old key is given, using
    ''' GetEditSql. Returns "Y" when the statement runs without an exception. Example: UpdateData(9,
    ''' ..., parOldRmfNo:=7) moves row 7 to key 9. With parOldRmfNo left at 0, the row is matched
    ''' and rewritten under its own key.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parRmfNo As Integer _
                                              , Optional ByVal parRmfBankCode As String = Nothing _
                                              , Optional ByVal parRmfBankName As String = Nothing _
                                              , Optional ByVal parRmfBranchCode As String = Nothing _
                                              , Optional ByVal parRmfBankAccount As String = Nothing _
                                              , Optional ByVal parRmfOrgTaxID As String = Nothing _
                                              , Optional ByVal parRmfYearFormat As String = Nothing _
                                              , Optional ByVal parRmfRecordLength As Integer = 0 _
                                              , Optional ByVal parRmfBytesFlag As String = Nothing _
                                              , Optional ByVal parRmkCode As String = Nothing _
                                              , Optional ByVal parRmfFileExtension As String = Nothing _
                                              , Optional ByVal parRmfMemo As String = Nothing _
                                              , Optional ByVal parRmfDesc As String = Nothing _
                                              , Optional ByVal parRmfStopFlag As String = Nothing _
                                              , Optional ByVal parRmfStopDate As String = Nothing _
                                              , Optional ByVal parRmfCreateUser As String = Nothing _
                                              , Optional ByVal parRmfCreateDTime As String = Nothing _
                                              , Optional ByVal parRmfModifyUser As String = Nothing _
                                              , Optional ByVal parRmfModifyDTime As String = Nothing _
                                              , Optional ByVal parRmfOrderNo As Integer = 0 _
                                              , Optional ByVal parRmfSourNo As Integer = 0 _
                                              , Optional ByVal parRmfTopNo As Integer = 0 _
                                              , Optional ByVal parMfnNo As Integer = 0 _
                                              , Optional ByVal parTmtRptHeaderFlag As String = Nothing _
                                              , Optional ByVal parRmtRptFooterFlag As String = Nothing _
                                              , Optional ByVal parRmtPageHeaderFlag As String = Nothing _
                                              , Optional ByVal parRmtPageFooterFlag As String = Nothing _
                                              , Optional ByVal parOldRmfNo As Integer = Nothing _
                                              , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                              , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                              , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As String

        ' One parameter is added for each placeholder in GetEditSql, including OldrmfNo, which
        ' only the Where clause uses.
        Dim params As New MyDBTools.DBBaseTool.ParameterCollection()

        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        ' An Integer optional declared as Nothing holds 0, and comparing it with Nothing compares
        ' it with 0, so the old key falls back to parRmfNo whenever parOldRmfNo is 0. IIf
        ' evaluates both arms and returns Object, which is why CInt is needed.
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.OldrmfNo(CInt(IIf(parOldRmfNo <> Nothing, parOldRmfNo, parRmfNo))))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankCode(parRmfBankCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankName(parRmfBankName))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBranchCode(parRmfBranchCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankAccount(parRmfBankAccount))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfOrgTaxID(parRmfOrgTaxID))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfYearFormat(parRmfYearFormat))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfRecordLength(parRmfRecordLength))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBytesFlag(parRmfBytesFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmkCode(parRmkCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfFileExtension(parRmfFileExtension))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfMemo(parRmfMemo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfDesc(parRmfDesc))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfStopFlag(parRmfStopFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfStopDate(parRmfStopDate))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfCreateUser(parRmfCreateUser))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfCreateDTime(parRmfCreateDTime))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyUser(parRmfModifyUser))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyDTime(parRmfModifyDTime))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfOrderNo(parRmfOrderNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfSourNo(parRmfSourNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfTopNo(parRmfTopNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.mfnNo(parMfnNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.tmtRptHeaderFlag(parTmtRptHeaderFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtRptFooterFlag(parRmtRptFooterFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtPageHeaderFlag(parRmtPageHeaderFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtPageFooterFlag(parRmtPageFooterFlag))

        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the SQL. The next line executes parSqlCm as it stands after this
        ' call. The returned flag acts as an ownership flag: True makes this method commit or roll
        ' back and then release the command and connection; False leaves all three to the caller.
        Dim trans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetEditSql)
        Try
            ' The value GetDBVal returns is discarded; success is signalled only by reaching the
            ' Return below.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then
                parSqlTrans.Commit()
            End If

            ' Returning inside Try still runs the Finally block, so an owned command and
            ' connection are released after the commit.
            Return "Y"
        Catch ex As Exception
            ' Only an owned transaction is rolled back here. With a caller's transaction the
            ' exception propagates, and rolling back is the caller's decision.
            If trans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' A caller that supplied its own connection and transaction keeps them open for
            ' further statements in the same unit of work.
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region " Insert Data"
    ''' <summary>
    ''' Adds one row holding every column from the arguments, through GetInsertSql, and returns "Y"
    ''' on success. rmfNo is written exactly as given; it is the column GetPrimaryKeyEmptyDT names
    ''' as the key, and GetMaxPKCode computes one above its current maximum. The insert has no Where
    ''' clause, so unlike UpdateData no OldrmfNo parameter is added.
    ''' </summary>
    Public Shared Function InsertData(ByVal parRmfNo As Integer _
                                              , Optional ByVal parRmfBankCode As String = Nothing _
                                              , Optional ByVal parRmfBankName As String = Nothing _
                                              , Optional ByVal parRmfBranchCode As String = Nothing _
                                              , Optional ByVal parRmfBankAccount As String = Nothing _
                                              , Optional ByVal parRmfOrgTaxID As String = Nothing _
                                              , Optional ByVal parRmfYearFormat As String = Nothing _
                                              , Optional ByVal parRmfRecordLength As Integer = 0 _
                                              , Optional ByVal parRmfBytesFlag As String = Nothing _
                                              , Optional ByVal parRmkCode As String = Nothing _
                                              , Optional ByVal parRmfFileExtension As String = Nothing _
                                              , Optional ByVal parRmfMemo As String = Nothing _
                                              , Optional ByVal parRmfDesc As String = Nothing _
                                              , Optional ByVal parRmfStopFlag As String = Nothing _
                                              , Optional ByVal parRmfStopDate As String = Nothing _
                                              , Optional ByVal parRmfCreateUser As String = Nothing _
                                              , Optional ByVal parRmfCreateDTime As String = Nothing _
                                              , Optional ByVal parRmfModifyUser As String = Nothing _
                                              , Optional ByVal parRmfModifyDTime As String = Nothing _
                                              , Optional ByVal parRmfOrderNo As Integer = 0 _
                                              , Optional ByVal parRmfSourNo As Integer = 0 _
                                              , Optional ByVal parRmfTopNo As Integer = 0 _
                                              , Optional ByVal parMfnNo As Integer = 0 _
                                              , Optional ByVal parTmtRptHeaderFlag As String = Nothing _
                                              , Optional ByVal parRmtRptFooterFlag As String = Nothing _
                                              , Optional ByVal parRmtPageHeaderFlag As String = Nothing _
                                              , Optional ByVal parRmtPageFooterFlag As String = Nothing _
                                              , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                              , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                              , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As String

        Dim params As New MyDBTools.DBBaseTool.ParameterCollection()

        ' Arguments the caller leaves out arrive as 0 for numbers and Nothing for strings. The
        ' parameter factories decide how those defaults are sent.
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankCode(parRmfBankCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankName(parRmfBankName))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBranchCode(parRmfBranchCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBankAccount(parRmfBankAccount))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfOrgTaxID(parRmfOrgTaxID))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfYearFormat(parRmfYearFormat))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfRecordLength(parRmfRecordLength))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfBytesFlag(parRmfBytesFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmkCode(parRmkCode))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfFileExtension(parRmfFileExtension))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfMemo(parRmfMemo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfDesc(parRmfDesc))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfStopFlag(parRmfStopFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfStopDate(parRmfStopDate))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfCreateUser(parRmfCreateUser))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfCreateDTime(parRmfCreateDTime))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyUser(parRmfModifyUser))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyDTime(parRmfModifyDTime))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfOrderNo(parRmfOrderNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfSourNo(parRmfSourNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfTopNo(parRmfTopNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.mfnNo(parMfnNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.tmtRptHeaderFlag(parTmtRptHeaderFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtRptFooterFlag(parRmtRptFooterFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtPageHeaderFlag(parRmtPageHeaderFlag))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmtPageFooterFlag(parRmtPageFooterFlag))
        ' Same ownership pattern as UpdateData: the returned flag controls commit, rollback and
        ' release below.
        Dim trans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetInsertSql)
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If trans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Stamps and then deletes the row keyed by parRmfNo, using the batch from GetDeleteSql. The
    ''' function declares no return type, so it returns "Y" as an Object. Nothing in this method
    ''' checks how many rows were affected, so a key that matches no row also returns "Y".
    ''' </summary>
    Public Shared Function DeleteData(ByVal parRmfNo As Integer _
                                              , Optional ByVal parRmfModifyUser As String = Nothing _
                                              , Optional ByVal parRmfModifyDTime As String = Nothing _
                                              , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                              , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                              , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              )

        Dim params As New MyDBTools.DBBaseTool.ParameterCollection()
        ' Only the three values the batch references are sent; the modify user and time are used
        ' only by the Update that runs before the Delete.
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyUser(parRmfModifyUser))
        params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfModifyDTime(parRmfModifyDTime))
        ' Both statements run as one command, so with an owned transaction the stamp and the
        ' delete commit or roll back together.
        Dim trans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetDeleteSql)
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If trans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the text from GetSelectSql and returns the rows as a DataTable named by TableName.
    ''' Placeholders written into parWhereTxt must be supplied through parParams, which also
    ''' receives the key parameter when parRmfNo is nonzero. Unlike GetPrimaryKeyDataDT there is no
    ''' Finally block, so the passed connection is not closed here.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parRmfNo As Integer = 0 _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                ) As DataTable

        '--出力用変数
        Dim dt As DataTable
        '--作業用変数
        Dim params As DBBaseTool.ParameterCollection = parParams

        '------------------------------------------------
        'パラメータコレクションオブジェクト(SqlParameter)
        '------------------------------------------------
        If params Is Nothing Then
            ' Without a caller's collection a fresh one is used, which is enough when the key is
            ' the only placeholder.
            params = New MyDBTools.DBBaseTool.ParameterCollection()
        End If
        If parRmfNo <> 0 Then
            params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        End If
        Try
            '------------------------------------------------
            '２）SQL直叩きの場合
            '------------------------------------------------
            Dim strSql As String = GetSelectSql(parRmfNo, parSelectTxt, parWhereTxt, parOrderTxt)

            ' The caller's command, connection and transaction go to CreateSqlCommand together
            ' with the built text and parameters.
            Dim sqlCm As SqlClient.SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(strSql, params, parSqlCm, parSqlCn, parSqlTrans)
            dt = MyDBTools.DBSQLTool.GetDBTable(sqlCm)
            ' Naming the table lets AutoUpdateDataToDBSrv send edits of these rows back to
            ' rmtMediaFileMain.
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends " And 1=2 ", a condition no row meets. The result has the columns that Select *
    ''' returns and no rows, which makes it a template for new rows. Unlike GetEmptyDTByStringType,
    ''' it needs a database round trip.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(0, Nothing, " And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds the row shape in memory without a database call: 28 string columns, the 27 table
    ''' columns plus OldrmfNo. This lets a row carry its previous key beside the current one, as
    ''' UpdateData takes them.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt As New DataTable

        '------ Add DataColumn
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        ' OldrmfNo is not a table column; it mirrors the @parOldrmfNo placeholder that GetEditSql
        ' matches on.
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldrmfNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfBankCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfBankName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfBranchCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfBankAccount", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfOrgTaxID", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfYearFormat", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        ' Numeric columns such as rmfRecordLength are typed as strings here too, so their values
        ' must be converted before they reach UpdateData or InsertData, which take Integers.
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfRecordLength", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfBytesFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmkCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfFileExtension", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfDesc", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfStopFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfStopDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfCreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfCreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfOrderNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfSourNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmfTopNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mfnNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("tmtRptHeaderFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmtRptFooterFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmtPageHeaderFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("rmtPageFooterFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))


        dt.TableName = TableName

        Return dt
    End Function

    ''' <summary>
    ''' Returns only the rmfNo column for rows matching the key, where and order text, named by
    ''' TableName. With parRmfNo 5 the result has one row if key 5 exists and none otherwise. With 0
    ''' it lists every key, sorted through the default Order By 1.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parRmfNo As Integer = 0 _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                ) As DataTable

        '--作業用変数
        Dim params As DBBaseTool.ParameterCollection = parParams
        ' A caller's collection is used as is, so placeholders in parWhereTxt can be bound
        ' alongside the key.
        If params Is Nothing Then params = New MyDBTools.DBBaseTool.ParameterCollection()

        '------------------------------------------------
        'パラメータコレクションオブジェクト(SqlParameter)
        '------------------------------------------------
        If parRmfNo <> 0 Then
            params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        End If
        ' The select list is fixed to the key column, the same query shape GetSelectDataForDDL
        ' uses.
        Dim pselect As String = " Select rmfNo"
        Try
            '------------------------------------------------
            '２）SQL直叩きの場合
            '------------------------------------------------
            Dim strSql As String = GetSelectSql(parRmfNo, pselect, parWhereTxt, parOrderTxt)

            Dim sqlCm As SqlClient.SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(strSql, params, parSqlCm, parSqlCn, parSqlTrans)
            Dim dt As DataTable = MyDBTools.DBSQLTool.GetDBTable(sqlCm)
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection passed in is closed here unless the caller supplied a transaction, so
            ' later work on a connection without one must reopen it.
            If parSqlTrans Is Nothing Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty table in memory with a single key column typed Int32, named from
    ''' TablePKColName.rmfNo. Unlike the other tables returned here, its TableName is not set.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        '------ Create Empty DataTable
        Dim dt As New DataTable

        '------ Add DataColumn
        Dim dc As New DataColumn()
        dc.ColumnName = DataModule.rmtMediaFileMain.TablePKColName.rmfNo
        ' Int32 here differs from GetEmptyDTByStringType, where the same key is a string column.
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        Return dt
    End Function

    ''' <summary>
    ''' Returns, as a string, one more than the highest rmfNo, or "1" when no row exists. Passing
    ''' parRmfNo narrows the Max to that one key, so the result is that key plus one if it exists
    ''' and "1" if it does not.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parRmfNo As Integer = 0 _
                           , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                           , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                           , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                       ) As String

        '--作業用変数
        Dim strSql As String
        Dim params As New MyDBTools.DBBaseTool.ParameterCollection()


        ' The key parameter is needed only when GetSelectSql writes the key filter.
        If parRmfNo <> 0 Then
            params.Add(DataModule.rmtMediaFileMain.TableDBParameter.rmfNo(parRmfNo))
        End If
        ' An aggregate without GROUP BY returns one row even when nothing matches, holding a null
        ' in that case.
        strSql = " Select Max(rmfNo) As rmfNo"
        Try
            ' The built text reads " Select Max(rmfNo) As rmfNo  From  RmtMediaFileMain Where 1=1
            ' ... Order By 1"; ordering the single aggregate row by its first column changes
            ' nothing.
            Dim sqlCm As SqlClient.SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parRmfNo, strSql), params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing result into an empty string, which the next check maps
            ' to "1".
            Dim strMaxNo As String = MyDBTools.DBSQLTool.GetDBVal(sqlCm) & ""
            If strMaxNo = "" Then
                strMaxNo = "1"
            ElseIf IsNumeric(strMaxNo) Then
                strMaxNo = strMaxNo + 1
            Else
                strMaxNo = strMaxNo + 1
            End If

            Return strMaxNo
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-column list of keys through GetSelectDT. GetPrimaryKeyDataDT runs the same
    ''' select list but closes the connection when no transaction was passed; this method leaves the
    ''' connection open.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parRmfNo As Integer = 0 _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                ) As DataTable
        Dim pselect As String = " Select rmfNo"
        Try
            ' The select text is always " Select rmfNo", so only the key filter, the where text and
            ' the caller's parameters shape the query.
            Return GetSelectDT(parRmfNo, pselect, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Hands a whole DataTable to SqlDmlPreparation, configured with the DML type, the connection,
    ''' the transaction and the target table name before its UpdateData runs. With a caller's
    ''' transaction nothing is committed or closed here, so several tables can be written in one
    ''' unit. Otherwise this call commits on success and rolls back on any exception.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
                                                , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                )
        Dim strSql As String = AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType, Nothing, Nothing, Nothing)
        ' This overload of CheckConnection takes only the transaction and the connection. Its flag
        ' again marks ownership and decides commit, rollback and cleanup below.
        Dim trans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' A new SqlDmlPreparation is created for each call, so nothing carries over between
            ' tables.
            Dim mySqlDmlPreparation As New SqlDmlPreparation
            With mySqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target comes from the DataTable's own TableName, not from this class's
                ' TableName property, so this method writes to whichever table the DataTable
                ' names.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            ' Rows written under a caller's transaction stay uncommitted until that caller
            ' commits.
            If trans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If trans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Owned cleanup closes the connection through CloseCn and disposes the transaction. A
            ' caller's connection and transaction are left untouched for further work.
            If trans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes every DataTable of the DataSet in collection order, all with the same DML type,
    ''' connection and transaction. Each goes through the single-table overload and into the
    ''' database table its own TableName names, so one DataSet can carry rows for several tables.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
                                        , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                        , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                        , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                        )

        Dim trans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' The command argument is passed as Nothing, so only the connection and transaction
            ' are shared with the inner calls. An exception from any table ends the loop before
            ' later tables are written.
            For Each dt As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next

            If trans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            ' When this call owns the transaction, a failure in any table rolls back the one
            ' transaction under which every table in the loop was written.
            If trans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If trans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
