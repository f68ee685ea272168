Imports System.Data.SqlClient
Imports DB.BaseSql.Tools


Partial Public Class BaseAct

    ''' <summary>
    ''' Builds one SQL Server SELECT statement over actMain, actVisa and their numbered child
    ''' tables, shaped by parVisaStageFlag, and returns it as text without running it. The text is
    ''' built in a fixed order: column list, FROM with the main-to-visa join, the optional X
    ''' word-number group, the M1/V1 and M2/V2 chains, payment joins, lookup joins added on demand,
    ''' WHERE filters, then ORDER BY. Number filters use -1 for "not given". Month, year and amount
    ''' filters use 0, which is what Nothing becomes for Integer and Double.
    ''' </summary>
    Public Shared Function GetAllVisaSql(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmNoPrv As Integer = -1 _
                                     , Optional ByVal parAcmNo As Integer = -1 _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmNo2 As Integer = -1 _
                                     , Optional ByVal parAcpPayYear As Integer = -1 _
                                     , Optional ByVal parAcpPayNo As Integer = -1 _
                                     , Optional ByVal parAcpPayNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmMonth As Integer = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = "-1" _
                                     , Optional ByVal parSMonth As Integer = Nothing _
                                     , Optional ByVal parEMonth As Integer = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parOulYear As Integer = Nothing _
                                     , Optional ByVal parPlanCode As String = Nothing _
                                     , Optional ByVal parOulCode As String = Nothing _
                                     , Optional ByVal parBgtSourceCode As String = Nothing _
                                     , Optional ByVal parAcvBizCode As String = Nothing _
                                     , Optional ByVal parAccKindCode As String = Nothing _
                                     , Optional ByVal parAcvMemo As String = Nothing _
                                     , Optional ByVal parAcvMoney As Double = Nothing _
                                     , Optional ByVal parAcvPrePayFlag As String = Nothing _
                                     , Optional ByVal parAcvBgtYear As Integer = Nothing _
                                     , Optional ByVal parAcvBgtMonth As Integer = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional ByVal parVisaStageFlag As String = "0" _
                                     , Optional ByVal parBaseAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmReadyFlag As String = Nothing _
                                     ) As String


        ' strSQL collects the whole statement. Every later step appends to it, and the on-demand
        ' lookup joins search the text already in it, so the order of the appends matters.
        Dim strSQL As String

        ' Each string filter is replaced by what SqlLiteral returns before anything else uses it.
        ' Every later test against Nothing and every splice into a quoted literal therefore works
        ' on that returned form, not on the caller's raw value. Integer and Double parameters are
        ' concatenated as they are.
        parAcmKidNum = SqlLiteral(parAcmKidNum)
        parAcmWordNum = SqlLiteral(parAcmWordNum)
        parAcmPassFlag = SqlLiteral(parAcmPassFlag)
        parMarkUnitNo = SqlLiteral(parMarkUnitNo)
        parWorkUnitNo = SqlLiteral(parWorkUnitNo)
        parBgtUnitNo = SqlLiteral(parBgtUnitNo)
        parPlanCode = SqlLiteral(parPlanCode)
        parOulCode = SqlLiteral(parOulCode)
        parBgtSourceCode = SqlLiteral(parBgtSourceCode)
        parAcvBizCode = SqlLiteral(parAcvBizCode)
        parAccKindCode = SqlLiteral(parAccKindCode)
        parAcvMemo = SqlLiteral(parAcvMemo)
        parAcvPrePayFlag = SqlLiteral(parAcvPrePayFlag)
        parBaseAcmKidNum = SqlLiteral(parBaseAcmKidNum)
        parAcmReadyFlag = SqlLiteral(parAcmReadyFlag)

        ' Caller text replaces the whole stage column list, and it must carry its own SELECT
        ' keyword. FROM, the joins, WHERE and ORDER BY are still generated from the stage flag, so
        ' the supplied columns can only use aliases those parts create. VB compares a string with
        ' Nothing as if it were empty, so an empty parSelectTxt counts as not supplied.
        If Not parSelectTxt = Nothing Then
            strSQL = parSelectTxt
        Else

            'SQL文
            Select Case Left(parVisaStageFlag, 2)
                ' Only the first two characters of the flag choose the column list, so a flag such
                ' as "32-3" gets the "32" list. Stage 0 reads the main record M with department
                ' names and per-record counters.
                Case "0"

                    ' The join to actVisa can give several rows for one main record. Stage 0's
                    ' columns come only from M, the lookups and the per-record subqueries, so
                    ' DISTINCT collapses those rows into one per main record.
                    strSQL = " SELECT Distinct Top 100 Percent  "
                    strSQL = strSQL & "                 M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf
                    strSQL = strSQL & "               , M.acmMonth, M.acmDay " & vbCrLf
                    ' The budget unit falls back to the work unit when empty. The BD lookup join
                    ' and the budget-unit filter for stages 0 and 1 use the same expression, so
                    ' the code, its department name and the filter agree.
                    strSQL = strSQL & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf
                    strSQL = strSQL & "               , M.acmMarkUnitNo, M.acmWorkUnitNo  " & vbCrLf
                    strSQL = strSQL & "               , M.acmMarkUserNo" & vbCrLf
                    strSQL = strSQL & "               , M.acmProdLevelKind" & vbCrLf
                    strSQL = strSQL & "               , M.acmProdVisaKind " & vbCrLf
                    strSQL = strSQL & "               , M.acmProdKind " & vbCrLf
                    strSQL = strSQL & "               , M.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum, M.acmSourWordNum " & vbCrLf
                    strSQL = strSQL & "               , M.acmWorkUserNo, M.acmMoney, M.acmMemo  " & vbCrLf
                    strSQL = strSQL & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
                    strSQL = strSQL & "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode, M.acmPayName" & vbCrLf
                    strSQL = strSQL & "               , M.acmPassUser, M.acmPassDate, M.acmPassMoney, M.acmPassMemo  " & vbCrLf
                    strSQL = strSQL & "               , M.acmUnitPassFlag, M.acmUnitPassUser, M.acmUnitPassDate " & vbCrLf
                    ' These correlated subqueries read actPay1 and actPay by year and main number
                    ' for each output row. P1Counter is 0 when the record has no actPay1 rows.
                    strSQL = strSQL & "  , (Select Count(*) From actPay1 PD1 Where PD1.acmYear= M.acmYear And PD1.acmNo=M.acmNo  ) As P1Counter " & vbCrLf
                    strSQL = strSQL & "  , (Select acpGroupNo From actPay PD  Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpGroupNo " & vbCrLf
                    strSQL = strSQL & "  , (Select acpPayCnt From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpPayCnt " & vbCrLf
                    strSQL = strSQL & "  , (Select Top 1 acpEtcPayWordNum From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo) As acpEtcPayWordNum " & vbCrLf
                    ' M1Counter, M2Counter and PCounter count every actMain1, actMain2 and actPay
                    ' row of this main record, whatever its acmNo1 or acmNo2, and give 0 when
                    ' there are none.
                    strSQL = strSQL & "              , (Select Count(*) From actMain1 M1D Where M1D.acmYear=M.acmYear and M1D.acmNo=M.acmNo  ) as M1Counter " & vbCrLf
                    strSQL = strSQL & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo  ) as M2Counter " & vbCrLf
                    strSQL = strSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as PCounter " & vbCrLf
                    ' A null budget kind is reported as '0'. Stages 1, 2, 3 and 11 apply the same
                    ' rule.
                    strSQL = strSQL & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  " & vbCrLf
                    strSQL = strSQL & "              , M.acmEtcPayment, M.acmSubMemo, M.acmProdDepCode, M.acmVisaKindCode, M.acmProdMethodCode " & vbCrLf
                    strSQL = strSQL & "              , M.acmCateGrpFlag, M.acmAutoPrePayFlag " & vbCrLf
                    strSQL = strSQL & "              , M.acmModifyUser " & vbCrLf


                ' Stage 1 takes acmNo, acmWordNum and the amount from the X group join. One main
                ' record of a word group therefore shows the group's smallest acmNo and summed
                ' amount instead of its own.
                Case "1"   '生單中

                    strSQL = " SELECT Distinct Top 100 Percent  "
                    strSQL = strSQL & "                 M.acmYear, X.acmNo, M.acmKidNum " & vbCrLf
                    strSQL = strSQL & "               , M.acmMonth, M.acmDay " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf
                    ' When an actMainAss row exists for the record, its assigned work unit and
                    ' amount override the main record's values. MA is joined only for the exact
                    ' flag "1". Without it, the main record's work unit and X's group sum are
                    ' shown. Example: X sum 250 and a null MA.assMoney gives 250.
                    strSQL = strSQL & "               , M.acmMarkUnitNo, IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf
                    strSQL = strSQL & "               , M.acmMarkUserNo" & vbCrLf
                    strSQL = strSQL & "               , M.acmProdLevelKind" & vbCrLf
                    strSQL = strSQL & "               , M.acmProdVisaKind " & vbCrLf
                    strSQL = strSQL & "               , M.acmProdKind " & vbCrLf
                    strSQL = strSQL & "               , X.acmWordNum, M.acmWordNumSubNo " & vbCrLf
                    strSQL = strSQL & "               , M.acmWorkUserNo, IsNull(MA.assMoney,X.acmMoney) As acmMoney " & vbCrLf
                    strSQL = strSQL & "               , M.acmMemo, M.acmModifyUser  " & vbCrLf
                    strSQL = strSQL & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
                    strSQL = strSQL & "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode  " & vbCrLf
                    strSQL = strSQL & "              , M.acmPassMoney, M.acmPassMemo, M.acmPassDate  " & vbCrLf
                    ' Both counters here include only child rows whose acmNo1 is null or 0.
                    strSQL = strSQL & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And IsNull(M2D.acmNo1,0)=0 ) as M2Counter " & vbCrLf
                    strSQL = strSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo And IsNull(PD.acmNo1,0)=0  ) as PCounter " & vbCrLf
                    strSQL = strSQL & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  " & vbCrLf
                    strSQL = strSQL & "               , M.acmCateGrpFlag, M.acmRequireDate " & vbCrLf

                ' Stage 2 prefers the actMain1 row M1, reached through V1, over the main row M.
                ' IsNull columns fall back field by field. The Case When M1.acmNo1 Is Null columns
                ' pick a whole source instead: if an M1 row exists but its field is null, the
                ' result is null rather than M's value.
                Case "2"

                    strSQL = " SELECT Distinct Top 100 percent  "
                    ' acmNo falls back to X.acmNo, the smallest acmNo of the word group, not to
                    ' M.acmNo. Rows without an M1 match therefore report the group's first number.
                    strSQL = strSQL & "                 IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf
                    ' The budget unit resolves in four steps: M1 budget unit, M1 work unit, M
                    ' budget unit, M work unit. The BD join for stages above 1 uses the same
                    ' chain.
                    strSQL = strSQL & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf
                    strSQL = strSQL & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmPassFlag Else M1.acmPassFlag End) As acmPassFlag " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmPayName Else M1.acmPayName End) As acmPayName " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End) As acmSubsidyCode  " & vbCrLf
                    strSQL = strSQL & "              , M1.acmPassMoney, M1.acmPassMemo, M1.acmPassDate, M1.acmPassUser " & vbCrLf
                    strSQL = strSQL & ", X.acmWordNum, M.acmWordNumSubNo, IsNull(M.acmTopWordNum, X.acmWordNum) As acmTopWordNum " & vbCrLf
                    ' The amount comes from the M1 approved amount, then the M1 amount, then X's
                    ' group sum. Example: with no M1 and a group holding 100 and an approved 150,
                    ' the result is 250. With M1 present, acmMoney 80 and no approved amount, the
                    ' result is 80.
                    strSQL = strSQL & " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf
                    strSQL = strSQL & ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf
                    strSQL = strSQL & "  , IsNull(M1.acmSubMemo, M.acmSubMemo) As acmSubMemo " & vbCrLf
                    strSQL = strSQL & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf
                    ' Rows with no M1 match report acmNo1 as 0, the same value the PCounter
                    ' subquery and the PV join use for a missing acmNo1.
                    strSQL = strSQL & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' M2Counter counts actMain2 rows under this M1 row whose acmAutoBidFlag is '0'
                    ' or null. With no M1 row, the comparison with a null acmNo1 is never true, so
                    ' the count is 0.
                    strSQL = strSQL & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 And IsNull(M2D.acmAutoBidFlag,'0')='0'  ) as M2Counter " & vbCrLf
                    ' PCounter compares acmNo1 with nulls read as 0 on both sides. For a row
                    ' without M1 it counts actPay rows whose acmNo1 is null or 0. Rows whose
                    ' acmAutoPrePayFlag is anything other than '0' or null are left out.
                    strSQL = strSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  And IsNull(PD.acmAutoPrePayFlag,'0')='0'  ) as PCounter " & vbCrLf
                    strSQL = strSQL & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo , IsNull(M1.acmPayName, M.acmPayName) As acpPayName   " & vbCrLf
                    strSQL = strSQL & "              , M1.acmEtcPayment, M1.acmAutoBidFlag, M1.acmAutoPrePayFlag, M1.acmReadyFlag " & vbCrLf
                    strSQL = strSQL & "              , IsNull(M1.acmUnitPassFlag,'0') As acmUnitPassFlag, M1.acmUnitPassDate, M1.acmUnitPassUser, M1.acmUnitPassMoney, M1.acmUnitPassMemo " & vbCrLf
                    strSQL = strSQL & "               , M1.acmVisaKindCode, VK.vskName, M1.acmProdMethodCode,  PM.pcmName, M1.acmProdDepCode, M1.acmBaseItemsKindCode , BI.baiName " & vbCrLf
                    strSQL = strSQL & "               , M1.acmPayHour As acpPayHour, M1.acmReturnDate As acpReturnDate, M1.acmPrePayDate As acpPrePayDate " & vbCrLf
                    ' The requirement department name comes from a scalar subquery on
                    ' codDepartName, not from one of the on-demand lookup joins.
                    strSQL = strSQL & "               , M1.acmRequireDepCode, M1.acmRequireUserName, (Select dptName From codDepartName Where dptCode =M1.acmRequireDepCode) As acmRequireDepName " & vbCrLf
                    strSQL = strSQL & "               , M1.acmCateGrpFlag, M1.acmRequireDate , IsNull(M1.acmExt, M.acmExt) As acmExt, IsNull(M1.acmFimPK, M.acmFimPK) As acmFimPK ,IsNull(M1.acmFormName,'') As  acmFormName , IsNull(M1.acmAddInMisFlag,'0') As  acmAddInMisFlag, M1.BPMAccount, M1.BPMDisplayName " & vbCrLf

                ' Stage 3 adds the actMain2 level M2, reached through V2. Month, day, mark,
                ' pay-name and memo fields prefer M2, then M1, then M. Budget-unit, work-unit and
                ' work-user fields stop at M1.
                Case "3"

                    strSQL = " SELECT Distinct Top 100 percent  "
                    strSQL = strSQL & "                  IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth) as acmMonth, IsNull(IsNull(M2.acmDay, M1.acmDay), M.acmDay) as acmDay  " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M2.acmMarkDate,M1.acmMarkDate), M.acmMarkDate) as acmMarkDate, IsNull(IsNull(M2.acmMarkUnitNo, M1.acmMarkUnitNo), M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M2.acmMarkUserNo,M1.acmMarkUserNo), M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf
                    strSQL = strSQL & "              , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf
                    strSQL = strSQL & "              , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf
                    strSQL = strSQL & "              , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf
                    strSQL = strSQL & "              , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
                    ' Once an M2 row exists, its own pass flag is used, with null read as '0', and
                    ' M1 and M are ignored. Only without M2 does the value fall back to M1 and
                    ' then M. Example: an M2 row with a null flag gives '0' even when M1's flag is
                    ' '1'.
                    strSQL = strSQL & "              , (Case When Not M2.acmNo2 is Null Then IsNull(M2.acmPassFlag,'0') Else   IsNull(IsNull(M2.acmPassFlag, M1.acmPassFlag), M.acmPassFlag) End ) As acmPassFlag " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf
                    strSQL = strSQL & "              , IsNull(M2.acmNo2, 0) As acmNo2 " & vbCrLf
                    strSQL = strSQL & "              , acmProdCaseNum, acmProdCaseName, acmProdCaseDate " & vbCrLf
                    strSQL = strSQL & "              , acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate  " & vbCrLf
                    strSQL = strSQL & "              , acmProdCaseKind, acmProdNumBidNo " & vbCrLf
                    ' The subsidy code picks a whole level: M2 when that row exists, else M1 when
                    ' it exists, else M, even if the chosen level's field is null.
                    strSQL = strSQL & "              , (Case When M2.acmNo2 is Null Then Case When M1.acmNo1 Is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End Else M2.acmSubsidyCode End ) As acmSubsidyCode  " & vbCrLf
                    strSQL = strSQL & "              , X.acmWordNum, M.acmWordNumSubNo  " & vbCrLf
                    strSQL = strSQL & "              , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf
                    ' The amount comes from the M2 amount, then the M1 approved amount, then the
                    ' M1 amount, then X's group sum.
                    strSQL = strSQL & "              , IsNull(M2.acmMoney, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney)) as acmMoney " & vbCrLf
                    strSQL = strSQL & "              , IsNull(IsNull(M2.acmMemo, M1.acmMemo), M.acmMemo) As acmMemo, IsNull(IsNull(M2.acmSubMemo, M1.acmSubMemo), M.acmSubMemo) As acmSubMemo  " & vbCrLf
                    strSQL = strSQL & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf
                    strSQL = strSQL & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' PCounter counts actPay rows whose acmNo1 equals M1's. Without an M1 row the
                    ' null comparison fails and the count is 0.
                    strSQL = strSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And PD.acmNo1=M1.acmNo1   ) as PCounter " & vbCrLf
                    strSQL = strSQL & " , IsNull( M.acmBgtKind ,'0') As acmBgtKind "

                ' Stage 11 uses stage 2's column rules. Its flag also brings in the M2/V2 chain
                ' and the PV/P payment join, which its WHERE filters use although its columns do
                ' not.
                Case "11"
                    strSQL = " SELECT Distinct Top 100 percent  "
                    strSQL = strSQL & "                 IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf

                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf
                    strSQL = strSQL & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmPassFlag Else M1.acmPassFlag End) As acmPassFlag " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmPayName Else M1.acmPayName End) As acmPayName " & vbCrLf
                    strSQL = strSQL & "               , (Case When M1.acmNo1 is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End) As acmSubsidyCode  " & vbCrLf
                    strSQL = strSQL & ", X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf
                    ' The amount order is the same as stage 2: M1 approved amount, then M1 amount,
                    ' then X's group sum.
                    strSQL = strSQL & " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf
                    strSQL = strSQL & ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf
                    strSQL = strSQL & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf
                    strSQL = strSQL & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' Unlike stage 2, these counters take every actMain2 and actPay row under the
                    ' M1 row, with no auto-bid or auto-prepay exclusion.
                    strSQL = strSQL & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 ) as M2Counter " & vbCrLf
                    strSQL = strSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And PD.acmNo1=M1.acmNo1   ) as PCounter " & vbCrLf
                    strSQL = strSQL & " , IsNull( M.acmBgtKind ,'0') As acmBgtKind, IsNull(M1.acmPayName, M.acmPayName) As acpPayName  " & vbCrLf


                ' Stage 30 lists visa rows V, one per acmNo and acvNo, with lookup names for
                ' account kind, budget origin, plan, outlay, business, cost kind and departments.
                ' VisaMoneyLeft and TotalPayThisTime are fixed at 0 here; stages 31 to 33 compute
                ' them.
                Case "30"

                    strSQL = " SELECT Distinct Top 100 Percent " & vbCrLf
                    ' When the visa row leaves the budget year or month empty, they fall back to
                    ' the main record's year and month.
                    strSQL = strSQL & "                    V.acmYear, V.acmNo, V.acvNo, IsNull(V.acvBgtYear, V.acmYear) As acvBgtYear, IsNull(V.acvBgtMonth, M.acmMonth) As acvBgtMonth, V.acvPlanCode " & vbCrLf
                    strSQL = strSQL & "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf
                    strSQL = strSQL & "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvPassMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf
                    strSQL = strSQL & "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  " & vbCrLf
                    strSQL = strSQL & "                  , V.acvBgtKindSet " & vbCrLf
                    strSQL = strSQL & "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName  "
                    strSQL = strSQL & "                 , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
                    strSQL = strSQL & "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf
                    strSQL = strSQL & "                  , 0 As VisaMoneyLeft " & vbCrLf
                    strSQL = strSQL & "                  , 0  As TotalPayThisTime, V.acvBgtDepCode, BDV.dptName As acvBgtDepName " & vbCrLf
                    '增加 計畫分類
                    strSQL = strSQL & "                  , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, V.acvPlanCode) As plnAliasNo  " & vbCrLf
                    strSQL = strSQL & "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf


                ' Stage 31 shows V with the approved amount preferred over the requested one, and
                ' computes the remaining and current amounts from actVisa1.
                Case "31"

                    strSQL = " SELECT  Distinct Top 100 Percent " & vbCrLf
                    strSQL = strSQL & "                    V.acmYear, V.acmNo, V.acvNo,  IsNull(V.acvBgtYear, V.acmYear) As acvBgtYear, IsNull(V.acvBgtMonth, M.acmMonth) As acvBgtMonth, V.acvPlanCode " & vbCrLf
                    strSQL = strSQL & "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf
                    strSQL = strSQL & "                  , V.acvBizCode, V.acvPrePayFlag, IsNull(V.acvPassMoney, V.acvMoney) As acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf
                    strSQL = strSQL & "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  " & vbCrLf
                    strSQL = strSQL & "                  , K.accKindName, BO.orgName , PN.plnPlanName As PlanName , O.oulOutlayName As OulName  "
                    strSQL = strSQL & "                 , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
                    strSQL = strSQL & "                  , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo , M.acmWorkUnitNo " & vbCrLf
                    ' VisaMoneyLeft is V's approved amount (the requested amount when not
                    ' approved, 0 when both are null) minus a sum over all actVisa1 rows of this
                    ' visa. Each row adds its approved-or-requested amount plus its
                    ' approved-or-requested adjustment. Example: V approved null and acvMoney
                    ' 1000, with actVisa1 rows of 300 (adjustment -50) and 200 (none), gives a sum
                    ' of 450 and leaves 550.
                    strSQL = strSQL & "               , IsNull( IsNull(V.acvPassMoney, V.acvMoney),0) - IsNull( (Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo ), 0) As VisaMoneyLeft " & vbCrLf
                    ' TotalPayThisTime uses the same sum but only over actVisa1 rows whose acmNo1
                    ' equals parAcmNo1, spliced in as a number. With parAcmNo1 at -1, only rows
                    ' with acmNo1 -1 count. When no rows match, the result is 0.
                    strSQL = strSQL & "               , IsNull( (Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) As PayThisTime From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo And V1D.acmNo1=" & parAcmNo1 & " ), 0)   As TotalPayThisTime " & vbCrLf
                    ' A missing budget department code is shown as an empty string rather than
                    ' null.
                    strSQL = strSQL & "               , IsNull(V.acvBgtDepCode,'') As acvBgtDepCode " & vbCrLf
                    strSQL = strSQL & "               , BDV.dptName As acvBgtDepName " & vbCrLf
                    '增加 計畫分類
                    strSQL = strSQL & "                  , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, V.acvPlanCode) As plnAliasNo  " & vbCrLf
                    strSQL = strSQL & "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
                    strSQL = strSQL & "               , AN.laName As inspectName " & vbCrLf

                ' Stage 32 combines the visa row V with its actVisa1 row V1, preferring V1 field
                ' by field. A missing acmNo1 or acvNo1 is read as 0.
                Case "32"

                    strSQL = " Select Distinct Top 100 Percent " & vbCrLf
                    ' acmNoPrv falls back from V1's acmNoPrv to V1's acmNo and then to V's acmNo,
                    ' so it names the main record the visa row points back to.
                    strSQL = strSQL & "               IsNull(V1.acmYear, V.acmYear) As AcmYear, IsNull(IsNull(V1.acmNoPrv, V1.acmNo), V.acmNo) As acmNoPrv  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acmNo, V.acmNo) As acmNo, IsNull(V1.acvNo, V.acvNo) As acvNo  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acmNo1, 0) As acmNo1, IsNull(V1.acvNo1, 0) As acvNo1  " & vbCrLf
                    ' The budget year falls back from V1 budget year to V1 main year, then V
                    ' budget year, then V main year. The month falls back in the same way, using
                    ' M1's month and then M's month.
                    strSQL = strSQL & "               , IsNull(IsNull(V1.acvBgtYear, V1.acmYear), IsNull(V.acvBgtYear, V.acmYear)) As acvBgtYear, IsNull(IsNull(V1.acvBgtMonth, M1.acmMonth), IsNull(V.acvBgtMonth, M.acmMonth)) As acvBgtMonth  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode, IsNull(V1.acvOutlayYear,  V.acvOutlayYear) As acvOutlayYear  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode, IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind , IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvPrePayFlag, V.acvPrePayFlag) As acvPrePayFlag, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.inspect, V.inspect) As inspect  " & vbCrLf
                    strSQL = strSQL & "               , V1.acvAdjustMoney, V1.acvPassAdjustMoney, IsNull(V1.acvNextYearFlag, V.acvNextYearFlag) As acvNextYearFlag  " & vbCrLf
                    strSQL = strSQL & "               , V1.acvFinalKind, V1.acvFinalDate  " & vbCrLf
                    strSQL = strSQL & "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName  "
                    strSQL = strSQL & "              , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
                    strSQL = strSQL & "               , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo" & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo" & vbCrLf
                    ' VisaMoneyLeft starts from the V1 amount (approved, else requested), or V's
                    ' amount when there is no V1. It subtracts the actVisa2 rows with the same
                    ' visa key and V1's acmNo1 and acvNo1 (null read as 0), each counted as
                    ' approved-or-requested amount plus acvAdjustMoney. TotalPayThisTime uses the
                    ' approved-or-requested adjustment instead and only rows with acmNo2 =
                    ' parAcmNo2. Example: V1 approved 500 and actVisa2 rows of 120 and 80 with
                    ' adjustment 10 leave 290.
                    strSQL = strSQL & "               , IsNull(IsNull(IsNull(V1.acvPassMoney, V1.acvMoney), IsNull(V.acvPassMoney, V.acvMoney)),0) - IsNull( (Select Sum(IsNull(IsNull(acvPassMoney,acvMoney),0) + IsNull(acvAdjustMoney,0)) From actVisa2 V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo) And V2D.acvNo=IsNull(V1.acvNo, V.acvNo) And V2D.acmNo1=IsNulL(V1.acmNo1,0) And V2D.acvNo1=IsNull(V1.acvNo1,0) ), 0) As VisaMoneyLeft" & _
                              "                , IsNull((Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) From actVisa2 V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo) And V2D.acvNo=IsNull(V1.acvNo, V.acvNo) And V2D.acmNo1=IsNulL(V1.acmNo1,0) And V2D.acvNo1=IsNull(V1.acvNo1,0) And V2D.acmNo2=" & parAcmNo2 & "), 0)   As TotalPayThisTime " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf
                    strSQL = strSQL & "               , BDV.dptName As acvBgtDepName " & vbCrLf
                    '增加 計畫分類
                    strSQL = strSQL & "               , IsNull(V1.acvPlanCateCode, V.acvPlanCateCode) As acvPlanCateCode " & vbCrLf
                    strSQL = strSQL & "               , PC.plnCateName, IsNull(PN.plnAliasNo, IsNull(V1.acvPlanCode, V.acvPlanCode)) As plnAliasNo  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvCostKind, V.acvCostKind) As acvCostKind , CK.cskName As CostKindName  " & vbCrLf
                    strSQL = strSQL & "               , AN.laName As inspectName " & vbCrLf

                ' Stage 33 adds the actVisa2 row V2, preferring V2, then V1, then V for keys,
                ' budget period, outlay code, amount, memo and inspect. Plan code, outlay year,
                ' source, account kind, business code and prepay flag stop at V1.
                Case "33"

                    strSQL = " Select Distinct Top 100 Percent " & vbCrLf
                    strSQL = strSQL & "               IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) As AcmYear, IsNull(IsNull(IsNull(V2.acmNoPrv, V2.acmNo), IsNull(V1.acmNoPrv, V1.acmNo)), V.acmNo) As acmNoPrv  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo, IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0) As acmNo1, IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1  " & vbCrLf
                    ' When no V2 row matches, acmNo2 and acvNo2 read as 0.
                    strSQL = strSQL & "              , IsNull(V2.acmNo2, 0) As acmNo2, IsNull(V2.acvNo2, 0) As acvNo2 " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear) As acvBgtYear, IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth) As acvBgtMonth  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode, IsNull(V1.acvOutlayYear,  V.acvOutlayYear) As acvOutlayYear  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode, IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind , IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvPrePayFlag, V.acvPrePayFlag) As acvPrePayFlag, IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney  " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(V2.acvMemo,V1.acvMemo), V.acvMemo) As acvMemo, IsNull(IsNull(V2.inspect, V1.inspect), V.inspect) As inspect  " & vbCrLf
                    strSQL = strSQL & "               , V2.acvAdjustMoney, V2.acvPassAdjustMoney, V2.acvNextYearFlag  " & vbCrLf
                    strSQL = strSQL & "               , V2.acvPassMoney, V2.acvVisaMoney  " & vbCrLf
                    strSQL = strSQL & "               , V2.acvFinalKind, V2.acvFinalDate  " & vbCrLf
                    strSQL = strSQL & "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName  "
                    strSQL = strSQL & "              , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
                    strSQL = strSQL & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo " & vbCrLf
                    strSQL = strSQL & "              ,  IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf
                    ' VisaMoneyLeft here starts from the V1 or V requested amount, not the
                    ' approved one. It subtracts requested amount plus adjustment over actVisa2
                    ' rows for the year, main number IsNull(V2.acmNo, V.acmNo) and V1's acmNo1
                    ' (null read as 0), across every acvNo. Example: V1 money 1000 and actVisa2
                    ' rows of 300 (adjustment 20) and 100 leave 580. TotalPayThisTime sums the
                    ' same way, keyed by V1's acmNo and limited to acmNo2 = parAcmNo2.
                    strSQL = strSQL & "               , IsNull(IsNull(V1.acvMoney, V.acvMoney),0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa2 V2D Where V2D.acmYear= IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V2.acmNo, V.acmNo) And V2D.acmNo1=IsNull(V1.acmNo1,0)) , 0)   As VisaMoneyLeft " & _
                              "                , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) As PayThisTime  From actVisa2 V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo)  And V2D.acmNo1=IsNull(V1.acmNo1, 0) And V2D.acmNo2=" & parAcmNo2 & ") , 0)   As TotalPayThisTime " & vbCrLf
                    strSQL = strSQL & "               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf
                    strSQL = strSQL & "               , BDV.dptName As acvBgtDepName " & vbCrLf
                    strSQL = strSQL & "               , V2.acvBgtKindSet, V2.acvCostKind " & vbCrLf
                    strSQL = strSQL & "               , AN.laName As inspectName " & vbCrLf

            End Select
        End If

        ' Some column lists, including stage 3's and caller text, end without a line break. This
        ' line keeps FROM from running into the last column name.
        strSQL = strSQL & vbCrLf


        ' The kid numbers TrlOS and Other, compared case-insensitively, get a LEFT JOIN, so main
        ' rows with no actVisa row remain with null V columns. Every other kid number uses an
        ' INNER JOIN, which drops such rows. In both forms the year test sits in the ON clause.
        If LCase(parAcmKidNum) = LCase("TrlOS") OrElse LCase(parAcmKidNum) = LCase("Other") Then
            strSQL = strSQL & "  FROM (actMain M Left JOIN actVisa V ON M.acmYear =" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        Else

            '同一使用於: 傳票1, 2, 3, 4 如此才不會缺漏
            strSQL = strSQL & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf

            ' The INNER JOIN's parenthesis stays open so the stage can add acmNo restrictions to
            ' its ON clause; the parenthesis appended afterwards closes it. The full flag string
            ' is tested here, not its first two characters.
            Select Case parVisaStageFlag
                Case "30"
                    ' Stage 30 restricts V to exact main numbers. Passing both parAcmNoPrv and
                    ' parAcmNo adds both equalities, so rows return only when the two are equal.
                    If parAcmNoPrv > -1 Then
                        strSQL = strSQL & "   And V.acmNo=" & parAcmNoPrv & vbCrLf
                    End If
                    If parAcmNo > -1 Then
                        strSQL = strSQL & "   And V.acmNo=" & parAcmNo & vbCrLf
                    End If
                ' Comparing the flag string with the integer 31 converts it to a number, so "31",
                ' "32", "33", "41" and "42" all land here. "30" was taken by the case above.
                Case Is >= 31
                    If Not parAcmWordNum = Nothing Then
                        ' A word number selects every main record of the year whose effective word
                        ' number equals it. The effective word number is acmTopWordNum if
                        ' non-empty, else acmSourWordNum if non-empty, else acmWordNum. Example: a
                        ' record with top '', source 'B7' and word 'B9' has key 'B7', so searching
                        ' 'B7' returns it along with the record whose own word number is 'B7'.
                        strSQL = strSQL & " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & parAcmWordNum & "' )" & vbCrLf

                    Else
                        ' Without a word number, parAcmNoPrv widens the match from one record to
                        ' all records sharing its effective word number. The inner query reads
                        ' that record's key, and the outer query collects every main number with
                        ' the same key in the year.
                        If parAcmNoPrv > -1 Then
                            strSQL = strSQL & " And  V.acmNo In ( " & vbCrLf
                            strSQL = strSQL & "                      Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear " & vbCrLf
                            strSQL = strSQL & "                                                      And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) In " & vbCrLf
                            strSQL = strSQL & "                                          (" & vbCrLf
                            strSQL = strSQL & "                                              Select IsNull(IsNull(NULLIF (MM.acmTopWordNum, ''), NULLIF (MM.acmSourWordNum, '')), MM.acmWordNum) From actMain MM Where  MM.acmYear=M.acmYear " & vbCrLf
                            strSQL = strSQL & "                                                          And MM.acmNo=" & parAcmNoPrv & vbCrLf
                            strSQL = strSQL & "                                          ) " & vbCrLf
                            strSQL = strSQL & "                  )" & vbCrLf
                        End If
                        ' parAcmNo widens the match the same way. When both numbers are given,
                        ' both IN conditions apply together.
                        If parAcmNo > -1 Then
                            strSQL = strSQL & " And  V.acmNo In ( " & vbCrLf
                            strSQL = strSQL & "                      Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear " & vbCrLf
                            strSQL = strSQL & "                                                      And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) In " & vbCrLf
                            strSQL = strSQL & "                                          (" & vbCrLf
                            strSQL = strSQL & "                                              Select IsNull(IsNull(NULLIF (MM.acmTopWordNum, ''), NULLIF (MM.acmSourWordNum, '')), MM.acmWordNum) From actMain MM Where  MM.acmYear=M.acmYear " & vbCrLf
                            strSQL = strSQL & "                                                          And MM.acmNo=" & parAcmNo & vbCrLf
                            strSQL = strSQL & "                                          ) " & vbCrLf
                            strSQL = strSQL & "                  )" & vbCrLf
                        End If
                    End If
            End Select

            ' Closes the parenthesized join opened in the FROM clause.
            strSQL = strSQL & "   )  " & vbCrLf
        End If


        ' Val reads the leading digits of the flag, so "0" and a blank flag give 0 and skip the X
        ' join, as do 30 and 33. Every other stage gets an inner join to X, including stage 31,
        ' whose columns never name X. Main records whose word group is filtered out of X therefore
        ' drop from the result.
        If Not Val(parVisaStageFlag) = Nothing AndAlso Val(parVisaStageFlag) <> 30 AndAlso Val(parVisaStageFlag) <> 33 Then
            ' X groups the year's actMain rows by effective word number, sums
            ' approved-or-requested amounts and keeps the smallest acmNo. Example: acmNo 5 with
            ' 100 (not approved) and acmNo 3 with 200 approved at 150 give acmMoney 250 and acmNo
            ' 3.
            strSQL = strSQL & " Join (  " & vbCrLf
            strSQL = strSQL & "                 SELECT  " & vbCrLf
            strSQL = strSQL & "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf
            strSQL = strSQL & "                                   , Z.acmYear, Sum(IsNull(Z.acmPassMoney, Z.acmMoney)) as acmMoney, Min(Z.acmNo) As acmNo    " & vbCrLf
            strSQL = strSQL & "                         FROM actMain Z    " & vbCrLf
            strSQL = strSQL & "                         Where  Z.acmYear = " & parAcmYear & vbCrLf

            ' The pass-flag and ready-flag filters are joined with Or inside one parenthesized
            ' group, and a null flag counts as '0'. Example: pass '1' and ready '1' keep rows
            ' where either flag is '1'. The pass-flag string is converted to a number for the
            ' comparison with -1, and only values above -1 add its test.
            If parAcmPassFlag > -1 OrElse Not parAcmReadyFlag = Nothing Then
                strSQL = strSQL & " And ( " & vbCrLf
                Dim strAcmPassFlag As String = ""
                If parAcmPassFlag > -1 Then
                    ' strAcmPassFlag is empty before the first condition, so Or is inserted only
                    ' between two conditions.
                    If Not strAcmPassFlag = Nothing Then strAcmPassFlag = strAcmPassFlag & " Or "
                    strAcmPassFlag = strAcmPassFlag & " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
                End If
                If Not parAcmReadyFlag = Nothing Then
                    If Not strAcmPassFlag = Nothing Then strAcmPassFlag = strAcmPassFlag & " Or "
                    strAcmPassFlag = strAcmPassFlag & " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag & "'" & vbCrLf
                End If
                strSQL = strSQL & strAcmPassFlag & "  ) " & vbCrLf
            End If
            'BaseAcmKidNum 有傳入時以其判斷
            If Not parBaseAcmKidNum Is Nothing Then
                ' parBaseAcmKidNum is tested with Is Nothing, which, unlike = Nothing, tells an
                ' empty string apart from Nothing. An empty value removes the kid-number filter
                ' from X entirely. A non-empty value replaces parAcmKidNum. Only Nothing lets
                ' parAcmKidNum apply.
                If parBaseAcmKidNum <> "" Then
                    strSQL = strSQL & " And Z.acmKidNum ='" & parBaseAcmKidNum & "'" & vbCrLf
                End If
            Else
                If Not parAcmKidNum = Nothing Then
                    strSQL = strSQL & " And Z.acmKidNum ='" & parAcmKidNum & "'" & vbCrLf
                End If
            End If
            ' Grouping by year as well as key keeps each X row within parAcmYear, matching the
            ' year test in the join below.
            strSQL = strSQL & "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf
            strSQL = strSQL & "          ) X On    " & vbCrLf
            ' X joins back on the same effective word number and year, so every main record in a
            ' group matches that group's single X row.
            strSQL = strSQL & "                      X.acmWordNum = IsNull(IsNull(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')),  M.acmWordNum)  " & vbCrLf
            strSQL = strSQL & "            AND X.acmyear = M.acmYear      " & vbCrLf
        End If

        ' The M1/V1 chain is joined for two-character values above 1 other than 30 and 31: 2, 3,
        ' 11, 12, 32, 33, 41 and 42. It is a LEFT JOIN, so visa rows without an actVisa1 row keep
        ' null M1 and V1 columns, which the IsNull fallbacks depend on.
        If Val(Left(parVisaStageFlag, 2)) > 1 AndAlso Not Val(Left(parVisaStageFlag, 2)) = 30 AndAlso Not Val(Left(parVisaStageFlag, 2)) = 31 Then
            strSQL = strSQL & " Left Join  " & vbCrLf
            ' Inside the parentheses, actMain1 and actVisa1 are inner-joined. An actVisa1 row
            ' reaches its actMain1 row through acmNoPrv when set, else acmNo, together with
            ' acmNo1. Only actMain1 rows of parAcmYear count.
            strSQL = strSQL & "         " & vbTab & "(actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & parAcmYear & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf
            strSQL = strSQL & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf
        End If


        ' VB evaluates And before Or, so this reads (above 2 and below 30) or above 32. Stages 3,
        ' 11, 12, 33, 41 and 42 get the M2/V2 chain; 2 and 32 do not.
        If Val(Left(parVisaStageFlag, 2)) > 2 And Val(Left(parVisaStageFlag, 2)) < 30 Or Val(Left(parVisaStageFlag, 2)) > 32 Then

            strSQL = strSQL & " Left Join  " & vbCrLf
            ' actVisa2 rows pair with actMain2 rows the same way, through acmNoPrv or acmNo
            ' together with acmNo1 and acmNo2.
            strSQL = strSQL & "         " & vbTab & "(actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & parAcmYear & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf
            strSQL = strSQL & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf
            ' V2 attaches to V1 when one exists. Otherwise it attaches to V, with acmNo1 and
            ' acvNo1 taken as 0, so second-level rows hanging directly off a visa row still match.
            ' This text uses V1, so it must follow the M1/V1 join.
            strSQL = strSQL & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf
            strSQL = strSQL & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf

        End If

        '請款,金額
        If (Val(Left(parVisaStageFlag, 2)) >= 11 And Val(Left(parVisaStageFlag, 2)) < 20) OrElse (Val(Left(parVisaStageFlag, 2)) >= 41 And Val(Left(parVisaStageFlag, 2)) < 50) Then
            ' actPayVisa PV is inner-joined to actPay P on year, main number (acmNoPrv or acmNo),
            ' pay year and pay number. PV attaches to the deepest visa level present, V2, then V1,
            ' then V, with missing sub-numbers read as 0. Its ON text uses V1 and V2, which every
            ' stage reaching here has already joined.
            strSQL = strSQL & "   Left Join  " & vbCrLf
            strSQL = strSQL & "              (actPayVisa PV Join  actPay P ON PV.acmYear=" & parAcmYear & " And  P.acmYear=" & parAcmYear & " And PV.acmYear = P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo   " & vbCrLf
            strSQL = strSQL & "                                                              AND   PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )   " & vbCrLf
            strSQL = strSQL & "                  On PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear ) And PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
            strSQL = strSQL & "                 And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
            strSQL = strSQL & "                  And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)  And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & vbCrLf
            strSQL = strSQL & "                  And PV.acmNo2=IsNull(V2.acmNo2, 0)  And PV.acvNo2=IsNull(V2.acvNo2, 0)   " & vbCrLf
        End If

        ' PV1 and P1 are paired like PV and P and attached to PV on all six visa keys, so they
        ' appear only where a PV row matched. PV1 is joined for stages 12 to 19 and 42 to 49.
        If (Val(Left(parVisaStageFlag, 2)) >= 12 And Val(Left(parVisaStageFlag, 2)) < 20) OrElse (Val(Left(parVisaStageFlag, 2)) >= 42 And Val(Left(parVisaStageFlag, 2)) < 50) Then
            strSQL = strSQL & "   Left Join  " & vbCrLf
            ' Both payment pairs restrict the payment rows to parAcmYear inside their own ON
            ' clause.
            strSQL = strSQL & "              (actPayVisa1 PV1 Join  actPay1 P1 ON PV1.acmYear=" & parAcmYear & " And  P1.acmYear=" & parAcmYear & " And PV1.acmYear = P1.acmYear AND IsNull(PV1.acmNoPrv, PV1.acmNo) = P1.acmNo   " & vbCrLf
            strSQL = strSQL & "                                                              AND   PV1.acpPayYear = P1.acpPayYear AND PV1.acpPayNo = P1.acpPayNo )   " & vbCrLf
            strSQL = strSQL & "                  On PV1.acmYear=PV.acmYear  And PV1.acmNo=PV.acmNo  " & vbCrLf
            strSQL = strSQL & "                 And PV1.acvNo=PV.acvNo " & vbCrLf
            strSQL = strSQL & "                  And PV1.acmNo1=PV.acmNo1  And PV1.acvNo1=PV.acvNo1  " & vbCrLf
            strSQL = strSQL & "                  And PV1.acmNo2=PV.acmNo2  And PV1.acvNo2=PV.acvNo2   " & vbCrLf

        End If


        '真正生單中才找
        If strSQL.IndexOf("MA.") > 0 AndAlso parVisaStageFlag = "1" Then _
            strSQL = strSQL & "Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo"

        ' Each lookup join below is added only if its alias followed by a dot already appears in
        ' the text. The test is a substring search over everything built so far, caller select
        ' text included. These blocks therefore run after the column list and chain joins, and
        ' before the WHERE clause is appended.
        If strSQL.IndexOf("WD.") > 0 Then
            strSQL = strSQL & " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            ' For stages 0, 1, 30 and 31, the work-unit department is read from M, overridden by
            ' MA's assigned unit when MA appears in the text. For other stages, M1's work unit is
            ' preferred.
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                If strSQL.IndexOf("MA.") > 0 Then _
                    strSQL = strSQL & " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf Else _
                    strSQL = strSQL & " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("BD.") > 0 Then
            strSQL = strSQL & " LEFT OUTER JOIN codDepartName BD ON " & vbCrLf
            ' The budget department uses the same chain as each stage's acmBgtUnitNo column: M
            ' only for stages 0, 1, 30 and 31, and M1 before M otherwise.
            If Val(Left(parVisaStageFlag, 2)) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode " & vbCrLf
            End If
        End If

        'BDV: 執行機關
        If strSQL.IndexOf("BDV.") > 0 Then
            ' BDV names the visa row's budget department code. Stages 0, 1, 30 and 31 use V's own
            ' code; other stages use V1's code first, then V's.
            strSQL = strSQL & " LEFT OUTER JOIN codDepartName BDV ON " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & "  V.acvBgtDepCode  = BDV.dptCode " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(V1.acvBgtDepCode, V.acvBgtDepCode)  = BDV.dptCode " & vbCrLf
            End If
        End If
        ' The outlay lookup picks the deepest visa level the stage joins and matches both the code
        ' and the outlay year against O.codCodeVer.
        If strSQL.IndexOf("O.") > 0 Then  ' O: 經費來源
            strSQL = strSQL & " Left Join codOutlayCode O On " & vbCrLf
            Select Case Left(parVisaStageFlag, 2)
                Case "0", "1", "30", "31"
                    ' For these stages a missing code becomes '' and a missing year becomes 0, so
                    ' rows without a code compare those values against the lookup table instead of
                    ' null.
                    strSQL = strSQL & "          IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
                Case "2", "32"
                    strSQL = strSQL & "          IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                Case "3", "33"
                    strSQL = strSQL & "           IsNull( IsNull(V2.acvOutlayCode, V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( IsNull(V2.acvOutlayYear, V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                Case "11", "41"
                    strSQL = strSQL & "           IsNull( IsNull(IsNull(PV.acvOutlayCode, V2.acvOutlayCode), V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( IsNull(IsNull(PV.acvOutlayYear, V2.acvOutlayYear), V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                ' For stages 12 and 42 the code falls back PV1, PV, V2, V1, V, while the year
                ' chain starts at PV.
                Case "12", "42"
                    strSQL = strSQL & "           IsNull( IsNull(IsNull(IsNull(PV1.acvOutlaycode, PV.acvOutlayCode), V2.acvOutlayCode), V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( IsNull(IsNull(PV.acvOutlayYear, V2.acvOutlayYear), V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End Select
        End If
        ' The plan lookup is keyed by plan code and outlay year against PN.codCodeVer. It uses V
        ' alone for stages 0, 1, 30 and 31, and V1 then V for the rest.
        If strSQL.IndexOf("PN.") > 0 Then
            strSQL = strSQL & " Left Join codPlanCode PN On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & "          IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                strSQL = strSQL & "          IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf & " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If
        End If
        ' The budget-origin lookup reads V's source code for stages 0, 1, 30 and 31 (missing read
        ' as ''), and V1's then V's otherwise.
        If strSQL.IndexOf("BO.") > 0 Then
            strSQL = strSQL & " Left Join codBgtOrigin BO On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If
        ' The account-kind lookup follows the same rule: V alone (missing read as '') for stages
        ' 0, 1, 30 and 31, V1 then V otherwise.
        If strSQL.IndexOf("K.") > 0 Then
            strSQL = strSQL & " Left Join codAccKindName K On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If

        ' The business lookup matches both business code and outlay year against BZ.codCodeVer, so
        ' the same code in a different year gives a different name.
        If strSQL.IndexOf("BZ.") > 0 Then
            strSQL = strSQL & " Left Join codBizName BZ On " & vbCrLf

            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If


        '計畫分類
        If strSQL.IndexOf("PC.") > 0 Then
            ' The plan-category lookup reads V's category for stages 0, 1, 30 and 31, and V1's
            ' then V's for the rest.
            strSQL = strSQL & " Left Join codPlanCategory PC On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & " PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
            Else
                strSQL = strSQL & " IsNull(V1.acvPlanCateCode, V.acvPlanCateCode) = PC.plnCateCode " & vbCrLf
            End If

        End If

        ' The cost-kind lookup reads V's cost kind for stages 0, 1, 30 and 31, and V1's then V's
        ' for the rest.
        If strSQL.IndexOf("CK.") > 0 Then
            strSQL = strSQL & " Left Join codCostKind CK On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(Left(parVisaStageFlag, 2)) = 30 OrElse Val(Left(parVisaStageFlag, 2)) = 31 Then
                strSQL = strSQL & " CK.cskCode= V.acvCostKind " & vbCrLf
            Else
                strSQL = strSQL & " CK.cskCode= IsNull(V1.acvCostKind, V.acvCostKind) " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("VK.") > 0 Then
            strSQL = strSQL & " Left Join codVisaKind VK On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL = strSQL & " M.acmVisaKindCode=VK.vskCode "  '這時候會為空值，所以只判斷生案主檔，生單中與待傳票中畫面不會顯示
            End If
        End If

        If strSQL.IndexOf("PM.") > 0 Then
            strSQL = strSQL & " Left Join codProdMethod PM On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL = strSQL & " M.acmProdMethodCode=PM.pcmCode " '這時候會為空值，所以只判斷生案主檔，生單中與待傳票中畫面不會顯示
            End If
        End If
        If strSQL.IndexOf("BI.") > 0 Then
            strSQL = strSQL & " Left Join codBaseItems BI On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL = strSQL & " M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode " '這時候會為空值，所以只判斷生案主檔，生單中與待傳票中畫面不會顯示
            End If
        End If
        ' The audit-name lookup matches the inspect code at the deepest visa level of stages 31,
        ' 32 and 33: V, V1 then V, or V2 then V1 then V.
        If strSQL.IndexOf("AN.") > 0 Then
            strSQL = strSQL & " Left Join codLocalAuditName AN On " & vbCrLf
            Select Case Left(parVisaStageFlag, 2)
                Case "31"
                    strSQL = strSQL & " AN.laCode=V.inspect "
                Case "32"
                    strSQL = strSQL & " AN.laCode=IsNull(V1.inspect, V.inspect) "
                Case "33"
                    strSQL = strSQL & " AN.laCode=IsNull(V2.inspect, IsNull(V1.inspect, V.inspect)) "
            End Select
        End If

        ' WHERE 1 = 1 lets every filter below, and parWhereTxt, begin with And no matter which
        ' filters are present.
        strSQL = strSQL & "   WHERE 1 = 1  "
        ' This matches the full flag string again. Stage 30's exact acmNo tests and the
        ' word-number test for flags numbered 31 and up are repeated here, so they also apply when
        ' the TrlOS/Other LEFT JOIN form did not receive them in its ON clause. The
        ' parAcmNoPrv/parAcmNo word-group widening is not repeated.
        Select Case parVisaStageFlag
            Case "30"
                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & "   And V.acmNo=" & parAcmNoPrv & vbCrLf
                End If
                If parAcmNo > -1 Then
                    strSQL = strSQL & "   And V.acmNo=" & parAcmNo & vbCrLf
                End If
            Case Is >= 31
                If Not parAcmWordNum = Nothing Then
                    strSQL = strSQL & " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & parAcmWordNum & "' )" & vbCrLf
                End If
        End Select
        ' The remaining filters are chosen by the first two characters of the flag. Flags whose
        ' two characters match no case add nothing here.
        Select Case Left(parVisaStageFlag, 2)
            ' Stages 0 and 1 filter on M directly. The year test is repeated here because the FROM
            ' year check sits in the ON clause.
            Case "0", "1"
                strSQL = strSQL & " And   M.acmYear =" & parAcmYear

                ' This is the same Or group of pass and ready flags used inside X, now applied to
                ' the outer row.
                If parAcmPassFlag > -1 OrElse Not parAcmReadyFlag = Nothing Then
                    strSQL = strSQL & " And ( " & vbCrLf
                    Dim strAcmPassFlag As String = ""
                    If parAcmPassFlag > -1 Then
                        If Not strAcmPassFlag = Nothing Then strAcmPassFlag = strAcmPassFlag & " Or "
                        strAcmPassFlag = strAcmPassFlag & " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
                    End If
                    If Not parAcmReadyFlag = Nothing Then
                        If Not strAcmPassFlag = Nothing Then strAcmPassFlag = strAcmPassFlag & " Or "
                        strAcmPassFlag = strAcmPassFlag & " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag & "'" & vbCrLf
                    End If
                    strSQL = strSQL & strAcmPassFlag & "  ) " & vbCrLf
                End If

                ' These are exact main-number tests. Giving both parAcmNoPrv and parAcmNo requires
                ' both to equal M.acmNo.
                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & " And  M.acmNo =" & parAcmNoPrv & vbCrLf
                End If

                If parAcmNo > -1 Then
                    strSQL = strSQL & " And  M.acmNo =" & parAcmNo & vbCrLf
                End If
                If Not parAcmKidNum = Nothing Then
                    strSQL = strSQL & " And M.acmKidNum='" & parAcmKidNum & "'" & vbCrLf
                End If
                ' A positive month gives an exact test, and parSMonth and parEMonth bound an
                ' inclusive range. Each value left at 0 is skipped. Example: 3 and 6 keep months 3
                ' through 6.
                If parAcmMonth > 0 Then
                    strSQL = strSQL & " And  M.acmMonth  = " & parAcmMonth & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL = strSQL & " And M.acmMonth >= " & parSMonth
                End If
                If parEMonth > 0 Then
                    strSQL = strSQL & " And  M.acmMonth <= " & parEMonth
                End If
                '真正生單中才找
                If parVisaStageFlag = "1" Then
                    ' For the exact flag "1", the work-unit test uses MA's assigned unit first, as
                    ' the displayed acmWorkUnitNo does. It names MA, which is joined only when
                    ' "MA." was already in the text before the joins were added.
                    If Not parWorkUnitNo = Nothing Then
                        strSQL = strSQL & " And  IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                Else
                    If Not parWorkUnitNo = Nothing Then
                        strSQL = strSQL & " And  M.acmWorkUnitNo  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                End If
                If Not parBgtUnitNo = Nothing Then
                    strSQL = strSQL & " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' Stage 0 compares the main record's own word number. Stage 1 compares X's
                ' effective word number, so a search by top or source number returns every record
                ' grouped under it.
                If parVisaStageFlag = "0" Then
                    If Not parAcmWordNum = Nothing Then
                        strSQL = strSQL & "  And M.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                Else
                    If Not parAcmWordNum = Nothing Then
                        strSQL = strSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                End If
                ' Memo and money each match either the visa row or the main record.
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V.acvMemo,'')='" & parAcvMemo & "'  Or IsNull(M.acmMemo, '')='" & parAcvMemo & "' )  "   '來源摘要也要比對
                End If
                ' parAcvMoney is a Double whose Nothing value is 0, so an amount of exactly zero
                ' is never filtered on. Any other value is spliced in as a number.
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V.acvMoney,'')=" & parAcvMoney & "  Or IsNull(M.acmMoney, 0)=" & parAcvMoney & " )  " '來源金額也要比對
                End If

            ' Stage 2 filters resolve M1 before M for year, number, kid number, month, work unit,
            ' memo and money.
            Case "2"
                ' NULLIF turns an empty M1 pass flag into null, so M's flag is tested instead, and
                ' CDbl converts the flag string for the -1 comparison. Example: M1 flag '' and M
                ' flag '2' with parAcmPassFlag '2' keep the row.
                If CDbl(parAcmPassFlag) > -1 Then strSQL = strSQL & "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
                strSQL = strSQL & " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf


                ' The main-number tests use M1's acmNo and fall back to M's when there is no M1
                ' row.
                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNoPrv & vbCrLf
                End If

                If parAcmNo > -1 Then
                    strSQL = strSQL & " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                End If
                If Not parAcmKidNum = Nothing Then
                    strSQL = strSQL & " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL = strSQL & " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If

                If Not parAcmWordNum = Nothing Then
                    strSQL = strSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL = strSQL & " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If
                If parEMonth > 0 Then '比對原案(薪資在生單中, 可能改變月份)
                    strSQL = strSQL & " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If Not parWorkUnitNo = Nothing Then
                    strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If Not parBgtUnitNo = Nothing Then  '比對原案(薪資在生單中, 可能改變執行機關)
                    ' The budget-unit test checks the visa rows' budget department code first (V1,
                    ' then V), and only then the M1 and M unit chain. A row whose visa carries a
                    ' department code is matched on that code.
                    strSQL = strSQL & " And IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' M1.acmNo1 is compared directly, so rows with no M1 match are dropped whenever
                ' parAcmNo1 is given, including 0.
                If parAcmNo1 > -1 Then
                    strSQL = strSQL & " And M1.acmNo1 = " & parAcmNo1 & vbCrLf
                End If
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V1.acvMemo, IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V1.acvMoney, IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  " '來源金額也要比對
                End If
            Case "3"

                ' Stage 3 applies the same NULLIF pass-flag rule as stage 2, checking M1 and then
                ' M and ignoring M2.
                If CDbl(parAcmPassFlag) > -1 Then strSQL = strSQL & "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf

                strSQL = strSQL & " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf

                ' The main-number tests fall back to X.acmNo, the group's smallest number, rather
                ' than M.acmNo. Without an M1 row, a group is found only by its first number.
                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & " And IsNull(M1.acmNo, X.acmNo)=" & parAcmNoPrv & vbCrLf
                End If
                If parAcmNo > -1 Then
                    strSQL = strSQL & " And IsNull(M1.acmNo, X.acmNo)=" & parAcmNo & vbCrLf
                End If

                If Not parAcmKidNum = Nothing Then
                    strSQL = strSQL & " And M.acmKidNum='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL = strSQL & " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If
                If Not parAcmWordNum = Nothing Then
                    strSQL = strSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL = strSQL & " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If
                If parEMonth > 0 Then '比對原案(薪資在生單中, 可能改變月份)
                    strSQL = strSQL & " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If Not parWorkUnitNo = Nothing Then
                    strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If Not parBgtUnitNo = Nothing Then
                    strSQL = strSQL & " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & parBgtUnitNo & "'" & vbCrLf  '比對原案(薪資在生單中, 可能改變執行機關)
                End If
                ' M1's acmNo1 is read as 0 when missing, so parAcmNo1 = 0 selects rows with no M1
                ' match, unlike stage 2.
                If parAcmNo1 > -1 Then
                    strSQL = strSQL & " And  IsNull(M1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If
                ' M2.acmNo2 is compared directly, so rows without an M2 match drop out when
                ' parAcmNo2 is given.
                If parAcmNo2 > -1 Then
                    strSQL = strSQL & " And M2.acmNo2 =" & parAcmNo2 & vbCrLf
                End If
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(IsNull(M2.acmMemo,M1.acmMemo), IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V2.acvMoney, IsNull(V1.acvMoney, IsNull(V.acvMoney,0)) )=" & parAcvMoney & "  Or IsNull(IsNull(M2.acmMoney, M1.acmMoney), IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  " '來源金額也要比對
                End If

            ' In stage 11, year, main number and month test M2, then M1, then M. Kid number and
            ' units stop at M1.
            Case "11"

                ' The pass flag is read from M2 when not null, then M1 when neither null nor
                ' empty, then M.
                If CDbl(parAcmPassFlag) > -1 Then strSQL = strSQL & "   And (ISNULL(IsNull( M2.acmPassFlag,  NULLIF (M1.acmPassFlag, '') )     , M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf

                strSQL = strSQL & " And IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear)=" & parAcmYear & vbCrLf

                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & " And IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo)=" & parAcmNoPrv & vbCrLf
                End If
                If parAcmNo > -1 Then
                    strSQL = strSQL & " And IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo)=" & parAcmNo & vbCrLf
                End If

                If Not parAcmKidNum = Nothing Then
                    strSQL = strSQL & " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL = strSQL & " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth) = " & parAcmMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If
                If Not parAcmWordNum = Nothing Then
                    strSQL = strSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL = strSQL & " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth)  >= " & parSMonth & vbCrLf  '比對原案(薪資在生單中, 可能改變月份)
                End If
                If parEMonth > 0 Then
                    strSQL = strSQL & " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth)  <= " & parEMonth & vbCrLf
                End If
                If Not parWorkUnitNo = Nothing Then  '比對原案(薪資在生單中, 可能改變執行機關)
                    strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If Not parBgtUnitNo = Nothing Then
                    strSQL = strSQL & " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' This test uses V1's acmNo1 rather than M1's. A visa row without an actVisa1 row
                ' is dropped when parAcmNo1 is given.
                If parAcmNo1 > -1 Then
                    strSQL = strSQL & " And V1.acmNo1 = " & parAcmNo1 & vbCrLf
                End If
                '來源摘要 與來源金額

                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(IsNull(V2.acvMoney, V1.acvMoney), IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  " '來源金額也要比對
                End If

            ' Stage 31 filters on V's account fields. Plan, outlay and business codes may carry
            ' their outlay year as "year:code". Without a colon, the year is parOulYear when
            ' positive, else parAcmYear. Example: "112:A01" tests year 112 and code "A01". "A01"
            ' with parOulYear 0 and parAcmYear 113 tests year 113.
            Case "31"

                Dim strOulYear As String
                Dim strOutCode As String
                Dim IntOulYear As Integer = 0

                If Not parPlanCode = Nothing Then
                    '新帳號
                    If parPlanCode.IndexOf(":") > 0 Then
                        ' The text before the colon is assigned to an Integer, so it must be
                        ' numeric. A colon in the first position fails the > 0 test, and the whole
                        ' value, colon included, is used as the code. Only the first two split
                        ' parts are read.
                        IntOulYear = parPlanCode.Split(":")(0)
                        strOutCode = parPlanCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOutCode = parPlanCode
                    End If
                    ' The plan, outlay and business filters each add their own outlay-year test,
                    ' and all of them apply together. Two codes carrying different years therefore
                    ' return no rows.
                    strSQL = strSQL & " And V.acvOutlayYear =" & IntOulYear & " And V.acvPlanCode = '" & strOutCode & "'"
                End If

                If Not parOulCode = Nothing Then
                    '新帳號
                    If parOulCode.IndexOf(":") > 0 Then
                        ' strOulYear receives the code after the colon, not a year.
                        IntOulYear = parOulCode.Split(":")(0)
                        strOulYear = parOulCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOulYear = parOulCode
                    End If

                    strSQL = strSQL & " And V.acvOutlayYear=" & IntOulYear & " And V.acvOutlayCode ='" & strOulYear & "'"
                End If

                If Not parBgtSourceCode = Nothing Then
                    strSQL = strSQL & " And  V.acvBgtSourceCode='" & parBgtSourceCode & "'"
                End If
                If Not parAcvBizCode = Nothing Then
                    Dim BizCode As String

                    '由程式計算年度
                    If parAcvBizCode.IndexOf(":") > 0 Then
                        IntOulYear = parAcvBizCode.Split(":")(0)
                        BizCode = parAcvBizCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        BizCode = parAcvBizCode
                    End If
                    strSQL = strSQL & " And V.acvOutlayYear=" & IntOulYear & " And V.acvBizCode ='" & BizCode & "'"
                End If

                ' The account kind is compared on V only, as an exact string.
                If Not parAccKindCode = Nothing Then
                    strSQL = strSQL & " And V.acvAccKind='" & parAccKindCode & "'"
                End If
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V.acvMemo,'')='" & parAcvMemo & "'  Or IsNull(M.acmMemo, '')='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V.acvMoney,'')=" & parAcvMoney & "  Or IsNull(M.acmMoney, 0)=" & parAcvMoney & " )  " '來源金額也要比對
                End If
            ' Stage 32 resolves V1 before V for every account field and uses the same "year:code"
            ' handling as stage 31.
            Case "32", "32-3"

                Dim strOulYear As String
                Dim strOutCode As String
                Dim IntOulYear As Integer = 0

                If Not parPlanCode = Nothing Then
                    '由程式計算年度
                    '新帳號
                    If parPlanCode.IndexOf(":") > 0 Then
                        IntOulYear = parPlanCode.Split(":")(0)
                        strOutCode = parPlanCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOutCode = parPlanCode
                    End If

                    strSQL = strSQL & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)  =" & IntOulYear & " And IsNull(V1.acvPlanCode, V.acvPlanCode) = '" & strOutCode & "'"
                End If
                If Not parOulCode = Nothing Then
                    '新帳號
                    If parOulCode.IndexOf(":") > 0 Then
                        IntOulYear = parOulCode.Split(":")(0)
                        strOulYear = parOulCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOulYear = parOulCode
                    End If

                    strSQL = strSQL & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) =" & IntOulYear & " And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  ='" & strOulYear & "'"
                End If
                If Not parBgtSourceCode = Nothing Then
                    strSQL = strSQL & " And  IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) ='" & parBgtSourceCode & "'"
                End If
                If Not parAcvBizCode = Nothing Then
                    Dim BizCode As String
                    '由程式計算年度

                    If parAcvBizCode.IndexOf(":") > 0 Then
                        IntOulYear = parAcvBizCode.Split(":")(0)
                        BizCode = parAcvBizCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        BizCode = parAcvBizCode
                    End If

                    strSQL = strSQL & " And  IsNull(V1.acvOutlayYear, V.acvOutlayYear)=" & IntOulYear & " And IsNull(V1.acvBizCode, V.acvBizCode) ='" & BizCode & "'"
                End If
                If Not parAccKindCode = Nothing Then
                    '分類帳號
                    strSQL = strSQL & " And IsNull(V1.acvAccKind,V.acvAccKind)='" & parAccKindCode & "'"
                End If
                ' For "32-3", a missing V1 is read as 0 in the acmNo1 test, so parAcmNo1 = 0
                ' matches visa rows without an actVisa1 row. For "32", V1.acmNo1 is compared
                ' directly and such rows are dropped.
                If (parVisaStageFlag) = "32-3" Then
                    If parAcmNo1 > -1 Then
                        strSQL = strSQL & " And IsNull(V1.acmNo1,0) =" & parAcmNo1
                    End If
                Else
                    If parAcmNo1 > -1 Then
                        strSQL = strSQL & " And V1.acmNo1 =" & parAcmNo1
                    End If
                End If
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V1.acvMemo, IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V1.acvMoney, IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  " '來源金額也要比對
                End If

                ' Both main-number filters compare the back-reference chain V1.acmNoPrv,
                ' V.acmNoPrv, V.acmNo, so they match the main record a visa row points back to.
                If parAcmNo > -1 Then
                    strSQL = strSQL & " And IsNull(V1.acmNoPrv, IsNull(V.acmNoPrv, V.acmNo)) =" & parAcmNo
                End If
                If parAcmNoPrv > -1 Then
                    strSQL = strSQL & " And IsNull(V1.acmNoPrv, IsNull(V.acmNoPrv, V.acmNo)) =" & parAcmNoPrv

                End If

            ' Stage 33 resolves V2, V1, V for outlay year, plan, outlay, source and business
            ' codes. The account kind stops at V1.
            Case "33"

                Dim strOulYear As String
                Dim strOutCode As String
                Dim IntOulYear As Integer = 0

                If Not parPlanCode = Nothing Then
                    '由程式計算年度
                    '新帳號
                    If parPlanCode.IndexOf(":") > 0 Then
                        IntOulYear = parPlanCode.Split(":")(0)
                        strOutCode = parPlanCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOutCode = parPlanCode
                    End If
                    strSQL = strSQL & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)  =" & IntOulYear & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) = '" & strOutCode & "'"
                End If

                If Not parOulCode = Nothing Then
                    '由程式計算年度
                    '新帳號
                    If parOulCode.IndexOf(":") > 0 Then
                        IntOulYear = parOulCode.Split(":")(0)
                        strOulYear = parOulCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        strOulYear = parOulCode
                    End If
                    strSQL = strSQL & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) =" & IntOulYear & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode)  ='" & strOulYear & "'"
                End If
                If Not parBgtSourceCode = Nothing Then

                    strSQL = strSQL & " And  IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) ='" & parBgtSourceCode & "'"
                End If
                If Not parAcvBizCode = Nothing Then
                    Dim BizCode As String
                    '由程式計算年度
                    '新帳號
                    If parAcvBizCode.IndexOf(":") > 0 Then
                        IntOulYear = parAcvBizCode.Split(":")(0)
                        BizCode = parAcvBizCode.Split(":")(1)
                    Else
                        If parOulYear > 0 Then
                            IntOulYear = parOulYear
                        Else
                            IntOulYear = parAcmYear
                        End If
                        BizCode = parAcvBizCode
                    End If
                    strSQL = strSQL & " And  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=" & IntOulYear & " And IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) ='" & BizCode & "'"
                End If
                '分類帳號
                If Not parAccKindCode = Nothing Then
                    strSQL = strSQL & " And IsNull(V1.acvAccKind,V.acvAccKind)='" & parAccKindCode & "'"
                End If
                ' When acmNo1 is missing at both V2 and V1 it is read as 0. acmNo2 is compared
                ' directly on V2.
                If parAcmNo1 > -1 Then
                    strSQL = strSQL & " And IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)=" & parAcmNo1
                End If
                If parAcmNo2 > -1 Then
                    strSQL = strSQL & " And V2.acmNo2=" & parAcmNo2
                End If
                If Not parAcvMemo = Nothing Then
                    strSQL = strSQL & " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(IsNull(M2.acmMemo,M1.acmMemo), IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  " '來源摘要也要比對
                End If
                If Not parAcvMoney = Nothing Then
                    strSQL = strSQL & " And ( IsNull(V2.acvMoney, IsNull(V1.acvMoney, IsNull(V.acvMoney,0)) )=" & parAcvMoney & "  Or IsNull(IsNull(M2.acmMoney, M1.acmMoney), IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  " '來源金額也要比對
                End If
        End Select

        ' parWhereTxt is appended verbatim after every generated condition. It needs its own
        ' leading And or Or, and it may use any alias the stage has joined.
        If Not parWhereTxt = Nothing Then
            strSQL = strSQL & parWhereTxt & vbCrLf
        End If

        ' ORDER BY is always emitted. parOrderTxt replaces the whole key list and must not repeat
        ' the keywords.
        strSQL = strSQL & " Order by "
        If Not parOrderTxt = Nothing Then
            strSQL = strSQL & parOrderTxt
        Else

            'SQL文
            Select Case Left(parVisaStageFlag, 2)
                ' Stage 0 sorts by year ascending, then word number and main number descending, so
                ' the latest numbers come first within a year.
                Case "0"
                    strSQL = strSQL & " M.acmYear, M.acmWordNum Desc, M.acmNo Desc "

                Case "1"   '生單中
                    ' Stage 1 sorts by X's effective word number and the group's smallest acmNo.
                    strSQL = strSQL & " M.acmYear, X.acmWordNum Desc, X.acmNo "
                Case "2"
                    ' Stages 2, 3 and 11 sort sub-records of one main number by acmNo1 descending,
                    ' so rows without M1 (read as 0) come last.
                    strSQL = strSQL & " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo),  IsNull(M1.acmNo1, 0)  Desc "
                Case "3"
                    strSQL = strSQL & " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo),  IsNull(M1.acmNo1, 0)  Desc "

                Case "11"
                    strSQL = strSQL & " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo),  IsNull(M1.acmNo1, 0)  Desc "

                Case "12"
                    ' Stage 12 also sorts by M2 and P, which its flag joins through the M2/V2
                    ' chain and the payment join.
                    strSQL = strSQL & " M.acmYear, X.acmWordNum Desc, X.acmNo, M1.acmNo1, M2.acmNo2, P.acpPayNo  Desc "

                Case "30"
                    strSQL = strSQL & " V.acmNo, V.acvNo "

                Case "31"
                    strSQL = strSQL & " V.acmNo, V.acvNo "

                Case "32"
                    strSQL = strSQL & " IsNull(V1.acmNo, V.acmNo), IsNull(V1.acvNo, V.acvNo) "

                Case "33"
                    ' Stages 33 and 41 sort by the full visa key down to acvNo2, with missing
                    ' levels read as 0, so rows without deeper levels come first within a visa.
                    strSQL = strSQL & " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) , IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0),  IsNull(V2.acvNo2,0) "
                Case "41"
                    strSQL = strSQL & " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) , IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0),  IsNull(V2.acvNo2,0) "

                Case "42"  '後面有PV, P (PV.acpPayNo)
                    strSQL = strSQL & " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) , IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0),  IsNull(V2.acvNo2,0),  IsNull(PV.acpPayNo,0) "

                ' Any other two-character value sorts by the first column of the select list,
                ' because SQL Server reads a bare integer in ORDER BY as a column position.
                Case Else
                    strSQL = strSQL & " 1 "

            End Select
        End If
        Return strSQL
    End Function
End Class
