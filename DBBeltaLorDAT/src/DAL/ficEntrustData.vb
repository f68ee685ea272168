Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool.DataColumnTool
Imports MyAutoUpdateDBData
Imports DB.BeltaLor.DAT.DataModule.ficEntrustData


Namespace DAL
 ''' <summary>
 ''' Every member is Shared, so the class keeps no state of its own and is a set of SQL builders and
 ''' executors for the ficEntrustData table, whose rows are keyed by the pair prjYear and prjCaseNo.
 ''' Most methods take an optional command, connection and transaction ByRef. The Boolean returned
 ''' by CheckConnection decides whether the method itself commits, rolls back and closes them;
 ''' otherwise that is left to whoever holds the transaction.
 ''' </summary>
 Public Class ficEntrustData
    Public Shared Function GetDeleteSql() As String
        Dim strSql As String

        strSql = _
            " Update ficEntrustData Set " & vbCrLf & _
            "ModifyDTime = @parModifyDTime" & vbCrLf & _
            ", ModifyUser = @parModifyUser" & vbCrLf & _
            " Where 1=1 " & vbCrLf & _
            " And prjYear = @parprjYear" & vbCrLf & _
            " And prjCaseNo = @parprjCaseNo" & vbCrLf & _
            "; " & vbCrLf & _
            " Delete From  ficEntrustData" & vbCrLf & _
            " Where 1=1 " & vbCrLf & _
            " And prjYear = @parprjYear" & vbCrLf & _
            " And prjCaseNo = @parprjCaseNo" & vbCrLf & _
            "; "

        Return strSql
    End Function

    Public Shared Function GetEditSql() As String
        Dim strSql As String

        strSql = _
            " Update ficEntrustData Set " & vbCrLf & _
            "               prjYear = @parprjYear, prjCaseNo = @parprjCaseNo " & vbCrLf & _
            ", prjCaseNum = @parprjCaseNum, PayName = @parPayName " & vbCrLf & _
            ", acmMemo = @paracmMemo, V2Money = @parV2Money " & vbCrLf & _
            ", ContractDate = @parContractDate, ContractBDate = @parContractBDate " & vbCrLf & _
            ", ContractEDate = @parContractEDate, PlanName = @parPlanName " & vbCrLf & _
            ", AcpPayMoney = @parAcpPayMoney, VisaMoney = @parVisaMoney " & vbCrLf & _
            ", ReserveMoney = @parReserveMoney, TotalMoney = @parTotalMoney " & vbCrLf & _
            ", gov_y = @pargov_y, gov_n = @pargov_n " & vbCrLf & _
            ", auth_a = @parauth_a, auth_s = @parauth_s " & vbCrLf & _
            ", auth_o = @parauth_o, report_y = @parreport_y " & vbCrLf & _
            ", report_n = @parreport_n, judge_y = @parjudge_y " & vbCrLf & _
            ", judge_n = @parjudge_n, proc_s = @parproc_s " & vbCrLf & _
            ", proc_p = @parproc_p, proc_o = @parproc_o " & vbCrLf & _
            ", check_y = @parcheck_y, check_n = @parcheck_n " & vbCrLf & _
            ", memo1 = @parmemo1, CreateDTime = @parCreateDTime " & vbCrLf & _
            ", CreateUser = @parCreateUser, ModifyDTime = @parModifyDTime " & vbCrLf & _
            ", ModifyUser = @parModifyUser, PassFlag = @parPassFlag " & vbCrLf & _
            ", PassDate = @parPassDate, PassDTime = @parPassDTime, AutoSaveFlag = @parAutoSaveFlag " & vbCrLf & _
            "                    Where 1=1 " & vbCrLf & _
            "                And prjYear = @parOldprjYear And prjCaseNo = @parOldprjCaseNo" & vbCrLf

        Return strSql
    End Function

    Public Shared Function GetInsertSql() As String
        Dim strSql As String

        strSql = _
            " Insert Into ficEntrustData ( " & vbCrLf & _
            "prjYear , prjCaseNo , prjCaseNum" & vbCrLf & _
            " , PayName , acmMemo , V2Money" & vbCrLf & _
            " , ContractDate , ContractBDate , ContractEDate" & vbCrLf & _
            " , PlanName , AcpPayMoney , VisaMoney" & vbCrLf & _
            " , ReserveMoney , TotalMoney , gov_y" & vbCrLf & _
            " , gov_n , auth_a , auth_s" & vbCrLf & _
            " , auth_o , report_y , report_n" & vbCrLf & _
            " , judge_y , judge_n , proc_s" & vbCrLf & _
            " , proc_p , proc_o , check_y" & vbCrLf & _
            " , check_n , memo1 , CreateDTime" & vbCrLf & _
            " , CreateUser , ModifyDTime , ModifyUser" & vbCrLf & _
            " , PassFlag , PassDate , PassDTime" & vbCrLf & _
            " , AutoSaveFlag                       " & vbCrLf & _
            "                                  ) Values (" & vbCrLf & _
            "@parprjYear , @parprjCaseNo , @parprjCaseNum" & vbCrLf & _
            " , @parPayName , @paracmMemo , @parV2Money" & vbCrLf & _
            " , @parContractDate , @parContractBDate , @parContractEDate" & vbCrLf & _
            " , @parPlanName , @parAcpPayMoney , @parVisaMoney" & vbCrLf & _
            " , @parReserveMoney , @parTotalMoney , @pargov_y" & vbCrLf & _
            " , @pargov_n , @parauth_a , @parauth_s" & vbCrLf & _
            " , @parauth_o , @parreport_y , @parreport_n" & vbCrLf & _
            " , @parjudge_y , @parjudge_n , @parproc_s" & vbCrLf & _
            " , @parproc_p , @parproc_o , @parcheck_y" & vbCrLf & _
            " , @parcheck_n , @parmemo1 , @parCreateDTime" & vbCrLf & _
            " , @parCreateUser , @parModifyDTime , @parModifyUser" & vbCrLf & _
            " , @parPassFlag , @parPassDate , @parPassDTime" & vbCrLf & _
            " , @parAutoSaveFlag                       " & vbCrLf & _
            "                            )"

        Return strSql
    End Function

    Public Shared Function GetSelectSql(Optional parprjYear As Integer = Nothing, Optional parprjCaseNo As Integer = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String
        Dim strSql As String
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If
        ' Where 1=1 is always true, so every optional filter below can be appended with a leading
        ' " And" whatever came before it.
        strSql &= _
            "  From  ficEntrustData" & vbCrLf & _
            "                                Where 1=1 " & vbCrLf

        ' Integer optionals default to 0 (Nothing), so a key filter is emitted only for a positive
        ' value. Whoever runs the text must add a parameter with the matching name for each filter
        ' emitted here.
        If parprjYear > 0 Then strSql &= " And prjYear =  @parprjYear"
        If parprjCaseNo > 0 Then strSql &= " And prjCaseNo =  @parprjCaseNo"
        ' The free-form where text is appended verbatim after the key filters, so it must begin
        ' with " And", as GetEmptyDT's " And 1=2 " does.
        If parWhereTxt <> Nothing Then strSql &= parWhereTxt

        ' Order By is always emitted. With no order text the query sorts by ordinal 1, the first
        ' selected column. Order text is therefore given without the keyword, for example
        ' "prjCaseNo Desc".
        strSql &= _
            "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            strSql &= "  1  "
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' This is the name given to the DataTables built or returned here. AutoUpdateDataToDBSrv reads
    ''' parDT.TableName, so tables from these methods can be passed straight back to it.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "ficEntrustData"
        End Get
    End Property

    ''' <summary>
    ''' Rewrites one row through GetEditSql and returns "Y"; any failure is rethrown, never returned
    ''' as another string. Every optional String that is left out is still added as a parameter.
    ''' Because the statement sets all columns, an omitted column is written with whatever
    ''' TableDBParameter makes of Nothing rather than kept. To change a key, pass the new key in
    ''' parPrjYear/parPrjCaseNo and the current one in parOldPrjYear/parOldPrjCaseNo.
    ''' </summary>
    Public Shared Function UpdateData(parPrjYear As Integer, parPrjCaseNo As Integer, _
        Optional parPrjCaseNum As String = Nothing, Optional parPayName As String = Nothing, Optional parAcmMemo As String = Nothing, Optional parV2Money As String = Nothing, Optional parContractDate As String = Nothing, Optional parContractBDate As String = Nothing, Optional parContractEDate As String = Nothing, Optional parPlanName As String = Nothing, Optional parAcpPayMoney As String = Nothing, Optional parVisaMoney As String = Nothing, Optional parReserveMoney As String = Nothing, Optional parTotalMoney As String = Nothing, Optional parGov_y As String = Nothing, Optional parGov_n As String = Nothing, Optional parAuth_a As String = Nothing, Optional parAuth_s As String = Nothing, Optional parAuth_o As String = Nothing, Optional parReport_y As String = Nothing, Optional parReport_n As String = Nothing, Optional parJudge_y As String = Nothing, Optional parJudge_n As String = Nothing, Optional parProc_s As String = Nothing, Optional parProc_p As String = Nothing, Optional parProc_o As String = Nothing, Optional parCheck_y As String = Nothing, Optional parCheck_n As String = Nothing, Optional parMemo1 As String = Nothing, Optional parCreateDTime As String = Nothing, Optional parCreateUser As String = Nothing, Optional parModifyDTime As String = Nothing, Optional parModifyUser As String = Nothing, Optional parPassFlag As String = Nothing, Optional parPassDate As String = Nothing, Optional parPassDTime As String = Nothing, Optional parAutoSaveFlag As String = Nothing, Optional parOldPrjYear As Integer = Nothing, Optional parOldPrjCaseNo As Integer = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim bolDoConnection As Boolean


        Dim myparam As New ParameterCollection
        myparam.Add(TableDBParameter.prjYear(parPrjYear))
        ' An omitted old key arrives as 0, which equals Nothing, so the new key is reused and
        ' WHERE matches the row's current key. Example: parPrjYear 110, parPrjCaseNo 6 and
        ' parOldPrjCaseNo 5 set prjCaseNo to 6 on the row keyed (110, 5). An old key that really
        ' is 0 cannot be addressed this way.
        myparam.Add(TableDBParameter.OldprjYear(IIf(parOldPrjYear <> Nothing, parOldPrjYear, parPrjYear)))
        myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
        myparam.Add(TableDBParameter.OldprjCaseNo(IIf(parOldPrjCaseNo <> Nothing, parOldPrjCaseNo, parPrjCaseNo)))
        myparam.Add(TableDBParameter.prjCaseNum(parPrjCaseNum))
        myparam.Add(TableDBParameter.PayName(parPayName))
        myparam.Add(TableDBParameter.acmMemo(parAcmMemo))
        myparam.Add(TableDBParameter.V2Money(parV2Money))
        myparam.Add(TableDBParameter.ContractDate(parContractDate))
        myparam.Add(TableDBParameter.ContractBDate(parContractBDate))
        myparam.Add(TableDBParameter.ContractEDate(parContractEDate))
        myparam.Add(TableDBParameter.PlanName(parPlanName))
        myparam.Add(TableDBParameter.AcpPayMoney(parAcpPayMoney))
        myparam.Add(TableDBParameter.VisaMoney(parVisaMoney))
        myparam.Add(TableDBParameter.ReserveMoney(parReserveMoney))
        myparam.Add(TableDBParameter.TotalMoney(parTotalMoney))
        myparam.Add(TableDBParameter.gov_y(parGov_y))
        myparam.Add(TableDBParameter.gov_n(parGov_n))
        myparam.Add(TableDBParameter.auth_a(parAuth_a))
        myparam.Add(TableDBParameter.auth_s(parAuth_s))
        myparam.Add(TableDBParameter.auth_o(parAuth_o))
        myparam.Add(TableDBParameter.report_y(parReport_y))
        myparam.Add(TableDBParameter.report_n(parReport_n))
        myparam.Add(TableDBParameter.judge_y(parJudge_y))
        myparam.Add(TableDBParameter.judge_n(parJudge_n))
        myparam.Add(TableDBParameter.proc_s(parProc_s))
        myparam.Add(TableDBParameter.proc_p(parProc_p))
        myparam.Add(TableDBParameter.proc_o(parProc_o))
        myparam.Add(TableDBParameter.check_y(parCheck_y))
        myparam.Add(TableDBParameter.check_n(parCheck_n))
        myparam.Add(TableDBParameter.memo1(parMemo1))
        myparam.Add(TableDBParameter.CreateDTime(parCreateDTime))
        myparam.Add(TableDBParameter.CreateUser(parCreateUser))
        myparam.Add(TableDBParameter.ModifyDTime(parModifyDTime))
        myparam.Add(TableDBParameter.ModifyUser(parModifyUser))
        myparam.Add(TableDBParameter.PassFlag(parPassFlag))
        myparam.Add(TableDBParameter.PassDate(parPassDate))
        myparam.Add(TableDBParameter.PassDTime(parPassDTime))
        myparam.Add(TableDBParameter.AutoSaveFlag(parAutoSaveFlag))

        ' The parameters and the edit text go to CheckConnection together with the ByRef command,
        ' transaction and connection. After this, the code runs parSqlCm as the prepared command
        ' and treats the returned Boolean as the sign that this method owns the transaction and
        ' connection.
        bolDoConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myparam, GetEditSql)
        Try
            '執行實際動作
            GetDBVal(parSqlCm)
            ' Commits only when this method set up the transaction; with a caller's transaction
            ' the write stays pending until the caller commits.
            If bolDoConnection Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            ' Rolls back only an owned transaction; with a caller's transaction the exception
            ' propagates and the caller decides what to undo.
            If bolDoConnection Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Runs on success and failure alike, but only for objects this method owns, so a
            ' caller's connection stays open for its next call.
            If bolDoConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row through GetInsertSql with the same parameter set as UpdateData minus the
    ''' old-key pair, which the insert text does not reference. Any database error, such as a key
    ''' conflict if the table enforces one, is rethrown, after a rollback when the transaction is
    ''' owned here.
    ''' </summary>
    Public Shared Function InsertData(parPrjYear As Integer, parPrjCaseNo As Integer, _
        Optional parPrjCaseNum As String = Nothing, Optional parPayName As String = Nothing, Optional parAcmMemo As String = Nothing, Optional parV2Money As String = Nothing, Optional parContractDate As String = Nothing, Optional parContractBDate As String = Nothing, Optional parContractEDate As String = Nothing, Optional parPlanName As String = Nothing, Optional parAcpPayMoney As String = Nothing, Optional parVisaMoney As String = Nothing, Optional parReserveMoney As String = Nothing, Optional parTotalMoney As String = Nothing, Optional parGov_y As String = Nothing, Optional parGov_n As String = Nothing, Optional parAuth_a As String = Nothing, Optional parAuth_s As String = Nothing, Optional parAuth_o As String = Nothing, Optional parReport_y As String = Nothing, Optional parReport_n As String = Nothing, Optional parJudge_y As String = Nothing, Optional parJudge_n As String = Nothing, Optional parProc_s As String = Nothing, Optional parProc_p As String = Nothing, Optional parProc_o As String = Nothing, Optional parCheck_y As String = Nothing, Optional parCheck_n As String = Nothing, Optional parMemo1 As String = Nothing, Optional parCreateDTime As String = Nothing, Optional parCreateUser As String = Nothing, Optional parModifyDTime As String = Nothing, Optional parModifyUser As String = Nothing, Optional parPassFlag As String = Nothing, Optional parPassDate As String = Nothing, Optional parPassDTime As String = Nothing, Optional parAutoSaveFlag As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim bolDoConnection As Boolean


        Dim myparam As New ParameterCollection
        myparam.Add(TableDBParameter.prjYear(parPrjYear))
        myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
        myparam.Add(TableDBParameter.prjCaseNum(parPrjCaseNum))
        myparam.Add(TableDBParameter.PayName(parPayName))
        myparam.Add(TableDBParameter.acmMemo(parAcmMemo))
        myparam.Add(TableDBParameter.V2Money(parV2Money))
        myparam.Add(TableDBParameter.ContractDate(parContractDate))
        myparam.Add(TableDBParameter.ContractBDate(parContractBDate))
        myparam.Add(TableDBParameter.ContractEDate(parContractEDate))
        myparam.Add(TableDBParameter.PlanName(parPlanName))
        myparam.Add(TableDBParameter.AcpPayMoney(parAcpPayMoney))
        myparam.Add(TableDBParameter.VisaMoney(parVisaMoney))
        myparam.Add(TableDBParameter.ReserveMoney(parReserveMoney))
        myparam.Add(TableDBParameter.TotalMoney(parTotalMoney))
        myparam.Add(TableDBParameter.gov_y(parGov_y))
        myparam.Add(TableDBParameter.gov_n(parGov_n))
        myparam.Add(TableDBParameter.auth_a(parAuth_a))
        myparam.Add(TableDBParameter.auth_s(parAuth_s))
        myparam.Add(TableDBParameter.auth_o(parAuth_o))
        myparam.Add(TableDBParameter.report_y(parReport_y))
        myparam.Add(TableDBParameter.report_n(parReport_n))
        myparam.Add(TableDBParameter.judge_y(parJudge_y))
        myparam.Add(TableDBParameter.judge_n(parJudge_n))
        myparam.Add(TableDBParameter.proc_s(parProc_s))
        myparam.Add(TableDBParameter.proc_p(parProc_p))
        myparam.Add(TableDBParameter.proc_o(parProc_o))
        myparam.Add(TableDBParameter.check_y(parCheck_y))
        myparam.Add(TableDBParameter.check_n(parCheck_n))
        myparam.Add(TableDBParameter.memo1(parMemo1))
        myparam.Add(TableDBParameter.CreateDTime(parCreateDTime))
        myparam.Add(TableDBParameter.CreateUser(parCreateUser))
        myparam.Add(TableDBParameter.ModifyDTime(parModifyDTime))
        myparam.Add(TableDBParameter.ModifyUser(parModifyUser))
        myparam.Add(TableDBParameter.PassFlag(parPassFlag))
        myparam.Add(TableDBParameter.PassDate(parPassDate))
        myparam.Add(TableDBParameter.PassDTime(parPassDTime))
        myparam.Add(TableDBParameter.AutoSaveFlag(parAutoSaveFlag))

        ' The same ownership rule as UpdateData applies: commit, rollback and disposal below
        ' happen only when CheckConnection returned True.
        bolDoConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myparam, GetInsertSql)
        Try
            GetDBVal(parSqlCm)  '執行實際動作
            If bolDoConnection Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If bolDoConnection Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolDoConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row keyed by (parPrjYear, parPrjCaseNo) through GetDeleteSql and returns "Y". No
    ''' return type is declared, so VB gives the function an Object return holding that string. Only
    ''' four parameters are built because the delete batch references only the key and the two
    ''' modify columns.
    ''' </summary>
    Public Shared Function DeleteData(parPrjYear As Integer, parPrjCaseNo As Integer, _
        Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bolDoConnection As Boolean


        Dim myparam As New ParameterCollection
        myparam.Add(TableDBParameter.prjYear(parPrjYear))
        myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
        ' ModifyDTime and ModifyUser are passed as Nothing, so the stamping UPDATE writes whatever
        ' TableDBParameter produces for Nothing.
        myparam.Add(TableDBParameter.ModifyDTime(Nothing))
        myparam.Add(TableDBParameter.ModifyUser(Nothing))

        bolDoConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myparam, GetDeleteSql)
        Try
            '執行實際動作
            GetDBVal(parSqlCm)
            If bolDoConnection Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If bolDoConnection Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolDoConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged to GetSelectDT and returns its table.
    ''' </summary>
    Public Shared Function GetSelectData(Optional parPrjYear As Integer = Nothing, Optional parPrjCaseNo As Integer = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Return GetSelectDT(parPrjYear, parPrjCaseNo, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parTrans)
    End Function

    ''' <summary>
    ''' Runs the text from GetSelectSql and returns the rows as a DataTable named TableName. Unlike
    ''' the write methods, CheckConnection is called here without SQL or parameters.
    ''' CreateSqlCommand then builds the command from the composed text and the key parameters.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional parPrjYear As Integer = Nothing, Optional parPrjCaseNo As Integer = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim bolDoConnection As Boolean = CheckConnection(parSqlCm, parTrans, parSqlCn)

        Dim myparam As New ParameterCollection
        ' Parameters are added for any non-zero key, while GetSelectSql emits a filter only for a
        ' positive key, so each placeholder for a positive key has its parameter.
        If parPrjYear <> Nothing Then myparam.Add(TableDBParameter.prjYear(parPrjYear))
        If parPrjCaseNo <> Nothing Then myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))

        Try
            Dim sqlcmd As SqlClient.SqlCommand
            sqlcmd = CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, parSelectTxt, parWhereTxt, parOrderTxt), myparam, parSqlCm, parSqlCn, parTrans)

            Dim dt As DataTable
            dt = GetDBTable(sqlcmd)

            ' Replaces whatever name GetDBTable gave the table, so the table maps back to
            ' ficEntrustData in AutoUpdateDataToDBSrv.
            dt.TableName = TableName

            ' An owned transaction is committed even after a read, so that it is ended before
            ' CloseCn runs in Finally.
            If bolDoConnection Then parTrans.Commit()
            Return dt

        Catch ex As Exception
            If bolDoConnection Then parTrans.Rollback()
            Throw ex

        Finally
            ' Closes through CloseCn and disposes the command and transaction, but only when they
            ' belong to this call; a caller's objects are left open.
            If bolDoConnection Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlCm.Dispose()
                parTrans.Dispose()

            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the table's columns with no rows. " And 1=2 " is never true, so the server sends the
    ''' schema of Select * and zero rows. Fresh Nothing locals are passed ByRef, so no connection or
    ''' transaction of the caller takes part.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable

        Dim strAndWhere As String = " And 1=2 "
        Dim sqlcmd As SqlClient.SqlCommand = Nothing
        Dim sqlcn As SqlClient.SqlConnection = Nothing
        Dim sqltrans As SqlClient.SqlTransaction = Nothing

        Return GetSelectDT(, , , strAndWhere, , sqlcmd, sqlcn, sqltrans)
    End Function

    ''' <summary>
    ''' Builds the row shape in memory without a database call, typing every column as String. It
    ''' also carries OldprjYear and OldprjCaseNo, which are not columns of ficEntrustData in the SQL
    ''' above but mirror UpdateData's old-key arguments. A row can therefore hold both the current
    ''' and the previous key of a record being re-keyed.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(GetNewDataColumnObj("prjYear", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("OldprjYear", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("prjCaseNo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("OldprjCaseNo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("prjCaseNum", DataColumnDataType.TypeString))

        dt.Columns.Add(GetNewDataColumnObj("PayName", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("acmMemo", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("V2Money", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ContractDate", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ContractBDate", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ContractEDate", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("PlanName", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("AcpPayMoney", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("VisaMoney", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ReserveMoney", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("TotalMoney", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("gov_y", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("gov_n", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("auth_a", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("auth_s", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("auth_o", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("report_y", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("report_n", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("judge_y", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("judge_n", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("proc_s", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("proc_p", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("proc_o", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("check_y", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("check_n", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("memo1", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("CreateDTime", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("CreateUser", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ModifyDTime", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("ModifyUser", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("PassFlag", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("PassDate", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("PassDTime", DataColumnDataType.TypeString))
        dt.Columns.Add(GetNewDataColumnObj("AutoSaveFlag", DataColumnDataType.TypeString))

        ' Named so the table can be passed to AutoUpdateDataToDBSrv, which takes its target from
        ' TableName.
        dt.TableName = TableName

        Return dt
    End Function

    ''' <summary>
    ''' Returns only the key columns of matching rows. TablePKColName supplies the column names for
    ''' the select text, and the caller's where and order text pass unchanged to GetSelectSql.
    ''' Nothing is committed or rolled back here, so with a caller's transaction the read runs
    ''' inside it.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional parPrjYear As Integer = Nothing, Optional parPrjCaseNo As Integer = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim myparam As New ParameterCollection
        If parPrjYear <> Nothing Then myparam.Add(TableDBParameter.prjYear(parPrjYear))
        If parPrjCaseNo <> Nothing Then myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))

        Dim strSelectTxt As String
        strSelectTxt = _
            " Select " & _
            TablePKColName.prjYear & ", " & _
            TablePKColName.prjCaseNo _
            & ""

        ' Ownership is decided before CreateSqlCommand runs, because that call receives the
        ' connection ByRef. When neither a connection nor a transaction came in, whatever
        ' connection then sits in parSqlCn is closed in Finally.
        Dim bolOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            Dim dt As DataTable
            dt = GetDBTable(CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, strSelectTxt, parWhereTxt, parOrderTxt), myparam, parSqlCm, parSqlCn, parTrans))

            dt.TableName = TableName

            Return dt

        Catch ex As Exception
            Throw ex

        Finally
            If bolOwnCn Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds two Int32 key columns and no rows, matching the Integer key arguments used throughout
    ''' rather than the String columns of GetEmptyDTByStringType. The names come from
    ''' TablePKColName, so they match GetPrimaryKeyDataDT's select list.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim dt As New DataTable

        Dim dcI4 As DataColumn
        dcI4 = New DataColumn()

        dcI4.ColumnName = TablePKColName.prjYear
        dcI4.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dcI4)

        dcI4 = New DataColumn()
        dcI4.ColumnName = TablePKColName.prjCaseNo
        dcI4.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dcI4)

        Return dt
    End Function

    ''' <summary>
    ''' Suggests the next key value. Max is selected for each key that is not supplied, and each
    ''' supplied key becomes a filter. Example: parPrjYear 110 with no case number gives " Select
    ''' Max(prjCaseNo) As prjCaseNo" over the rows where prjYear = 110; if the largest is 7, the
    ''' result is "8".
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional parPrjYear As Integer = Nothing, Optional parPrjCaseNo As Integer = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim myparam As New ParameterCollection
        If parPrjYear <> Nothing Then myparam.Add(TableDBParameter.prjYear(parPrjYear))
        If parPrjCaseNo <> Nothing Then myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))


        Dim strSelectTxt As String
        ' A missing key arrives as 0, which equals Nothing, so the select list grows by one Max
        ' column per missing key, separated by ", ".
        If parPrjYear = Nothing Then
            If strSelectTxt <> Nothing Then strSelectTxt &= ", "
            strSelectTxt &= "Max(prjYear) As prjYear"
        End If
        If parPrjCaseNo = Nothing Then
            If strSelectTxt <> Nothing Then strSelectTxt &= ", "
            strSelectTxt &= "Max(prjCaseNo) As prjCaseNo"
        End If


        '準備寫入欄位
        strSelectTxt = " Select " & strSelectTxt
        Dim code As String
        Try
            ' Appending "" turns a Nothing or DBNull result into "", which is then read as no
            ' existing key. Values go through CDbl, so the returned text is the Double's string
            ' form, for example "8".
            code = CStr(GetDBVal(CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, strSelectTxt), myparam, parSqlCm, parSqlCn, parSqlTrans)) & "")

            ' The empty case covers a table, or a filtered year, with no rows, so the first key
            ' handed out is "1".
            If code = "" Then
                code = "1"
            ElseIf IsNumeric(code) Then
                code = CStr(CDbl(code) + 1)
            Else
                code = CStr(CDbl(code) + 1)
            End If

            Return code
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns only the two key columns and prjCaseNum. GetSelectDT applies the key filters, and
    ''' because no order text is passed the rows come sorted by prjYear, the first selected column.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional parPrjYear As Integer = Nothing, Optional parPrjCaseNo As Integer = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim myparam As New ParameterCollection
        If parPrjYear <> Nothing Then myparam.Add(TableDBParameter.prjYear(parPrjYear))
        If parPrjCaseNo <> Nothing Then myparam.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))


        Dim strSelectTxt As String
        strSelectTxt = " Select prjYear, prjCaseNo, prjCaseNum"

        Try
            Return GetSelectDT(parPrjYear, parPrjCaseNo, strSelectTxt, , , parSqlCm, parSqlCn, parSqlTrans)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes a whole DataTable through SqlDmlPreparation, which takes its target from
    ''' parDT.TableName and its operation from parSqlDMLType. CheckConnection is called with only
    ''' the transaction and connection; when it returns True, this method commits or rolls back and
    ''' then closes them.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim bolDoTrans As Boolean

        Dim sqltxt As String
        Dim sqlDmlPreparation As SqlDmlPreparation

        sqltxt = AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType)
        bolDoTrans = CheckConnection(parSqlTrans, parSqlCn)
        Try
            sqlDmlPreparation = New SqlDmlPreparation
            ' The connection and transaction are assigned before UpdateData is called, so the
            ' table's rows are written through the transaction held here.
            With sqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If bolDoTrans Then parSqlTrans.Commit()

        Catch ex As Exception
            If bolDoTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Only the connection and transaction are released here, because this overload creates
            ' no command of its own.
            If bolDoTrans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes every table of the DataSet by calling the DataTable overload in turn with this
    ''' method's connection and transaction. The commit happens once, after the loop. When the
    ''' transaction is owned here, a failure in any table leads to a rollback. Each table's own
    ''' TableName picks its target, so every table in the set must be named.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bolDoTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)

        Try
            For Each tmpDT As DataTable In parDS.Tables
                ' No command is passed; the DataTable overload works from the connection and
                ' transaction alone, which go ByRef so every inner call shares them.
                AutoUpdateDataToDBSrv(tmpDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If bolDoTrans Then parSqlTrans.Commit()

        Catch ex As Exception
            If bolDoTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolDoTrans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

 End Class
End Namespace
