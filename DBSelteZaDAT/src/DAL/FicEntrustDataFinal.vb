Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool
Imports DB.SelteZa.DAT.DataModule.ficEntrustDataFinal
Namespace DAL
    ''' <summary>
    ''' Provides data access for the FicEntrustDataFinal table, whose rows are keyed by the pair
    ''' prjYear and prjCaseNo. It holds the SQL text for insert, edit, delete and select, plus
    ''' shared methods that bind arguments to those statements and run them. UpdateData, InsertData
    ''' and DeleteData build a ParameterCollection through TableDBParameter, pass it with their SQL
    ''' to CheckConnection and execute through GetDBVal. They commit, roll back and dispose only
    ''' when CheckConnection reports that it opened the connection, so callers can group several
    ''' writes in their own transaction. GetSelectDT and GetPrimaryKeyDataDT pair GetSelectSql text
    ''' with matching parameters and load it through CreateSqlCommand and GetDBTable. Throughout, an
    ''' Integer key of 0, the value of Nothing, means no key was given.
    ''' </summary>
    Public Class FicEntrustDataFinal
        Public Shared Function GetDeleteSql() As String
            ' The "Where 1=1" prefix lets every key condition be written the same way, as " And
            ' ...". Keep the update ahead of the delete: reversed, the stamp would run against a
            ' row that is already gone and match nothing.
            GetDeleteSql = " Update ficEntrustDataFinal Set " & vbCrLf _
            & "ModifyDTime = @parModifyDTime" & vbCrLf _
            & ", ModifyUser = @parModifyUser" & vbCrLf _
            & " Where 1=1 " & vbCrLf _
            & " And prjYear = @parprjYear" & vbCrLf _
            & " And prjCaseNo = @parprjCaseNo" & vbCrLf _
            & "; " & vbCrLf _
            & " Delete From  FicEntrustDataFinal" & vbCrLf _
            & " Where 1=1 " & vbCrLf _
            & " And prjYear = @parprjYear" & vbCrLf _
            & " And prjCaseNo = @parprjCaseNo" & vbCrLf _
            & "; "
        End Function

        ''' <summary>
        ''' Returns the UPDATE run by UpdateData. Every listed column is assigned from its
        ''' parameter, including the key columns and CreateDTime/CreateUser. A caller that omits an
        ''' argument therefore writes whatever TableDBParameter builds from its default (0 or
        ''' Nothing) into that column, not the value already stored.
        ''' </summary>
        Public Shared Function GetEditSql() As String
            ' The row is found by @parOldprjYear and @parOldprjCaseNo, while prjYear and prjCaseNo
            ' are set from the new values, so one call can move a row to a new key. Example: old
            ' values 5 and 3 with new values 5 and 4 renumber case 3 to case 4 within year 5.
            GetEditSql = " Update FicEntrustDataFinal Set " & vbCrLf _
            & "               prjYear = @parprjYear, prjCaseNo = @parprjCaseNo " & vbCrLf _
            & ", prjCaseNum = @parprjCaseNum, PayName = @parPayName " & vbCrLf _
            & ", acmMemo = @paracmMemo, V2Money = @parV2Money " & vbCrLf _
            & ", ContractDate = @parContractDate, ContractBDate = @parContractBDate " & vbCrLf _
            & ", ContractEDate = @parContractEDate, ContractEDateMemo = @parContractEDateMemo " & vbCrLf _
            & ", PlanName = @parPlanName, AcpPayMoney = @parAcpPayMoney " & vbCrLf _
            & ", AcpTempPayMoney = @parAcpTempPayMoney, VisaMoney = @parVisaMoney " & vbCrLf _
            & ", ReserveMoney = @parReserveMoney, TotalMoney = @parTotalMoney " & vbCrLf _
            & ", gov_y = @pargov_y, gov_n = @pargov_n " & vbCrLf _
            & ", auth_a = @parauth_a, auth_s = @parauth_s " & vbCrLf _
            & ", auth_o = @parauth_o, report_y = @parreport_y " & vbCrLf _
            & ", report_n = @parreport_n, judge_y = @parjudge_y " & vbCrLf _
            & ", judge_n = @parjudge_n, proc_s = @parproc_s " & vbCrLf _
            & ", proc_p = @parproc_p, proc_o = @parproc_o " & vbCrLf _
            & ", check_y = @parcheck_y, check_n = @parcheck_n " & vbCrLf _
            & ", memo1 = @parmemo1, CreateDTime = @parCreateDTime " & vbCrLf _
            & ", CreateUser = @parCreateUser, ModifyDTime = @parModifyDTime " & vbCrLf _
            & ", ModifyUser = @parModifyUser, PassFlag = @parPassFlag " & vbCrLf _
            & ", PassDate = @parPassDate, PassDTime = @parPassDTime " & vbCrLf _
            & ", PassUser = @parPassUser, attachFilesCode = @parattachFilesCode " & vbCrLf _
            & ", AutoSaveFlag = @parAutoSaveFlag, NoV2MoneyFlag = @parNoV2MoneyFlag " & vbCrLf _
            & ", NoContractDateFlag = @parNoContractDateFlag, NoContractBDateFlag = @parNoContractBDateFlag " & vbCrLf _
            & ", NoContractEDateFlag = @parNoContractEDateFlag, attachMemo = @parattachMemo " & vbCrLf _
            & ", acmWordNum = @paracmWordNum, acmWorkUnitNo = @paracmWorkUnitNo " & vbCrLf _
            & ", acmWorkUserNo = @paracmWorkUserNo, WorkDepName = @parWorkDepName " & vbCrLf _
            & ", acvOutlayYear = @paracvOutlayYear, acvOutlayCode = @paracvOutlayCode " & vbCrLf _
            & ", acvPlanCode = @paracvPlanCode, actKeys = @paractKeys " & vbCrLf _
            & ", acmBgtYear = @paracmBgtYear, acmNo1 = @paracmNo1 " & vbCrLf _
            & ", acmNo2 = @paracmNo2, acpPayNo = @paracpPayNo " & vbCrLf _
            & ", acmNo = @paracmNo, acvAdjustMoney = @paracvAdjustMoney " & vbCrLf _
            & ", acmProdCaseVDate = @paracmProdCaseVDate, acmProdCaseEDate = @paracmProdCaseEDate " & vbCrLf _
            & ", VisaMoneyLeft = @parVisaMoneyLeft, acmWordNumFull = @paracmWordNumFull, acpMarkDate = @paracpMarkDate " & vbCrLf _
            & "    Where 1=1 " & vbCrLf _
            & "                And prjYear = @parOldprjYear" & vbCrLf _
            & "                And prjCaseNo = @parOldprjCaseNo" & vbCrLf _
            & ""
        End Function

        ''' <summary>
        ''' Returns the INSERT run by InsertData. The column list and the Values list are paired by
        ''' position. A new column must be added at the same position in both, and also to
        ''' GetEditSql, to the parameter lists of InsertData and UpdateData, and to
        ''' GetEmptyDTByStringType.
        ''' </summary>
        Public Shared Function GetInsertSql() As String
            ' Each placeholder is "@par" followed by the column name. The TableDBParameter
            ' builders used in InsertData must produce exactly these names, otherwise SQL Server
            ' rejects the statement because a scalar variable is not declared.
            GetInsertSql = " Insert Into FicEntrustDataFinal ( " & vbCrLf & "prjYear , prjCaseNo , prjCaseNum" & vbCrLf _
            & " , PayName , acmMemo , V2Money" & vbCrLf _
            & " , ContractDate , ContractBDate , ContractEDate" & vbCrLf _
            & " , ContractEDateMemo , PlanName , AcpPayMoney" & vbCrLf _
            & " , AcpTempPayMoney , VisaMoney , ReserveMoney" & vbCrLf _
            & " , TotalMoney , gov_y , gov_n" & vbCrLf _
            & " , auth_a , auth_s , auth_o" & vbCrLf _
            & " , report_y , report_n , judge_y" & vbCrLf _
            & " , judge_n , proc_s , proc_p" & vbCrLf _
            & " , proc_o , check_y , check_n" & vbCrLf _
            & " , memo1 , CreateDTime , CreateUser" & vbCrLf _
            & " , ModifyDTime , ModifyUser , PassFlag" & vbCrLf _
            & " , PassDate , PassDTime , PassUser" & vbCrLf _
            & " , attachFilesCode , AutoSaveFlag , NoV2MoneyFlag" & vbCrLf _
            & " , NoContractDateFlag , NoContractBDateFlag , NoContractEDateFlag" & vbCrLf _
            & " , attachMemo , acmWordNum , acmWorkUnitNo" & vbCrLf _
            & " , acmWorkUserNo , WorkDepName , acvOutlayYear" & vbCrLf _
            & " , acvOutlayCode , acvPlanCode , actKeys" & vbCrLf _
            & " , acmBgtYear , acmNo1 , acmNo2" & vbCrLf _
            & " , acpPayNo , acmNo , acvAdjustMoney" & vbCrLf _
            & " , acmProdCaseVDate , acmProdCaseEDate , VisaMoneyLeft" & vbCrLf _
            & " , acmWordNumFull , acpMarkDate                       " & vbCrLf & "                                  ) Values (" & vbCrLf _
            & "@parprjYear , @parprjCaseNo , @parprjCaseNum" & vbCrLf _
            & " , @parPayName , @paracmMemo , @parV2Money" & vbCrLf _
            & " , @parContractDate , @parContractBDate , @parContractEDate" & vbCrLf _
            & " , @parContractEDateMemo , @parPlanName , @parAcpPayMoney" & vbCrLf _
            & " , @parAcpTempPayMoney , @parVisaMoney , @parReserveMoney" & vbCrLf _
            & " , @parTotalMoney , @pargov_y , @pargov_n" & vbCrLf _
            & " , @parauth_a , @parauth_s , @parauth_o" & vbCrLf _
            & " , @parreport_y , @parreport_n , @parjudge_y" & vbCrLf _
            & " , @parjudge_n , @parproc_s , @parproc_p" & vbCrLf _
            & " , @parproc_o , @parcheck_y , @parcheck_n" & vbCrLf _
            & " , @parmemo1 , @parCreateDTime , @parCreateUser" & vbCrLf _
            & " , @parModifyDTime , @parModifyUser , @parPassFlag" & vbCrLf _
            & " , @parPassDate , @parPassDTime , @parPassUser" & vbCrLf _
            & " , @parattachFilesCode , @parAutoSaveFlag , @parNoV2MoneyFlag" & vbCrLf _
            & " , @parNoContractDateFlag , @parNoContractBDateFlag , @parNoContractEDateFlag" & vbCrLf _
            & " , @parattachMemo , @paracmWordNum , @paracmWorkUnitNo" & vbCrLf _
            & " , @paracmWorkUserNo , @parWorkDepName , @paracvOutlayYear" & vbCrLf _
            & " , @paracvOutlayCode , @paracvPlanCode , @paractKeys" & vbCrLf _
            & " , @paracmBgtYear , @paracmNo1 , @paracmNo2" & vbCrLf _
            & " , @paracpPayNo , @paracmNo , @paracvAdjustMoney" & vbCrLf _
            & " , @paracmProdCaseVDate , @paracmProdCaseEDate , @parVisaMoneyLeft" & vbCrLf _
            & " , @paracmWordNumFull , @paracpMarkDate                       " & vbCrLf & "                            )"
        End Function

        ''' <summary>
        ''' Builds the SELECT text used by GetSelectDT, GetPrimaryKeyDataDT and GetNewPKCode. The
        ''' key arguments only decide whether a placeholder condition is added; their values never
        ''' enter the text, so the caller must also add matching parameters, as GetSelectDT does. An
        ''' Integer argument left at its default is 0 and compares equal to Nothing, so 0 cannot
        ''' serve as a real key filter.
        ''' </summary>
        Public Shared Function GetSelectSql(Optional ByVal parprjYear As Integer = Nothing _
            , Optional ByVal parprjCaseNo As Integer = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing) As String

            ' Clauses are appended in a fixed order: select list, From, Where, key conditions, the
            ' caller's where text, then Order By.
            Dim strTmpSql As String

            ' A String compared with Nothing is treated as empty, so an omitted parSelectTxt and
            ' an empty one both fall back to selecting all columns. A supplied text must include
            ' its own "Select" keyword and column list, as " Select prjYear, prjCaseNo" in
            ' GetPrimaryKeyDataDT does.
            If parSelectTxt <> Nothing Then
                strTmpSql = parSelectTxt
            Else
                ' Top 100 Percent returns every row, so this default list behaves like a plain
                ' Select *.
                strTmpSql = " Select Top 100 Percent * "
            End If

            ' "Where 1=1" is always true, so each later condition, fixed or supplied, can start
            ' with " And " whether or not a key filter came before it.
            strTmpSql = strTmpSql _
                & "  From  " & "FicEntrustDataFinal" & vbCrLf _
                & "  Where 1=1 " & vbCrLf

            ' Example: parprjYear 5 and parprjCaseNo 0 add only the year condition. The
            ' case-number condition is left out, so every case of year 5 is returned.
            If parprjYear <> Nothing Then
                strTmpSql = strTmpSql _
                    & " And prjYear =  @parprjYear"

            End If
            If parprjCaseNo <> Nothing Then
                strTmpSql = strTmpSql _
                    & " And prjCaseNo =  @parprjCaseNo"

            End If
            ' The caller's text is appended as is, right after the key conditions. It must begin
            ' with " And " or another connective, and any @-names in it must be supplied through
            ' the parameter collection, e.g. the " And 1=2 " that GetEmptyDT passes.
            If parWhereTxt <> Nothing Then
                strTmpSql = strTmpSql & parWhereTxt
            End If

            ' Order By is always emitted, so parOrderTxt holds only the column list, without the
            ' keywords.
            strTmpSql = strTmpSql _
                & "  Order By  "
            If parOrderTxt <> Nothing Then
                strTmpSql = strTmpSql & parOrderTxt
            Else
                ' Without an order text the query sorts by its first selected column, position 1;
                ' for the default "*" that is the table's first column.
                strTmpSql = strTmpSql & "  1  "
            End If
            ' Full example, ignoring spacing and line breaks: GetSelectSql(5, 12) gives "Select
            ' Top 100 Percent * From FicEntrustDataFinal Where 1=1 And prjYear = @parprjYear And
            ' prjCaseNo = @parprjCaseNo Order By 1".
            GetSelectSql = strTmpSql

        End Function

        ''' <summary>
        ''' Name stamped on the DataTables returned by GetSelectDT, GetPrimaryKeyDataDT and
        ''' GetEmptyDTByStringType. AutoUpdateDataToDBSrv reads a table's TableName to pick its
        ''' target, so tables loaded here can be passed back to it unchanged.
        ''' </summary>
        Public Shared ReadOnly Property TableName() As String

            Get
                TableName = "ficEntrustDataFinal"
            End Get
        End Property

        ''' <summary>
        ''' Updates one row through GetEditSql and returns "Y" when the statement runs without an
        ''' exception; failures are rethrown, not returned. Pass parOldPrjYear/parOldPrjCaseNo only
        ''' to change a row's key; when they are omitted (0), the new key is also the search key.
        ''' The ByRef command, connection and transaction go to CheckConnection, and the Finally
        ''' block disposes them only when this call owned them.
        ''' </summary>
        Public Shared Function UpdateData(ByVal parPrjYear As Integer _
            , ByVal parPrjCaseNo As Integer _
            , Optional ByVal parPrjCaseNum As String = Nothing _
            , Optional ByVal parPayName As String = Nothing _
            , Optional ByVal parAcmMemo As String = Nothing _
            , Optional ByVal parV2Money As Double = Nothing _
            , Optional ByVal parContractDate As String = Nothing _
            , Optional ByVal parContractBDate As String = Nothing _
            , Optional ByVal parContractEDate As String = Nothing _
            , Optional ByVal parContractEDateMemo As String = Nothing _
            , Optional ByVal parPlanName As String = Nothing _
            , Optional ByVal parAcpPayMoney As Double = Nothing _
            , Optional ByVal parAcpTempPayMoney As Double = Nothing _
            , Optional ByVal parVisaMoney As Double = Nothing _
            , Optional ByVal parReserveMoney As Double = Nothing _
            , Optional ByVal parTotalMoney As Double = Nothing _
            , Optional ByVal parGov_y As String = Nothing _
            , Optional ByVal parGov_n As String = Nothing _
            , Optional ByVal parAuth_a As String = Nothing _
            , Optional ByVal parAuth_s As String = Nothing _
            , Optional ByVal parAuth_o As String = Nothing _
            , Optional ByVal parReport_y As String = Nothing _
            , Optional ByVal parReport_n As String = Nothing _
            , Optional ByVal parJudge_y As String = Nothing _
            , Optional ByVal parJudge_n As String = Nothing _
            , Optional ByVal parProc_s As String = Nothing _
            , Optional ByVal parProc_p As String = Nothing _
            , Optional ByVal parProc_o As String = Nothing _
            , Optional ByVal parCheck_y As String = Nothing _
            , Optional ByVal parCheck_n As String = Nothing _
            , Optional ByVal parMemo1 As String = Nothing _
            , Optional ByVal parCreateDTime As String = Nothing _
            , Optional ByVal parCreateUser As String = Nothing _
            , Optional ByVal parModifyDTime As String = Nothing _
            , Optional ByVal parModifyUser As String = Nothing _
            , Optional ByVal parPassFlag As String = Nothing _
            , Optional ByVal parPassDate As String = Nothing _
            , Optional ByVal parPassDTime As String = Nothing _
            , Optional ByVal parPassUser As String = Nothing _
            , Optional ByVal parAttachFilesCode As String = Nothing _
            , Optional ByVal parAutoSaveFlag As String = Nothing _
            , Optional ByVal parNoV2MoneyFlag As String = Nothing _
            , Optional ByVal parNoContractDateFlag As String = Nothing _
            , Optional ByVal parNoContractBDateFlag As String = Nothing _
            , Optional ByVal parNoContractEDateFlag As String = Nothing _
            , Optional ByVal parAttachMemo As String = Nothing _
            , Optional ByVal parAcmWordNum As String = Nothing _
            , Optional ByVal parAcmWorkUnitNo As String = Nothing _
            , Optional ByVal parAcmWorkUserNo As String = Nothing _
            , Optional ByVal parWorkDepName As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = Nothing _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parActKeys As String = Nothing _
            , Optional ByVal parAcmBgtYear As Integer = Nothing _
            , Optional ByVal parAcmNo1 As Integer = Nothing _
            , Optional ByVal parAcmNo2 As Integer = Nothing _
            , Optional ByVal parAcpPayNo As Integer = Nothing _
            , Optional ByVal parAcmNo As Integer = Nothing _
            , Optional ByVal parAcvAdjustMoney As Double = Nothing _
            , Optional ByVal parAcmProdCaseVDate As String = Nothing _
            , Optional ByVal parAcmProdCaseEDate As String = Nothing _
            , Optional ByVal parVisaMoneyLeft As Double = Nothing _
            , Optional ByVal parAcmWordNumFull As String = Nothing _
            , Optional ByVal parAcpMarkDate As String = Nothing _
            , Optional ByVal parOldPrjYear As Integer = Nothing _
            , Optional ByVal parOldPrjCaseNo As Integer = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As String

            ' The collection carries one named parameter for each placeholder in GetEditSql,
            ' including the two Old key values. The order of the Add calls does not matter because
            ' SqlClient binds parameters by name.
            Dim tmpParamCol As ParameterCollection
            ' True only when CheckConnection reports that it set up the connection and transaction
            ' for this call. It decides who commits and cleans up.
            Dim IsNewConnection As Boolean
            tmpParamCol = New ParameterCollection
            tmpParamCol.Add(TableDBParameter.prjYear(parPrjYear))
            ' IIf evaluates both branches and returns Object. Here it picks the old year when one
            ' was given and otherwise repeats parPrjYear. Example: parPrjYear 5 with parOldPrjYear
            ' omitted gives OldprjYear 5, so the row with year 5 is updated in place.
            tmpParamCol.Add(TableDBParameter.OldprjYear(IIf(parOldPrjYear <> Nothing, parOldPrjYear, parPrjYear)))
            tmpParamCol.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
            ' The case number follows the same rule. parPrjCaseNo 4 with parOldPrjCaseNo 3 updates
            ' the row stored under case 3 and gives it case 4; with parOldPrjCaseNo omitted, the
            ' row under case 4 is updated.
            tmpParamCol.Add(TableDBParameter.OldprjCaseNo(IIf(parOldPrjCaseNo <> Nothing, parOldPrjCaseNo, parPrjCaseNo)))
            ' From here on every argument is added whether or not the caller supplied it, because
            ' GetEditSql assigns every column and would otherwise reference a parameter that was
            ' never declared.
            tmpParamCol.Add(TableDBParameter.prjCaseNum(parPrjCaseNum))
            tmpParamCol.Add(TableDBParameter.PayName(parPayName))
            tmpParamCol.Add(TableDBParameter.acmMemo(parAcmMemo))
            tmpParamCol.Add(TableDBParameter.V2Money(parV2Money))
            tmpParamCol.Add(TableDBParameter.ContractDate(parContractDate))
            tmpParamCol.Add(TableDBParameter.ContractBDate(parContractBDate))
            tmpParamCol.Add(TableDBParameter.ContractEDate(parContractEDate))
            tmpParamCol.Add(TableDBParameter.ContractEDateMemo(parContractEDateMemo))
            tmpParamCol.Add(TableDBParameter.PlanName(parPlanName))
            tmpParamCol.Add(TableDBParameter.AcpPayMoney(parAcpPayMoney))
            tmpParamCol.Add(TableDBParameter.AcpTempPayMoney(parAcpTempPayMoney))
            tmpParamCol.Add(TableDBParameter.VisaMoney(parVisaMoney))
            tmpParamCol.Add(TableDBParameter.ReserveMoney(parReserveMoney))
            tmpParamCol.Add(TableDBParameter.TotalMoney(parTotalMoney))
            tmpParamCol.Add(TableDBParameter.gov_y(parGov_y))
            tmpParamCol.Add(TableDBParameter.gov_n(parGov_n))
            tmpParamCol.Add(TableDBParameter.auth_a(parAuth_a))
            tmpParamCol.Add(TableDBParameter.auth_s(parAuth_s))
            tmpParamCol.Add(TableDBParameter.auth_o(parAuth_o))
            tmpParamCol.Add(TableDBParameter.report_y(parReport_y))
            tmpParamCol.Add(TableDBParameter.report_n(parReport_n))
            tmpParamCol.Add(TableDBParameter.judge_y(parJudge_y))
            tmpParamCol.Add(TableDBParameter.judge_n(parJudge_n))
            tmpParamCol.Add(TableDBParameter.proc_s(parProc_s))
            tmpParamCol.Add(TableDBParameter.proc_p(parProc_p))
            tmpParamCol.Add(TableDBParameter.proc_o(parProc_o))
            tmpParamCol.Add(TableDBParameter.check_y(parCheck_y))
            tmpParamCol.Add(TableDBParameter.check_n(parCheck_n))
            tmpParamCol.Add(TableDBParameter.memo1(parMemo1))
            tmpParamCol.Add(TableDBParameter.CreateDTime(parCreateDTime))
            tmpParamCol.Add(TableDBParameter.CreateUser(parCreateUser))
            tmpParamCol.Add(TableDBParameter.ModifyDTime(parModifyDTime))
            tmpParamCol.Add(TableDBParameter.ModifyUser(parModifyUser))
            tmpParamCol.Add(TableDBParameter.PassFlag(parPassFlag))
            tmpParamCol.Add(TableDBParameter.PassDate(parPassDate))
            tmpParamCol.Add(TableDBParameter.PassDTime(parPassDTime))
            tmpParamCol.Add(TableDBParameter.PassUser(parPassUser))
            tmpParamCol.Add(TableDBParameter.attachFilesCode(parAttachFilesCode))
            tmpParamCol.Add(TableDBParameter.AutoSaveFlag(parAutoSaveFlag))
            tmpParamCol.Add(TableDBParameter.NoV2MoneyFlag(parNoV2MoneyFlag))
            tmpParamCol.Add(TableDBParameter.NoContractDateFlag(parNoContractDateFlag))
            tmpParamCol.Add(TableDBParameter.NoContractBDateFlag(parNoContractBDateFlag))
            tmpParamCol.Add(TableDBParameter.NoContractEDateFlag(parNoContractEDateFlag))
            tmpParamCol.Add(TableDBParameter.attachMemo(parAttachMemo))
            tmpParamCol.Add(TableDBParameter.acmWordNum(parAcmWordNum))
            tmpParamCol.Add(TableDBParameter.acmWorkUnitNo(parAcmWorkUnitNo))
            tmpParamCol.Add(TableDBParameter.acmWorkUserNo(parAcmWorkUserNo))
            tmpParamCol.Add(TableDBParameter.WorkDepName(parWorkDepName))
            tmpParamCol.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
            tmpParamCol.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
            tmpParamCol.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
            tmpParamCol.Add(TableDBParameter.actKeys(parActKeys))
            tmpParamCol.Add(TableDBParameter.acmBgtYear(parAcmBgtYear))
            tmpParamCol.Add(TableDBParameter.acmNo1(parAcmNo1))
            tmpParamCol.Add(TableDBParameter.acmNo2(parAcmNo2))
            tmpParamCol.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            tmpParamCol.Add(TableDBParameter.acmNo(parAcmNo))
            tmpParamCol.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
            tmpParamCol.Add(TableDBParameter.acmProdCaseVDate(parAcmProdCaseVDate))
            tmpParamCol.Add(TableDBParameter.acmProdCaseEDate(parAcmProdCaseEDate))
            tmpParamCol.Add(TableDBParameter.VisaMoneyLeft(parVisaMoneyLeft))
            tmpParamCol.Add(TableDBParameter.acmWordNumFull(parAcmWordNumFull))
            tmpParamCol.Add(TableDBParameter.acpMarkDate(parAcpMarkDate))
            ' CheckConnection receives the parameters and the edit SQL and returns whether it
            ' opened a new connection. After the call, parSqlCm is the command that GetDBVal
            ' executes.
            IsNewConnection = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpParamCol, GetEditSql)

            Try
                ' Runs the update. The value GetDBVal returns is not used, and nothing here treats
                ' zero matched rows as an error.
                GetDBVal(parSqlCm)
                ' When IsNewConnection is False, the commit is left to whoever owns the
                ' transaction, so several calls can succeed or fail together.
                If IsNewConnection Then parSqlTrans.Commit()
                UpdateData = "Y"

            Catch ex As Exception
                ' The rollback comes before the rethrow, so a transaction opened by this call
                ' never stays open after a failure. In a shared transaction, rolling back is the
                ' owner's job.
                If IsNewConnection Then parSqlTrans.Rollback()
                Throw ex

            Finally
                ' Command and connection are released only when this call created them, so a
                ' caller's connection stays open for further statements.
                If IsNewConnection Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Inserts one row through GetInsertSql and returns "Y" when it runs without an exception.
        ''' Unlike UpdateData it has no Old key arguments, and the key is used exactly as given;
        ''' GetNewPKCode can compute the next number beforehand. Transaction ownership and cleanup
        ''' follow the same pattern as UpdateData.
        ''' </summary>
        Public Shared Function InsertData(ByVal parPrjYear As Integer _
            , ByVal parPrjCaseNo As Integer _
            , Optional ByVal parPrjCaseNum As String = Nothing _
            , Optional ByVal parPayName As String = Nothing _
            , Optional ByVal parAcmMemo As String = Nothing _
            , Optional ByVal parV2Money As Double = Nothing _
            , Optional ByVal parContractDate As String = Nothing _
            , Optional ByVal parContractBDate As String = Nothing _
            , Optional ByVal parContractEDate As String = Nothing _
            , Optional ByVal parContractEDateMemo As String = Nothing _
            , Optional ByVal parPlanName As String = Nothing _
            , Optional ByVal parAcpPayMoney As Double = Nothing _
            , Optional ByVal parAcpTempPayMoney As Double = Nothing _
            , Optional ByVal parVisaMoney As Double = Nothing _
            , Optional ByVal parReserveMoney As Double = Nothing _
            , Optional ByVal parTotalMoney As Double = Nothing _
            , Optional ByVal parGov_y As String = Nothing _
            , Optional ByVal parGov_n As String = Nothing _
            , Optional ByVal parAuth_a As String = Nothing _
            , Optional ByVal parAuth_s As String = Nothing _
            , Optional ByVal parAuth_o As String = Nothing _
            , Optional ByVal parReport_y As String = Nothing _
            , Optional ByVal parReport_n As String = Nothing _
            , Optional ByVal parJudge_y As String = Nothing _
            , Optional ByVal parJudge_n As String = Nothing _
            , Optional ByVal parProc_s As String = Nothing _
            , Optional ByVal parProc_p As String = Nothing _
            , Optional ByVal parProc_o As String = Nothing _
            , Optional ByVal parCheck_y As String = Nothing _
            , Optional ByVal parCheck_n As String = Nothing _
            , Optional ByVal parMemo1 As String = Nothing _
            , Optional ByVal parCreateDTime As String = Nothing _
            , Optional ByVal parCreateUser As String = Nothing _
            , Optional ByVal parModifyDTime As String = Nothing _
            , Optional ByVal parModifyUser As String = Nothing _
            , Optional ByVal parPassFlag As String = Nothing _
            , Optional ByVal parPassDate As String = Nothing _
            , Optional ByVal parPassDTime As String = Nothing _
            , Optional ByVal parPassUser As String = Nothing _
            , Optional ByVal parAttachFilesCode As String = Nothing _
            , Optional ByVal parAutoSaveFlag As String = Nothing _
            , Optional ByVal parNoV2MoneyFlag As String = Nothing _
            , Optional ByVal parNoContractDateFlag As String = Nothing _
            , Optional ByVal parNoContractBDateFlag As String = Nothing _
            , Optional ByVal parNoContractEDateFlag As String = Nothing _
            , Optional ByVal parAttachMemo As String = Nothing _
            , Optional ByVal parAcmWordNum As String = Nothing _
            , Optional ByVal parAcmWorkUnitNo As String = Nothing _
            , Optional ByVal parAcmWorkUserNo As String = Nothing _
            , Optional ByVal parWorkDepName As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = Nothing _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parActKeys As String = Nothing _
            , Optional ByVal parAcmBgtYear As Integer = Nothing _
            , Optional ByVal parAcmNo1 As Integer = Nothing _
            , Optional ByVal parAcmNo2 As Integer = Nothing _
            , Optional ByVal parAcpPayNo As Integer = Nothing _
            , Optional ByVal parAcmNo As Integer = Nothing _
            , Optional ByVal parAcvAdjustMoney As Double = Nothing _
            , Optional ByVal parAcmProdCaseVDate As String = Nothing _
            , Optional ByVal parAcmProdCaseEDate As String = Nothing _
            , Optional ByVal parVisaMoneyLeft As Double = Nothing _
            , Optional ByVal parAcmWordNumFull As String = Nothing _
            , Optional ByVal parAcpMarkDate As String = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As String

            ' Every Insert placeholder gets a parameter. An omitted optional argument still
            ' produces one from its default of 0 or Nothing, so that column receives that value
            ' and not a database default, because the column is named in the insert list.
            Dim tmpParamCol As ParameterCollection
            Dim IsNewConnection As Boolean
            tmpParamCol = New ParameterCollection
            tmpParamCol.Add(TableDBParameter.prjYear(parPrjYear))
            tmpParamCol.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
            tmpParamCol.Add(TableDBParameter.prjCaseNum(parPrjCaseNum))
            tmpParamCol.Add(TableDBParameter.PayName(parPayName))
            tmpParamCol.Add(TableDBParameter.acmMemo(parAcmMemo))
            tmpParamCol.Add(TableDBParameter.V2Money(parV2Money))
            tmpParamCol.Add(TableDBParameter.ContractDate(parContractDate))
            tmpParamCol.Add(TableDBParameter.ContractBDate(parContractBDate))
            tmpParamCol.Add(TableDBParameter.ContractEDate(parContractEDate))
            tmpParamCol.Add(TableDBParameter.ContractEDateMemo(parContractEDateMemo))
            tmpParamCol.Add(TableDBParameter.PlanName(parPlanName))
            tmpParamCol.Add(TableDBParameter.AcpPayMoney(parAcpPayMoney))
            tmpParamCol.Add(TableDBParameter.AcpTempPayMoney(parAcpTempPayMoney))
            tmpParamCol.Add(TableDBParameter.VisaMoney(parVisaMoney))
            tmpParamCol.Add(TableDBParameter.ReserveMoney(parReserveMoney))
            tmpParamCol.Add(TableDBParameter.TotalMoney(parTotalMoney))
            tmpParamCol.Add(TableDBParameter.gov_y(parGov_y))
            tmpParamCol.Add(TableDBParameter.gov_n(parGov_n))
            tmpParamCol.Add(TableDBParameter.auth_a(parAuth_a))
            tmpParamCol.Add(TableDBParameter.auth_s(parAuth_s))
            tmpParamCol.Add(TableDBParameter.auth_o(parAuth_o))
            tmpParamCol.Add(TableDBParameter.report_y(parReport_y))
            tmpParamCol.Add(TableDBParameter.report_n(parReport_n))
            tmpParamCol.Add(TableDBParameter.judge_y(parJudge_y))
            tmpParamCol.Add(TableDBParameter.judge_n(parJudge_n))
            tmpParamCol.Add(TableDBParameter.proc_s(parProc_s))
            tmpParamCol.Add(TableDBParameter.proc_p(parProc_p))
            tmpParamCol.Add(TableDBParameter.proc_o(parProc_o))
            tmpParamCol.Add(TableDBParameter.check_y(parCheck_y))
            tmpParamCol.Add(TableDBParameter.check_n(parCheck_n))
            tmpParamCol.Add(TableDBParameter.memo1(parMemo1))
            tmpParamCol.Add(TableDBParameter.CreateDTime(parCreateDTime))
            tmpParamCol.Add(TableDBParameter.CreateUser(parCreateUser))
            tmpParamCol.Add(TableDBParameter.ModifyDTime(parModifyDTime))
            tmpParamCol.Add(TableDBParameter.ModifyUser(parModifyUser))
            tmpParamCol.Add(TableDBParameter.PassFlag(parPassFlag))
            tmpParamCol.Add(TableDBParameter.PassDate(parPassDate))
            tmpParamCol.Add(TableDBParameter.PassDTime(parPassDTime))
            tmpParamCol.Add(TableDBParameter.PassUser(parPassUser))
            tmpParamCol.Add(TableDBParameter.attachFilesCode(parAttachFilesCode))
            tmpParamCol.Add(TableDBParameter.AutoSaveFlag(parAutoSaveFlag))
            tmpParamCol.Add(TableDBParameter.NoV2MoneyFlag(parNoV2MoneyFlag))
            tmpParamCol.Add(TableDBParameter.NoContractDateFlag(parNoContractDateFlag))
            tmpParamCol.Add(TableDBParameter.NoContractBDateFlag(parNoContractBDateFlag))
            tmpParamCol.Add(TableDBParameter.NoContractEDateFlag(parNoContractEDateFlag))
            tmpParamCol.Add(TableDBParameter.attachMemo(parAttachMemo))
            tmpParamCol.Add(TableDBParameter.acmWordNum(parAcmWordNum))
            tmpParamCol.Add(TableDBParameter.acmWorkUnitNo(parAcmWorkUnitNo))
            tmpParamCol.Add(TableDBParameter.acmWorkUserNo(parAcmWorkUserNo))
            tmpParamCol.Add(TableDBParameter.WorkDepName(parWorkDepName))
            tmpParamCol.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
            tmpParamCol.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
            tmpParamCol.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
            tmpParamCol.Add(TableDBParameter.actKeys(parActKeys))
            tmpParamCol.Add(TableDBParameter.acmBgtYear(parAcmBgtYear))
            tmpParamCol.Add(TableDBParameter.acmNo1(parAcmNo1))
            tmpParamCol.Add(TableDBParameter.acmNo2(parAcmNo2))
            tmpParamCol.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            tmpParamCol.Add(TableDBParameter.acmNo(parAcmNo))
            tmpParamCol.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
            tmpParamCol.Add(TableDBParameter.acmProdCaseVDate(parAcmProdCaseVDate))
            tmpParamCol.Add(TableDBParameter.acmProdCaseEDate(parAcmProdCaseEDate))
            tmpParamCol.Add(TableDBParameter.VisaMoneyLeft(parVisaMoneyLeft))
            tmpParamCol.Add(TableDBParameter.acmWordNumFull(parAcmWordNumFull))
            tmpParamCol.Add(TableDBParameter.acpMarkDate(parAcpMarkDate))
            ' Same ownership pattern as UpdateData: CheckConnection receives the insert text, and
            ' IsNewConnection decides whether this method commits and disposes.
            IsNewConnection = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpParamCol, GetInsertSql)

            Try
                GetDBVal(parSqlCm)
                If IsNewConnection Then parSqlTrans.Commit()
                InsertData = "Y"

            Catch ex As Exception
                ' On any failure raised while executing, a transaction owned by this call is
                ' rolled back and the exception is passed on unchanged to the caller.
                If IsNewConnection Then parSqlTrans.Rollback()
                Throw ex

            Finally
                If IsNewConnection Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Deletes the row with the given key after stamping it with parModifyDTime and
        ''' parModifyUser (see GetDeleteSql). The function declares no return type, so its "Y" comes
        ''' back as Object. A key that matches no row still yields "Y", because neither statement's
        ''' row count is checked.
        ''' </summary>
        Public Shared Function DeleteData(ByVal parPrjYear As Integer _
            , ByVal parPrjCaseNo As Integer _
            , Optional ByVal parModifyDTime As String = Nothing _
            , Optional ByVal parModifyUser As String = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            )

            Dim tmpParamCol As ParameterCollection
            Dim IsNewConnection As Boolean
            tmpParamCol = New ParameterCollection
            ' Only the key and the two stamp values are needed, matching the four placeholders of
            ' GetDeleteSql. Both statements in the batch read these same parameters.
            tmpParamCol.Add(TableDBParameter.prjYear(parPrjYear))
            tmpParamCol.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
            tmpParamCol.Add(TableDBParameter.ModifyDTime(parModifyDTime))
            tmpParamCol.Add(TableDBParameter.ModifyUser(parModifyUser))
            ' The two-statement batch is passed as one command text, so the stamp and the delete
            ' run together under the same transaction.
            IsNewConnection = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpParamCol, GetDeleteSql)

            Try
                GetDBVal(parSqlCm)
                If IsNewConnection Then parSqlTrans.Commit()
                DeleteData = "Y"

            Catch ex As Exception
                ' A failure in either statement rolls back both when this call owns the
                ' transaction, so a row is never left stamped but not deleted.
                If IsNewConnection Then parSqlTrans.Rollback()
                Throw ex

            Finally
                ' Same cleanup rule as UpdateData: only resources this call created are disposed.
                If IsNewConnection Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Loads matching rows into a DataTable named TableName. Keys left at 0 add no filter.
        ''' parWhereTxt and parOrderTxt go straight into GetSelectSql, and parParams must carry any
        ''' parameters parWhereTxt names. parSqlCm is not used; the connection and transaction
        ''' arguments are handed to CreateSqlCommand.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parPrjYear As Integer = Nothing, Optional ByVal parPrjCaseNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

            Dim tmpParams As ParameterCollection
            Dim tmpSql As String
            Dim tmpDT As DataTable
            Dim tmpSqlCm As SqlCommand
            ' tmpParams refers to the caller's own collection object, so the key parameters below
            ' are added to it. Calling again with the same collection and the same key adds them a
            ' second time.
            tmpParams = parParams
            If tmpParams Is Nothing Then tmpParams = New ParameterCollection
            ' These two checks mirror the ones in GetSelectSql: a parameter is added exactly when
            ' its placeholder condition is emitted, so both places must change together.
            If parPrjYear <> Nothing Then tmpParams.Add(TableDBParameter.prjYear(parPrjYear))
            If parPrjCaseNo <> Nothing Then tmpParams.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))

            Try
                ' GetSelectSql receives the same key values, so it emits the conditions that match
                ' the parameters just added.
                tmpSql = GetSelectSql(parPrjYear _
                    , parPrjCaseNo _
                    , parSelectTxt _
                    , parWhereTxt _
                    , parOrderTxt _
                    )

                ' Nothing is passed in place of a command object; GetDBTable reads the command
                ' that CreateSqlCommand returns for this text and parameter set.
                tmpSqlCm = CreateSqlCommand(tmpSql, tmpParams, Nothing, parSqlCn, parSqlTrans)
                tmpDT = GetDBTable(tmpSqlCm)
                ' The returned table is named TableName so that AutoUpdateDataToDBSrv, which
                ' targets parDT.TableName, can write the rows back.
                tmpDT.TableName = TableName
                GetSelectDT = tmpDT

            Catch ex As Exception
                Throw ex

            End Try

        End Function

        ''' <summary>
        ''' Returns the table's column layout with no rows. Keys of 0 add no key filter, and " And
        ''' 1=2 " is never true, so the query becomes "... Where 1=1 And 1=2 Order By 1". The result
        ''' carries the columns of Select * but no rows.
        ''' </summary>
        Public Shared Function GetEmptyDT() As DataTable

            GetEmptyDT = GetSelectDT(0, 0, Nothing, " And 1=2 ")

        End Function

        ''' <summary>
        ''' Builds a table without touching the database, with every column using DataColumnTool's
        ''' string type. Its columns follow GetInsertSql's list, plus OldprjYear and OldprjCaseNo,
        ''' which share the names of UpdateData's old-key parameters; Select * never returns those
        ''' two.
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable

            Dim tmpDT As DataTable
            tmpDT = New DataTable
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjYear", DataColumnTool.DataColumnDataType.TypeString))
            ' OldprjYear sits next to prjYear, and OldprjCaseNo next to prjCaseNo below, so one
            ' row can hold both the original and the edited key.
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldprjYear", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjCaseNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldprjCaseNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjCaseNum", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PayName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("V2Money", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ContractDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ContractBDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ContractEDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ContractEDateMemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PlanName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AcpPayMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AcpTempPayMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("VisaMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ReserveMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("TotalMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("gov_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("gov_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("auth_a", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("auth_s", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("auth_o", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("report_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("report_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("judge_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("judge_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("proc_s", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("proc_p", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("proc_o", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("check_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("check_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("memo1", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("CreateDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("CreateUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ModifyDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ModifyUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attachFilesCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AutoSaveFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("NoV2MoneyFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("NoContractDateFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("NoContractBDateFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("NoContractEDateFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attachMemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNum", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUnitNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUserNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("WorkDepName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayYear", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("actKeys", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtYear", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo1", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo2", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAdjustMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdCaseVDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdCaseEDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("VisaMoneyLeft", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNumFull", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpMarkDate", DataColumnTool.DataColumnDataType.TypeString))
            ' Gets the same name as the tables GetSelectDT returns.
            tmpDT.TableName = TableName
            GetEmptyDTByStringType = tmpDT

        End Function

        ''' <summary>
        ''' Returns only prjYear and prjCaseNo for the rows matching the key arguments and
        ''' parWhereTxt. parSelectTxt is accepted but replaced by a fixed key-only select list, and
        ''' parSqlCm is not used. Parameter handling mirrors GetSelectDT, including adding the key
        ''' parameters to the caller's parParams object.
        ''' </summary>
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parPrjYear As Integer = Nothing, Optional ByVal parPrjCaseNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

            Dim tmpParams As ParameterCollection
            Dim tmpSql As String
            Dim tmpDt As DataTable
            Dim tmpSqlCm As SqlCommand
            ' Taken before any call, so it reflects only what the caller passed. If the caller
            ' supplied a connection or a transaction, the Finally block leaves the connection
            ' alone; otherwise it is handed to CloseCn.
            Dim IsCallerCn As Boolean = Not parSqlCn Is Nothing OrElse Not parSqlTrans Is Nothing
            tmpParams = parParams
            If tmpParams Is Nothing Then tmpParams = New ParameterCollection
            If parPrjYear <> Nothing Then tmpParams.Add(TableDBParameter.prjYear(parPrjYear))
            If parPrjCaseNo <> Nothing Then tmpParams.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
            ' This select list replaces GetSelectSql's "Top 100 Percent *" default. GetSelectSql
            ' still appends From, Where and Order By, so with no order text the rows sort by
            ' prjYear.
            tmpSql = " Select prjYear, prjCaseNo"

            Try
                tmpSql = GetSelectSql(parPrjYear _
                    , parPrjCaseNo _
                    , tmpSql _
                    , parWhereTxt _
                    , parOrderTxt _
                    )

                tmpSqlCm = CreateSqlCommand(tmpSql, tmpParams, Nothing, parSqlCn, parSqlTrans)
                tmpDt = GetDBTable(tmpSqlCm)
                tmpDt.TableName = TableName
                GetPrimaryKeyDataDT = tmpDt

            Catch ex As Exception
                Throw ex

            Finally
                ' Runs whether the query succeeded or threw, so CloseCn is reached even after an
                ' exception when the caller did not supply a connection or transaction.
                If Not IsCallerCn Then CloseCn(parSqlCn)

            End Try

        End Function

        ''' <summary>
        ''' Builds, without a query, an empty table with two Int32 key columns named through
        ''' TablePKColName, matching the key columns GetPrimaryKeyDataDT returns. Unlike the other
        ''' builders, it does not set TableName.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable


            Dim tmpColumn As DataColumn
            Dim tmpDT As DataTable
            tmpDT = New DataTable
            tmpColumn = New DataColumn
            tmpColumn.ColumnName = TablePKColName.prjYear
            ' Type.GetType resolves the core type "System.Int32" without an assembly qualifier;
            ' the result is the same as GetType(Integer).
            tmpColumn.DataType = Type.GetType("System.Int32")
            tmpDT.Columns.Add(tmpColumn)
            tmpColumn = New DataColumn
            tmpColumn.ColumnName = TablePKColName.prjCaseNo
            tmpColumn.DataType = Type.GetType("System.Int32")
            tmpDT.Columns.Add(tmpColumn)
            GetPrimaryKeyEmptyDT = tmpDT

        End Function

        Public Shared Function GetNewPKCode(Optional ByVal parPrjYear As Integer = Nothing, Optional ByVal parPrjCaseNo As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

            Dim tmpParamCol As ParameterCollection
            Dim tmpSQL, tmpStr As String
            Dim tmpSqlCm As SqlCommand
            tmpParamCol = New ParameterCollection
            ' Parameters are added under the same non-zero conditions that make GetSelectSql emit
            ' their placeholders.
            If parPrjYear <> Nothing Then tmpParamCol.Add(TableDBParameter.prjYear(parPrjYear))
            If parPrjCaseNo <> Nothing Then tmpParamCol.Add(TableDBParameter.prjCaseNo(parPrjCaseNo))
            ' tmpSQL starts as Nothing, which compares equal to an empty string, so a comma is
            ' added only before a second aggregate. With both keys omitted, the list reads
            ' "Max(prjYear) As prjYear, Max(prjCaseNo) As prjCaseNo".
            If parPrjYear = Nothing Then
                If tmpSQL <> Nothing Then tmpSQL = tmpSQL & ", "
                tmpSQL = tmpSQL _
                    & "Max(prjYear)" _
                    & " As " _
                    & "prjYear" _
                    & ""

            End If
            If parPrjCaseNo = Nothing Then
                If tmpSQL <> Nothing Then tmpSQL = tmpSQL & ", "
                tmpSQL = tmpSQL _
                    & "Max(prjCaseNo)" _
                    & " As " _
                    & "prjCaseNo" _
                    & ""

            End If
            ' The list gets its "Select" keyword here because GetSelectSql uses a supplied select
            ' text exactly as given.
            tmpSQL = " Select " & tmpSQL

            Try
                ' Unlike the other read methods, this passes the caller's parSqlCm to
                ' CreateSqlCommand along with the connection and transaction.
                tmpSqlCm = CreateSqlCommand(GetSelectSql(parPrjYear _
                    , parPrjCaseNo _
                    , tmpSQL _
                    ), tmpParamCol, parSqlCm, parSqlCn, parSqlTrans)

                ' Appending "" turns a Nothing or DBNull result into an empty string. Max over no
                ' matching rows yields NULL, which lands here.
                tmpStr = GetDBVal(tmpSqlCm) & ""
                ' With no existing rows in the filtered set, numbering starts at "1".
                If tmpStr = "" Then
                    tmpStr = "1"

                ElseIf IsNumeric(tmpStr) Then
                    ' VB converts the numeric text to a number for the addition and stores the sum
                    ' back as text, so "12" becomes "13".
                    tmpStr = tmpStr + 1

                Else
                    tmpStr = tmpStr + 1
                End If
                GetNewPKCode = tmpStr

            Catch ex As Exception
                Throw ex

            End Try

        End Function

        ''' <summary>
        ''' Calls GetSelectDT with a two-column select: a text key made of year, colon and case
        ''' number, then prjCaseNum. All other arguments pass through unchanged, so filters, extra
        ''' parameters and ordering behave as in GetSelectDT.
        ''' </summary>
        Public Shared Function GetSelectDTForDDL(Optional ByVal parPrjYear As Integer = Nothing, Optional ByVal parPrjCaseNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable


            ' LTrim on an integer column makes SQL Server convert it to text before concatenation,
            ' so year 5 and case 12 give "5:12". Without that conversion, '+' would attempt
            ' numeric addition with ':'.
            Dim tmpSelTxt As String = " Select LTrim(prjYear) + ':' + LTrim(prjCaseNo), prjCaseNum"
            Try
                ' With no order text the query runs Order By 1, which sorts on the combined text,
                ' so "5:12" comes before "5:3".
                GetSelectDTForDDL = GetSelectDT(parPrjYear, parPrjCaseNo, tmpSelTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

            Catch ex As Exception
                Throw ex

            End Try

        End Function

        ''' <summary>
        ''' Writes the rows of one DataTable through MyAutoUpdateDBData.SqlDmlPreparation. It is
        ''' given the table, the connection, the transaction, the statement kind in parSqlDMLType
        ''' and the table's own TableName. A Nothing table does nothing and opens no connection.
        ''' parSqlCm is accepted but not used.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)

            Dim IsNewConnection As Boolean
            Dim tmpSqlDmlPreparation As MyAutoUpdateDBData.SqlDmlPreparation
            If Not parDT Is Nothing Then
                ' This CheckConnection overload takes only the connection and transaction. As in
                ' UpdateData, its result decides whether this call commits, rolls back and closes.
                IsNewConnection = CheckConnection(parSqlCn, parSqlTrans)

                Try
                    tmpSqlDmlPreparation = New MyAutoUpdateDBData.SqlDmlPreparation
                    With tmpSqlDmlPreparation
                        .DataSource = parDT
                        .SqlCn = parSqlCn
                        .SqlTrans = parSqlTrans
                        .SetSqlDMLType = parSqlDMLType
                        ' The target comes from the DataTable, not from this class's TableName, so
                        ' a table from another source must carry the right name before it is
                        ' passed in.
                        .TableName = parDT.TableName
                        .UpdateData()
                    End With

                    ' The commit follows UpdateData. When this call owns the transaction, either
                    ' all of the table's changes are kept or, on an exception, none are.
                    If IsNewConnection Then parSqlTrans.Commit()

                Catch ex As Exception
                    If IsNewConnection Then parSqlTrans.Rollback()
                    Throw ex

                Finally
                    ' Closing the connection and disposing the transaction happen only for a
                    ' transaction this call started; a shared one is left to its owner.
                    If IsNewConnection Then
                        CloseCn(parSqlCn)
                        parSqlTrans.Dispose()
                    End If

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Writes every table of a DataSet by calling the DataTable overload for each, in the order
        ''' of parDS.Tables. The same connection and transaction go to each inner call, and this
        ''' method commits only after the loop finishes. An exception on any table skips that commit
        ''' and, when this method owns the transaction, triggers the rollback.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)

            Dim IsNewConnection As Boolean
            Dim tmpDT As DataTable
            IsNewConnection = CheckConnection(parSqlCn, parSqlTrans)

            Try
                ' Each table's own TableName picks its target, so a DataSet may hold tables with
                ' different names.
                For Each tmpDT In parDS.Tables
                    ' Nothing is passed for the command because the DataTable overload does not
                    ' use it.
                    AutoUpdateDataToDBSrv(tmpDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
                Next

                If IsNewConnection Then parSqlTrans.Commit()

            Catch ex As Exception
                If IsNewConnection Then parSqlTrans.Rollback()
                Throw ex

            Finally
                ' Cleanup again applies only to a connection and transaction this call opened
                ' through CheckConnection.
                If IsNewConnection Then
                    CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If

            End Try

        End Sub

    End Class
End Namespace
