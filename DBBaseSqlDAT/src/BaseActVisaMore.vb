Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

''' <summary>
''' Builds and runs one large dynamic query over actMain and actVisaMore and their deeper pairs,
''' actMain1/actVisa1More and actMain2/actVisa2More. GetAllVisaMoreSql puts together the SELECT,
''' FROM, JOIN, WHERE and ORDER BY text for one stage chosen by parVisaStageFlag. The parameterised
''' GetAllVisaMoreDT hands that text and a connection to GetDbTable. The class keeps no shared
''' state, and each call to GetAllVisaMoreSql builds a fresh string.
''' </summary>
Public Class BaseActVisaMore
    ''取得全动态查询全部内容
    Public Shared Function GetAllVisaMoreDT() As DataTable
        Dim dtTmp As DataTable
        Return dtTmp
    End Function

    ''' <summary>
    ''' Doubles every single quote so that a value placed between quotes in the SQL text stays one
    ''' literal; for example a'b becomes a''b. Nothing comes back as Nothing, so later "&lt;&gt;
    ''' Nothing" tests still treat the argument as not given. An empty string comes back empty, and
    ''' those tests treat it as not given too.
    ''' </summary>
    Private Shared Function SqlText(ByVal parText As String) As String
        If parText Is Nothing Then Return Nothing
        Return parText.Replace("'", "''")
    End Function

    ''' <summary>
    ''' 取得全动态查询全部内容
    ''' </summary>
    Public Shared Function GetAllVisaMoreSql(ByVal parAcmYear As Int32 _
                                    , Optional ByVal parAcmNoPrv As Int32 = -1 _
                                    , Optional ByVal parAcmNo As Int32 = -1 _
                                    , Optional ByVal parAcmNo1 As Int32 = -1 _
                                    , Optional ByVal parAcmNo2 As Int32 = -1 _
                                    , Optional ByVal parAcpPayYear As Int32 = -1 _
                                    , Optional ByVal parAcpPayNo As Int32 = -1 _
                                    , Optional ByVal parAcpPayNo1 As Int32 = -1 _
                                    , Optional ByVal parAcmKidNum As String = Nothing _
                                    , Optional ByVal parAcmMonth As Int32 = 0 _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcmPassFlag As String = "-1" _
                                    , Optional ByVal parSMonth As Int32 = 0 _
                                    , Optional ByVal parEMonth As Int32 = 0 _
                                    , Optional ByVal parMarkUnitNo As String = Nothing _
                                    , Optional ByVal parWorkUnitNo As String = Nothing _
                                    , Optional ByVal parBgtUnitNo As String = Nothing _
                                    , Optional ByVal parOulYear As Int32 = 0 _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parBgtSourceCode As String = Nothing _
                                    , Optional ByVal parAcvBizCode As String = Nothing _
                                    , Optional ByVal parAccKindCode As String = Nothing _
                                    , Optional ByVal parAcvMemo As String = Nothing _
                                    , Optional ByVal parAcvMoney As Double = 0 _
                                    , Optional ByVal parAcvPrePayFlag As String = Nothing _
                                    , Optional ByVal parAcvBgtYear As Int32 = 0 _
                                    , Optional ByVal parAcvBgtMonth As Int32 = 0 _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByVal parVisaStageFlag As String = "0" _
                                    , Optional ByVal parBaseAcmKidNum As String = Nothing _
                                    , Optional ByVal parAcmReadyFlag As String = Nothing _
                                         ) As String
        ' Builds the text in a fixed order: column list, then actMain M joined to actVisaMore V,
        ' then the grouped X subquery, then the M1/V1, M2/V2 and payment joins the stage needs.
        ' Lookup joins come next; each is added only if the text built so far mentions its alias.
        ' WHERE and ORDER BY come last. Structural joins must come before the lookups because
        ' lookup ON clauses refer to M1, V1, V2, PV and MA. Nothing is executed here; the finished
        ' string is returned.
        Dim strSQL As String
        ' Most stage tests use only the first two characters of the flag, so "32-3" is handled as
        ' stage 32 there. A few tests compare the full flag, such as the check that tells "32-3"
        ' apart from "32" in the stage 32 filters.
        Dim strVisaStage As String = Left(parVisaStageFlag, 2)

        ' Only the text arguments that are later placed inside quoted literals are escaped.
        ' Numeric arguments are concatenated as numbers. parSelectTxt, parWhereTxt and parOrderTxt
        ' are SQL fragments appended as written, so any quotes in them belong to the caller's SQL.
        parAcmKidNum = SqlText(parAcmKidNum)
        parAcmWordNum = SqlText(parAcmWordNum)
        parAcmPassFlag = SqlText(parAcmPassFlag)
        parWorkUnitNo = SqlText(parWorkUnitNo)
        parBgtUnitNo = SqlText(parBgtUnitNo)
        parPlanCode = SqlText(parPlanCode)
        parOulCode = SqlText(parOulCode)
        parBgtSourceCode = SqlText(parBgtSourceCode)
        parAcvBizCode = SqlText(parAcvBizCode)
        parAccKindCode = SqlText(parAccKindCode)
        parAcvMemo = SqlText(parAcvMemo)
        parBaseAcmKidNum = SqlText(parBaseAcmKidNum)
        parAcmReadyFlag = SqlText(parAcmReadyFlag)

        ' A caller's column list replaces the stage's built-in list. VB compares a string with
        ' Nothing as if it were empty, so both Nothing and "" fall through to the stage list. A
        ' custom list can only use aliases that the later joins for the same stage provide. Lookup
        ' joins such as WD or PN are added only if their alias text appears in it.
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            ' Each stage has its own column list. Stages 0 and 1 read M directly; 2 and 11 prefer
            ' M1 over M; 3 prefers M2, then M1, then M; 30 to 33 list V, V1 and V2 rows with
            ' lookup names. A stage with no branch here, such as 12, 41 or 42, leaves strSQL as
            ' Nothing, so the statement would begin at FROM. Those stages need parSelectTxt.
            Select Case strVisaStage
                Case "0" '初始
                    ' Stage 0 lists actMain rows as stored, and acmBgtUnitNo falls back to
                    ' acmWorkUnitNo when null. WD and BD appear here, so their department-name
                    ' joins are appended later. No X, M1 or V1 column is used, which matches the
                    ' joins that stage 0 skips.
                    strSQL = " SELECT Distinct Top 100 Percent " _
                          & "                 M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf _
                          & "               , M.acmMonth, M.acmDay " & vbCrLf _
                          & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf _
                          & "               , M.acmMarkUnitNo, M.acmWorkUnitNo  " & vbCrLf _
                          & "               , M.acmMarkUserNo" & vbCrLf _
                          & "               , M.acmProdLevelKind" & vbCrLf _
                          & "               , M.acmProdVisaKind " & vbCrLf _
                          & "               , M.acmProdKind " & vbCrLf _
                          & "               , M.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum, M.acmSourWordNum " & vbCrLf _
                          & "               , M.acmWorkUserNo, M.acmMoney " & vbCrLf _
                          & "               , M.acmMemo, M.acmModifyUser  " & vbCrLf _
                          & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                          & "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode, M.acmPayName" & vbCrLf _
                          & "               , M.acmPassUser, M.acmPassDate, M.acmPassMoney, M.acmPassMemo  " & vbCrLf _
                          & "               , M.acmUnitPassFlag, M.acmUnitPassUser, M.acmUnitPassDate " & vbCrLf

                    ' These correlated subqueries are keyed on M's year and number. P1Counter
                    ' counts actPay1 rows; acpGroupNo and acpPayCnt read single values from actPay
                    ' for the same main key.
                    strSQL &= "  , (Select Count(*) From actPay1 PD1 Where PD1.acmYear= M.acmYear And PD1.acmNo=M.acmNo  ) As P1Counter " & vbCrLf
                    strSQL &= "  , (Select acpGroupNo From actPay PD  Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpGroupNo " & vbCrLf
                    strSQL &= "  , (Select acpPayCnt From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpPayCnt " & vbCrLf

                    ' Row counts of actMain1, actMain2 and actPay for the same main key; each is 0
                    ' when no row exists. acmBgtKind reads '0' when null.
                    strSQL &= "              , (Select Count(*) From actMain1 M1D Where M1D.acmYear=M.acmYear and M1D.acmNo=M.acmNo  ) as M1Counter " & vbCrLf _
                           & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo  ) as M2Counter " & vbCrLf _
                           & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as PCounter " & vbCrLf _
                           & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  " & vbCrLf _
                           & "              , M.acmEtcPayment, M.acmSubMemo, M.acmProdDepCode, M.acmVisaKindCode, M.acmProdMethodCode " & vbCrLf
                Case "1"
                    ' Stage 1 takes acmNo, acmWordNum and acmMoney from the grouped X row. Every M
                    ' row of a group therefore carries the group's lowest acmNo and its summed
                    ' money, next to that M row's own other columns.
                    strSQL = " SELECT Distinct Top 100 Percent " _
                         & "                 M.acmYear, X.acmNo, M.acmKidNum " & vbCrLf _
                         & "               , M.acmMonth, M.acmDay " & vbCrLf _
                         & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf _
                         & "               , M.acmMarkUnitNo, M.acmWorkUnitNo  " & vbCrLf _
                         & "               , M.acmMarkUserNo" & vbCrLf _
                         & "               , M.acmProdLevelKind" & vbCrLf _
                         & "               , M.acmProdVisaKind " & vbCrLf _
                         & "               , M.acmProdKind " & vbCrLf _
                         & "               , X.acmWordNum, M.acmWordNumSubNo " & vbCrLf _
                         & "               , M.acmWorkUserNo, X.acmMoney " & vbCrLf _
                         & "               , M.acmMemo, M.acmModifyUser  " & vbCrLf _
                         & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                         & "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode  " & vbCrLf _
                         & "              , M.acmPassMoney, M.acmPassMemo, M.acmPassDate  " & vbCrLf

                    ' These counts only take actMain2 and actPay rows whose acmNo1 is null or 0,
                    ' meaning rows not tied to any acmNo1 branch. The IsNull makes a missing
                    ' acmNo1 count as 0.
                    strSQL &= "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And IsNull(M2D.acmNo1,0)=0 ) as M2Counter " & vbCrLf
                    strSQL &= "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo And IsNull(PD.acmNo1,0)=0  ) as PCounter " & vbCrLf

                    strSQL &= "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  "

                Case "2"
                    ' Stage 2 shows M1 values when an M1/V1 match exists, otherwise the main row.
                    ' Plain IsNull columns fall back to M field by field. The Case When M1.acmNo1
                    ' is Null columns take the whole value from one side, so a null inside an
                    ' existing M1 row stays null instead of showing M's value. acmMoney prefers
                    ' M1.acmPassMoney, then M1.acmMoney, then the X total. With pass money null
                    ' and money 80 it shows 80; with no M1 row it shows the X sum.
                    strSQL = " SELECT Distinct Top 100 percent " _
                         & "                 IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf _
                         & "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf _
                         & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf _
                         & "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf _
                         & "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf _
                         & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmPassFlag Else M1.acmPassFlag End) As acmPassFlag " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmPayName Else M1.acmPayName End) As acmPayName " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End) As acmSubsidyCode  " & vbCrLf _
                         & "              , M1.acmPassMoney, M1.acmPassMemo, M1.acmPassDate, M1.acmPassUser " & vbCrLf _
                         & ", X.acmWordNum, M.acmWordNumSubNo, IsNull(M.acmTopWordNum, X.acmWordNum) As acmTopWordNum " & vbCrLf _
                         & " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf _
                         & ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf _
                         & "  , IsNull(M1.acmSubMemo, M.acmSubMemo) As acmSubMemo " & vbCrLf _
                         & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf _
                         & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf

                    ' M2Counter counts actMain2 rows of this acmNo1 whose acmAutoBidFlag is null
                    ' or '0'. When M1 is missing, comparing with its null acmNo1 matches nothing,
                    ' so the count is 0. PCounter maps a null acmNo1 to 0 on both sides, so a row
                    ' without M1 counts actPay rows that have no acmNo1. It skips rows whose
                    ' acpAutoPrePayFlag is set. The VK, PM and BI aliases here cause those lookup
                    ' joins to be appended.
                    strSQL &= "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 And IsNull(M2D.acmAutoBidFlag,'0')='0'  ) as M2Counter " & vbCrLf _
                           & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  And IsNull(PD.acpAutoPrePayFlag,'0')='0'  ) as PCounter " & vbCrLf _
                           & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo , IsNull(M1.acmPayName, M.acmPayName) As acpPayName   " & vbCrLf _
                           & "              , M1.acmEtcPayment, M1.acmAutoBidFlag, M1.acmAutoPrePayFlag, M1.acmReadyFlag " & vbCrLf _
                           & "              , IsNull(M1.acmUnitPassFlag,'0') As acmUnitPassFlag, M1.acmUnitPassDate, M1.acmUnitPassUser, M1.acmUnitPassMoney, M1.acmUnitPassMemo " & vbCrLf _
                           & "               , M1.acmVisaKindCode, VK.vskName, M1.acmProdMethodCode,  PM.pcmName, M1.acmProdDepCode, M1.acmBaseItemsKindCode , BI.baiName " & vbCrLf _
                           & "               , M.acmPayHour As acpPayHour, M.acmReturnDate As acpReturnDate, M.acmPrePayDate As acpPrePayDate " & vbCrLf _
                           & "               , M1.acmRequireDepCode, M1.acmRequireUserName, (Select dptName From codDepartName Where dptCode =M1.acmRequireDepCode) As acmRequireDepName " & vbCrLf _
                           & "               , M1.acmCateGrpFlag, M1.acmRequireDate , IsNull(M1.acmExt, M.acmExt) As acmExt, IsNull(M1.acmFimPK, M.acmFimPK) As acmFimPK ,IsNull(M1.acmFormName,'') As  acmFormName , IsNull(M1.acmAddInMisFlag,'0') As  acmAddInMisFlag, M1.BPMAccount, M1.BPMDisplayName  " & vbCrLf

                Case "3"
                    ' Stage 3 falls back M2, then M1, then M for month, day, mark date, mark unit,
                    ' mark user, pay name and memo, while work unit and money stop at M1.
                    ' acmPassFlag comes only from M2 when an M2 row exists, reading '0' if null;
                    ' without M2 it falls back through M1 and M. acmNo2 and acmNo1 read 0 when the
                    ' matching row is missing.
                    strSQL = " SELECT Distinct Top 100 percent " _
                          & "                  IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf _
                          & "              , IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth) as acmMonth, IsNull(IsNull(M2.acmDay, M1.acmDay), M.acmDay) as acmDay  " & vbCrLf _
                          & "              , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf _
                          & "              , IsNull(IsNull(M2.acmMarkDate,M1.acmMarkDate), M.acmMarkDate) as acmMarkDate, IsNull(IsNull(M2.acmMarkUnitNo, M1.acmMarkUnitNo), M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf _
                          & "              , IsNull(IsNull(M2.acmMarkUserNo,M1.acmMarkUserNo), M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                          & "              , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf _
                          & "              , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf _
                          & "              , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf _
                          & "              , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                          & "              , (Case When Not M2.acmNo2 is Null Then IsNull(M2.acmPassFlag,'0') Else   IsNull(IsNull(M2.acmPassFlag, M1.acmPassFlag), M.acmPassFlag) End ) As acmPassFlag " & vbCrLf _
                          & "              , IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf _
                          & "              , IsNull(M2.acmNo2, 0) As acmNo2 " & vbCrLf _
                          & "              , acmProdCaseNum, acmProdCaseName, acmProdCaseDate " & vbCrLf _
                          & "              , acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate  " & vbCrLf _
                          & "              , acmProdCaseKind, acmProdNumBidNo " & vbCrLf _
                          & "              , (Case When M2.acmNo2 is Null Then Case When M1.acmNo1 Is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End Else M2.acmSubsidyCode End ) As acmSubsidyCode  " & vbCrLf _
                          & "              , X.acmWordNum, M.acmWordNumSubNo  " & vbCrLf _
                          & "              , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf _
                          & "              , IsNull(IsNull(M2.acmMemo, M1.acmMemo), M.acmMemo) As acmMemo, IsNull(IsNull(M2.acmSubMemo, M1.acmSubMemo), M.acmSubMemo) As acmSubMemo  " & vbCrLf
                    strSQL &= " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf _
                           & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' PD.acmNo1 is compared with M1.acmNo1 directly, so PCounter is 0 for rows
                    ' that have no M1 match.
                    strSQL &= "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And PD.acmNo1=M1.acmNo1   ) as PCounter " & vbCrLf
                    strSQL &= " , IsNull( M.acmBgtKind ,'0') As acmBgtKind "

                Case "11"
                    ' Stage 11 follows the stage 2 column rules with a shorter list. Its FROM also
                    ' joins M2/V2 and PV/P, which the stage 11 WHERE filters read.
                    strSQL = " SELECT Distinct Top 100 percent " _
                          & "                 IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf _
                          & "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf _
                          & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf _
                          & "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf _
                          & "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf _
                          & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmPassFlag Else M1.acmPassFlag End) As acmPassFlag " & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmPayName Else M1.acmPayName End) As acmPayName " & vbCrLf _
                          & "               , (Case When M1.acmNo1 is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End) As acmSubsidyCode  " & vbCrLf
                    strSQL &= ", X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf
                    strSQL &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf _
                           & ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf _
                           & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf _
                           & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf

                    ' Unlike stage 2, these counts have no auto-bid or auto-prepay exclusion and
                    ' match acmNo1 directly. Both are therefore 0 for rows without an M1 match.
                    strSQL &= "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 ) as M2Counter " & vbCrLf _
                           & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And PD.acmNo1=M1.acmNo1   ) as PCounter " & vbCrLf _
                           & " , IsNull( M.acmBgtKind ,'0') As acmBgtKind, IsNull(M1.acmPayName, M.acmPayName) As acpPayName  " & vbCrLf

                Case "30" '傅监通过登入，编预算执行单位,监通过登入编号
                    ' Stage 30 lists V rows as entered: acvBgtYear falls back to the main year and
                    ' acvBgtMonth to the main month. VisaMoneyLeft and TotalPayThisTime are
                    ' constant 0, keeping the column names that later stages fill with sums. The
                    ' aliases K, BO, PN, O, BZ, BD, BDV, PC and CK trigger their lookup joins. For
                    ' this stage those joins read V's codes, and BD reads M's units.
                    strSQL = " SELECT Distinct Top 100 Percent " & vbCrLf _
                           & "                    V.acmYear, V.acmNo, V.acvNo, IsNull(V.acvBgtYear, V.acmYear) As acvBgtYear, IsNull(V.acvBgtMonth, M.acmMonth) As acvBgtMonth, V.acvPlanCode " & vbCrLf _
                           & "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf _
                           & "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvPassMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf _
                           & "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  " & vbCrLf _
                           & "                  , V.acvBgtKindSet " & vbCrLf _
                           & "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf _
                           & "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf _
                           & "                  , 0 As VisaMoneyLeft " & vbCrLf _
                           & "                  , 0  As TotalPayThisTime, V.acvBgtDepCode, BDV.dptName As acvBgtDepName " & vbCrLf _
                           & "                  , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, V.acvPlanCode) As plnAliasNo  " & vbCrLf _
                           & "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
                ' Stage 31 shows acvPassMoney in place of acvMoney when it is set, and computes
                ' how much of each V row the actVisa1More rows already take.
                Case "31" '复监通过 ,编支付项目
                    ' VisaMoneyLeft is that amount minus a sum over actVisa1More rows with the
                    ' same year, acmNo and acvNo. Each row adds (acvPassMoney, else acvMoney) plus
                    ' (acvPassAdjustMoney, else acvAdjustMoney), with nulls as 0. Example: V has
                    ' pass money null and money 1000, and V1 rows hold 300, and 200 with
                    ' adjustment 50, so 1000 - 550 = 450. TotalPayThisTime is that sum limited to
                    ' acmNo1 = parAcmNo1; with the default -1, only rows stored with acmNo1 = -1
                    ' count.
                    strSQL = " SELECT  Distinct Top 100 Percent " & vbCrLf _
                           & "                    V.acmYear, V.acmNo, V.acvNo,  IsNull(V.acvBgtYear, V.acmYear) As acvBgtYear, IsNull(V.acvBgtMonth, M.acmMonth) As acvBgtMonth, V.acvPlanCode " & vbCrLf _
                           & "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf _
                           & "                  , V.acvBizCode, V.acvPrePayFlag, IsNull(V.acvPassMoney, V.acvMoney) As acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf _
                           & "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  " & vbCrLf _
                           & "                  , K.accKindName, BO.orgName , PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf _
                           & "                  , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo , M.acmWorkUnitNo " & vbCrLf _
                           & "               , IsNull( IsNull(V.acvPassMoney, V.acvMoney),0) - IsNull( (Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) From actVisa1More V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo ), 0) As VisaMoneyLeft  " & vbCrLf _
                           & "               , IsNull( (Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) As PayThisTime From actVisa1More V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo And V1D.acmNo1=" & parAcmNo1 & " ), 0)   As TotalPayThisTime " & vbCrLf _
                           & "               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf _
                           & "               , BDV.dptName As acvBgtDepName " & vbCrLf _
                           & "                  , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, V.acvPlanCode) As plnAliasNo  " & vbCrLf _
                           & "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf _
                           & "               , AN.laName As inspectName " & vbCrLf
                Case "32" '编付款记录 '支付后修改暂存或提请复监
                    ' Stage 32 shows V1 values when a V1 row exists, else V values, and
                    ' acmNo1/acvNo1 read 0 without V1. acmNoPrv takes V1.acmNoPrv, then V1.acmNo,
                    ' then V.acmNo. VisaMoneyLeft is the V1 (else V) pass-or-money amount minus
                    ' the actVisa2More total for that exact key, with the deeper key numbers taken
                    ' as 0 when V1 is missing. TotalPayThisTime is the part of that total whose
                    ' acmNo2 equals parAcmNo2.
                    strSQL = " Select Distinct Top 100 Percent " & vbCrLf _
                           & "               IsNull(V1.acmYear, V.acmYear) As AcmYear, IsNull(IsNull(V1.acmNoPrv, V1.acmNo), V.acmNo) As acmNoPrv  " & vbCrLf _
                           & "               , IsNull(V1.acmNo, V.acmNo) As acmNo, IsNull(V1.acvNo, V.acvNo) As acvNo  " & vbCrLf _
                           & "               , IsNull(V1.acmNo1, 0) As acmNo1, IsNull(V1.acvNo1, 0) As acvNo1  " & vbCrLf _
                           & "               , IsNull(IsNull(V1.acvBgtYear, V1.acmYear), IsNull(V.acvBgtYear, V.acmYear)) As acvBgtYear, IsNull(IsNull(V1.acvBgtMonth, M1.acmMonth), IsNull(V.acvBgtMonth, M.acmMonth)) As acvBgtMonth  " & vbCrLf _
                           & "               , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode, IsNull(V1.acvOutlayYear,  V.acvOutlayYear) As acvOutlayYear  " & vbCrLf _
                           & "               , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode, IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf _
                           & "               , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind , IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode  " & vbCrLf _
                           & "               , IsNull(V1.acvPrePayFlag, V.acvPrePayFlag) As acvPrePayFlag, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf _
                           & "               , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.inspect, V.inspect) As inspect  " & vbCrLf _
                           & "               , V1.acvAdjustMoney, V1.acvPassAdjustMoney, IsNull(V1.acvNextYearFlag, V.acvNextYearFlag) As acvNextYearFlag " & vbCrLf _
                           & "               , V1.acvFinalKind, V1.acvFinalDate  " & vbCrLf _
                           & "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf _
                           & "               , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo" & vbCrLf _
                           & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo" & vbCrLf _
                           & "               , IsNull(IsNull(IsNull(V1.acvPassMoney, V1.acvMoney), IsNull(V.acvPassMoney, V.acvMoney)),0) - IsNull( (Select Sum(IsNull(IsNull(acvPassMoney,acvMoney),0) + IsNull(acvAdjustMoney,0)) From actVisa2More V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo) And V2D.acvNo=IsNull(V1.acvNo, V.acvNo) And V2D.acmNo1=IsNulL(V1.acmNo1,0) And V2D.acvNo1=IsNull(V1.acvNo1,0) ), 0) As VisaMoneyLeft                , IsNull((Select Sum(IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, acvAdjustMoney),0)) From actVisa2More V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo) And V2D.acvNo=IsNull(V1.acvNo, V.acvNo) And V2D.acmNo1=IsNulL(V1.acmNo1,0) And V2D.acvNo1=IsNull(V1.acvNo1,0) And V2D.acmNo2=" & parAcmNo2 & "), 0)   As TotalPayThisTime " & vbCrLf
                    ' acvBgtDepCode, acvPlanCateCode and acvCostKind also prefer V1 over V; the
                    ' BDV, PC and CK joins further down use the same V1-then-V order for this
                    ' stage.
                    strSQL &= "               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf _
                           & "               , BDV.dptName As acvBgtDepName " & vbCrLf _
                           & "               , IsNull(V1.acvPlanCateCode, V.acvPlanCateCode) As acvPlanCateCode " & vbCrLf _
                           & "               , PC.plnCateName, IsNull(PN.plnAliasNo, IsNull(V1.acvPlanCode, V.acvPlanCode)) As plnAliasNo  " & vbCrLf _
                           & "               , IsNull(V1.acvCostKind, V.acvCostKind) As acvCostKind , CK.cskName As CostKindName  " & vbCrLf _
                           & "               , AN.laName As inspectName " & vbCrLf
                Case "33" '编往期付款记录
                    ' Stage 33 falls back V2, then V1, then V for keys, budget year and month,
                    ' outlay code, money, memo and inspect. Plan code, outlay year, budget source,
                    ' account kind and business code stop at V1. acmNo2 and acvNo2 read 0 without
                    ' a V2 row. VisaMoneyLeft here subtracts plain acvMoney plus acvAdjustMoney
                    ' totals from actVisa2More, not the pass amounts that stage 32 uses.
                    strSQL = " Select Distinct Top 100 Percent " & vbCrLf _
                           & "               IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) As AcmYear, IsNull(IsNull(IsNull(V2.acmNoPrv, V2.acmNo), IsNull(V1.acmNoPrv, V1.acmNo)), V.acmNo) As acmNoPrv  " & vbCrLf _
                           & "               , IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo, IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo  " & vbCrLf _
                           & "               , IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0) As acmNo1, IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1  " & vbCrLf _
                           & "              , IsNull(V2.acmNo2, 0) As acmNo2, IsNull(V2.acvNo2, 0) As acvNo2 " & vbCrLf _
                           & "               , IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear) As acvBgtYear, IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth) As acvBgtMonth  " & vbCrLf _
                           & "               , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode, IsNull(V1.acvOutlayYear,  V.acvOutlayYear) As acvOutlayYear  " & vbCrLf _
                           & "               , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode, IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf _
                           & "               , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind , IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode  " & vbCrLf _
                           & "               , IsNull(V1.acvPrePayFlag, V.acvPrePayFlag) As acvPrePayFlag, IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney  " & vbCrLf _
                           & "               , IsNull(IsNull(V2.acvMemo,V1.acvMemo), V.acvMemo) As acvMemo, IsNull(IsNull(V2.inspect, V1.inspect), V.inspect) As inspect  " & vbCrLf _
                           & "               , V2.acvAdjustMoney, V2.acvPassAdjustMoney, IsNull(V2.acvNextYearFlag, IsNull(V1.acvNextYearFlag, V.acvNextYearFlag)) As acvNextYearFlag " & vbCrLf _
                           & "               , V2.acvPassMoney, V2.acvVisaMoney  " & vbCrLf _
                           & "               , V2.acvFinalKind, V2.acvFinalDate  " & vbCrLf _
                           & "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf _
                           & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo " & vbCrLf _
                           & "              ,  IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf _
                           & "               , IsNull(IsNull(V1.acvMoney, V.acvMoney),0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa2More V2D Where V2D.acmYear= IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V2.acmNo, V.acmNo) And V2D.acmNo1=IsNull(V1.acmNo1,0)) , 0)   As VisaMoneyLeft                , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) As PayThisTime  From actVisa2More V2D Where V2D.acmYear=IsNull(V1.acmYear, V.acmYear) And V2D.acmNo=IsNull(V1.acmNo, V.acmNo)  And V2D.acmNo1=IsNull(V1.acmNo1, 0) And V2D.acmNo2=" & parAcmNo2 & ") , 0)   As TotalPayThisTime " & vbCrLf
                    ' acvBgtKindSet and acvCostKind come from V2 alone, so they are null when
                    ' there is no V2 row.
                    strSQL &= "               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf _
                           & "               , BDV.dptName As acvBgtDepName " & vbCrLf _
                           & "               , V2.acvBgtKindSet, V2.acvCostKind " & vbCrLf _
                           & "               , AN.laName As inspectName " & vbCrLf
            End Select
        End If
        ' The line break separates the column list from FROM, so a custom parSelectTxt without
        ' trailing whitespace does not run into the keyword.
        strSQL &= vbCrLf
        ' Kinds TrlOS and Other, compared case-insensitively, left-join actVisaMore, so main rows
        ' without a V row are kept. These kinds also skip the acmNo conditions that other kinds
        ' place in the join. Because the year test sits in the ON clause, the left join still
        ' keeps main rows of other years with null V columns, unless a stage's WHERE tests the
        ' year.
        If LCase(parAcmKidNum) = LCase("TrlOS") OrElse _
        LCase(parAcmKidNum) = LCase("Other") Then
            strSQL &= "  FROM (actMain M Left JOIN actVisaMore V ON M.acmYear =" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf

        Else
            ' For every other kind the inner join drops main rows that have no V row. The
            ' parenthesis opened here stays open so the stage conditions below extend the ON
            ' clause; it is closed after them.
            strSQL &= "  FROM (actMain M INNER JOIN actVisaMore V ON M.acmYear =" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
            Select Case parVisaStageFlag
                Case "30" '傅监通过
                    ' Both number arguments are applied to V.acmNo, so giving both with different
                    ' values leaves no row.
                    If parAcmNoPrv > -1 Then
                        strSQL &= "   And V.acmNo=" & parAcmNoPrv & vbCrLf
                    End If
                    If parAcmNo > -1 Then
                        strSQL &= "   And V.acmNo=" & parAcmNo & vbCrLf
                    End If
                ' For flags of 31 and above, compared as numbers, only main records whose
                ' coalesced word number equals parAcmWordNum are kept. That number is
                ' acmTopWordNum, else acmSourWordNum, else acmWordNum, with NULLIF turning empty
                ' strings into nulls.
                Case Is >= 31
                    If parAcmWordNum <> Nothing Then
                        strSQL &= " And  V.acmNo In (Select MD.acmNo From ActMain MD " _
                                & "Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & parAcmWordNum & "' )" & vbCrLf
                    Else
                        '上有单编号单不预设筛选待制单久号
                        ' 如有特殊要求;可在前面加主旨的筛选
                    End If

            End Select
            ' Closes the join parenthesis after any stage-specific ON conditions.
            strSQL &= "   )  " & vbCrLf

        End If

        '预算单批次含多笔收费支付项目
        If Val(parVisaStageFlag) <> 0 _
            AndAlso Val(parVisaStageFlag) <> 30 AndAlso Val(parVisaStageFlag) <> 33 Then
            strSQL &= " Join (  " & vbCrLf _
                   & "                 SELECT  " & vbCrLf _
                   & "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf _
                   & "                                   , Z.acmYear, Sum(IsNull(Z.acmPassMoney, Z.acmMoney)) as acmMoney, Min(Z.acmNo) As acmNo    " & vbCrLf _
                   & "                         FROM actMain Z    " & vbCrLf _
                   & "                         Where  Z.acmYear = " & parAcmYear & vbCrLf
            ' The pass-flag and ready-flag terms are joined with Or, not And. With both set to
            ' '1', the subquery keeps rows where either flag equals '1', and a null flag reads as
            ' '0'. strtmp2 inserts " Or " only between terms. The default pass flag "-1" is not
            ' greater than -1, so it adds no pass-flag term.
            If parAcmPassFlag > -1 OrElse parAcmReadyFlag <> Nothing Then
                strSQL &= " And ( " & vbCrLf
                Dim strtmp2 As String = ""
                If parAcmPassFlag > -1 Then
                    If strtmp2 <> Nothing Then strtmp2 &= " Or "
                    strtmp2 &= " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
                End If
                If parAcmReadyFlag <> Nothing Then
                    If strtmp2 <> Nothing Then strtmp2 &= " Or "
                    strtmp2 &= " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag & "'" & vbCrLf
                End If
                strSQL &= strtmp2 & "  ) " & vbCrLf
            End If
            '2017-04-24 追加
            If parBaseAcmKidNum IsNot Nothing Then
                If parBaseAcmKidNum <> "" Then
                    strSQL &= " And Z.acmKidNum ='" & parBaseAcmKidNum & "'" & vbCrLf
                End If
            Else
                If parAcmKidNum <> Nothing Then
                    strSQL &= " And Z.acmKidNum ='" & parAcmKidNum & "'" & vbCrLf
                End If
            End If
            ' On the join side, M's top and source numbers are coalesced with plain IsNull, so
            ' each M row joins the group named by its first non-null number, and only within the
            ' same year.
            strSQL &= "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf _
                   & "          ) X On    " & vbCrLf _
                   & "                      X.acmWordNum = IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum)  " & vbCrLf _
                   & "            AND X.acmyear = M.acmYear      " & vbCrLf
        End If

        ' Stages whose first two characters read above 1 left-join V to its V1 rows together with
        ' the matching M1. M1 is found through V1.acmNoPrv when set, else V1.acmNo. V rows without
        ' V1 are kept with nulls, which the many IsNull(V1..., V...) fallbacks rely on.
        If Val(Left(parVisaStageFlag, 2)) > 1 Then
            strSQL &= " Left Join  " & vbCrLf _
                   & "         	(actMain1 M1 Join actVisa1More V1 On M1.acmYear=" & parAcmYear & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                   & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf
        End If
        ' VB evaluates And before Or, so this reads (above 2 and below 30) or above 32. Stages 3
        ' to 29 and 33 upward get the M2/V2 pair; 30 to 32 do not. V2 is matched to V1's keys, or
        ' to V's with the deeper numbers as 0 when V1 is missing, so this join must follow the V1
        ' join.
        If Val(Left(parVisaStageFlag, 2)) > 2 And Val(Left(parVisaStageFlag, 2)) < 30 Or Val(Left(parVisaStageFlag, 2)) > 32 Then
            strSQL &= " Left Join  " & vbCrLf _
                   & "         	(actMain2 M2 Join actVisa2More V2 On M2.acmYear=" & parAcmYear & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf _
                   & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
                   & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf _
                   & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf
        End If

        ' Stages 11 to 19 and 41 to 49 left-join actPayVisa PV with its actPay header P. PV is
        ' matched on the deepest row present (V2, else V1, else V), with missing deeper numbers as
        ' 0. These ranges lie inside the V2 range above, so V1 and V2 are always joined before
        ' this text refers to them.
        If (Val(Left(parVisaStageFlag, 2)) >= 11 And Val(Left(parVisaStageFlag, 2)) < 20) _
        OrElse (Val(Left(parVisaStageFlag, 2)) >= 41 And Val(Left(parVisaStageFlag, 2)) < 50) Then
            strSQL &= "   Left Join  " & vbCrLf _
                   & "              (actPayVisa PV Join  actPay P ON PV.acmYear=" & parAcmYear & " And  P.acmYear=" & parAcmYear & " And PV.acmYear = P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo   " & vbCrLf _
                   & "                                                              AND   PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )   " & vbCrLf _
                   & "                  On PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear ) And PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                   & "                 And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                   & "                  And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)  And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & vbCrLf _
                   & "                  And PV.acmNo2=IsNull(V2.acmNo2, 0)  And PV.acvNo2=IsNull(V2.acvNo2, 0)   " & vbCrLf
        End If
        ' Stages 12 to 19 and 42 to 49 add PV1/P1, matched field by field to PV. Both ranges lie
        ' inside the PV ranges, so PV is always present when this is appended.
        If (Val(Left(parVisaStageFlag, 2)) >= 12 And Val(Left(parVisaStageFlag, 2)) < 20) _
        OrElse (Val(Left(parVisaStageFlag, 2)) >= 42 And Val(Left(parVisaStageFlag, 2)) < 50) Then
            strSQL &= "   Left Join  " & vbCrLf _
                   & "              (actPayVisa1 PV1 Join  actPay1 P1 ON PV1.acmYear=" & parAcmYear & " And  P1.acmYear=" & parAcmYear & " And PV1.acmYear = P1.acmYear AND IsNull(PV1.acmNoPrv, PV1.acmNo) = P1.acmNo   " & vbCrLf _
                   & "                                                              AND   PV1.acpPayYear = P1.acpPayYear AND PV1.acpPayNo = P1.acpPayNo )   " & vbCrLf _
                   & "                  On PV1.acmYear=PV.acmYear  And PV1.acmNo=PV.acmNo  " & vbCrLf _
                   & "                 And PV1.acvNo=PV.acvNo " & vbCrLf _
                   & "                  And PV1.acmNo1=PV.acmNo1  And PV1.acvNo1=PV.acvNo1  " & vbCrLf _
                   & "                  And PV1.acmNo2=PV.acmNo2  And PV1.acvNo2=PV.acvNo2   " & vbCrLf
        End If
        ' actMainAss is joined only for the full flag "1", and only when the text already holds
        ' "MA." or a work unit is given, because the stage 1 work-unit filter reads
        ' MA.assWorkUnitNo. It is appended before the WD test, so that test can see it.
        If (strSQL.IndexOf("MA.") > 0 OrElse parWorkUnitNo <> Nothing) AndAlso parVisaStageFlag = "1" Then
            strSQL &= "Left Join actMainAss MA On MA.acmYear=M.acmYear" _
                & " And MA.acmNo=M.acmNo"
        End If

        ' Each lookup join is added only when the text so far contains its alias and a dot, found
        ' by a plain substring search. Any text ending in those characters counts as well; for
        ' example "BO." also contains "O.". WD names the work unit: stages up to 1 and 30 use M's
        ' unit, or MA's first when that join exists, and later stages prefer M1's unit.
        If strSQL.IndexOf("WD.") > 0 Then
            strSQL &= " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse parVisaStageFlag = 30 Then ' 0 And 1 因为资料都放在actMain 故用主档单位代码
                If strSQL.IndexOf("MA.") > 0 Then
                    strSQL &= " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
                Else

                    strSQL &= " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
                End If
            Else
                strSQL &= " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If
        ' BD takes acmBgtUnitNo, else acmWorkUnitNo, from M for stages 0, 1 and 30, and from M1
        ' before M for every other stage.
        If strSQL.IndexOf("BD.") > 0 Then
            strSQL &= " LEFT OUTER JOIN codDepartName BD ON " & vbCrLf
            If Val(Left(parVisaStageFlag, 2)) <= 1 OrElse Left(parVisaStageFlag, 2) = 30 Then ' 所有的主档和分支单的单位皆以actMain为主
                strSQL &= "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode " & vbCrLf
            End If
        End If

        ' BDV names acvBgtDepCode, read from V for stages 0, 1 and 30 and from V1 before V
        ' otherwise.
        If strSQL.IndexOf("BDV.") > 0 Then
            strSQL &= " LEFT OUTER JOIN codDepartName BDV ON " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Left(parVisaStageFlag, 2) = 30 Then
                strSQL &= "  V.acvBgtDepCode  = BDV.dptCode " & vbCrLf
            Else
                strSQL &= " IsNull(V1.acvBgtDepCode, V.acvBgtDepCode)  = BDV.dptCode " & vbCrLf
            End If
        End If

        ' The outlay lookup matches both code and codCodeVer, taking each from the deepest row the
        ' stage joins. Stages 0, 1, 30 and 31 use V, mapping a null code to '' and a null year to
        ' 0. Stages 2 and 32 use V1 then V, and 3 and 33 use V2, V1, V. Stages 11 and 41 start at
        ' PV; 12 and 42 start at PV1 for the code.
        If strSQL.IndexOf("O.") > 0 Then
            strSQL &= " Left Join codOutlayCode O On " & vbCrLf
            Select Case Left(parVisaStageFlag, 2)
                Case "0", "1", "30", "31"
                    strSQL &= "          IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf _
                         & " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
                Case "2", "32"
                    strSQL &= "          IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf _
                         & " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                Case "3", "33"
                    strSQL &= "           IsNull( IsNull(V2.acvOutlayCode, V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf _
                         & " And IsNull( IsNull(V2.acvOutlayYear, V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                Case "11", "41"
                    strSQL &= "           IsNull( IsNull(IsNull(PV.acvOutlayCode, V2.acvOutlayCode), V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf _
                         & " And IsNull( IsNull(IsNull(PV.acvOutlayYear, V2.acvOutlayYear), V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
                Case "12", "42"
                    strSQL &= "           IsNull( IsNull(IsNull(IsNull(PV1.acvOutlaycode, PV.acvOutlayCode), V2.acvOutlayCode), V1.acvOutlayCode) , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf _
                         & " And IsNull( IsNull(IsNull(PV.acvOutlayYear, V2.acvOutlayYear), V1.acvOutlayYear) , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End Select
        End If
        ' Plan names, budget sources, account kinds, business names and plan categories follow one
        ' pattern: V alone for stages 0, 1 and 30, and V1 before V for the rest. Plan and business
        ' names must also match the outlay year as codCodeVer.
        If strSQL.IndexOf("PN.") > 0 Then
            strSQL &= " Left Join codPlanCode PN On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= "          IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf _
                    & " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                strSQL &= "          IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf _
                    & " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("BO.") > 0 Then
            strSQL &= " Left Join codBgtOrigin BO On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                strSQL &= " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("K.") > 0 Then
            strSQL &= " Left Join codAccKindName K On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                strSQL &= " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("BZ.") > 0 Then
            strSQL &= " Left Join codBizName BZ On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf _
                        & " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                strSQL &= " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf _
                           & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("PC.") > 0 Then
            strSQL &= " Left Join codPlanCategory PC On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= " PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
            Else
                strSQL &= " IsNull(V1.acvPlanCateCode, V.acvPlanCateCode) = PC.plnCateCode " & vbCrLf
            End If
        End If
        ' The cost kind is compared without an IsNull default, so a null acvCostKind finds no CK
        ' row.
        If strSQL.IndexOf("CK.") > 0 Then
            strSQL &= " Left Join codCostKind CK On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 OrElse Val(parVisaStageFlag) = 30 Then
                strSQL &= " CK.cskCode= V.acvCostKind " & vbCrLf
            Else
                strSQL &= " CK.cskCode= IsNull(V1.acvCostKind, V.acvCostKind) " & vbCrLf
            End If
        End If

        ' VK, PM and BI get their match condition for stages up to 2, the range whose stage 2 list
        ' names them; they match on M's codes.
        If strSQL.IndexOf("VK.") > 0 Then
            strSQL &= " Left Join codVisaKind VK On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL &= " M.acmVisaKindCode=VK.vskCode "
            End If
        End If
        If strSQL.IndexOf("PM.") > 0 Then
            strSQL &= " Left Join codProdMethod PM On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL &= " M.acmProdMethodCode=PM.pcmCode "
            End If
        End If

        If strSQL.IndexOf("BI.") > 0 Then
            strSQL &= " Left Join codBaseItems BI On " & vbCrLf
            If Val(parVisaStageFlag) <= 2 Then
                strSQL &= " M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode "
            End If
        End If

        ' The inspect code is read from the deepest row the stage has: V for 31, V1 then V for 32,
        ' V2, V1, V for 33. These are the stages whose built-in lists name AN.
        If strSQL.IndexOf("AN.") > 0 Then
            strSQL &= " Left Join codLocalAuditName AN On " & vbCrLf
            Select Case Left(parVisaStageFlag, 2)
                Case "31" '复监通过
                    strSQL &= " AN.laCode=V.inspect "
                Case "32" '编付款记录
                    strSQL &= " AN.laCode=IsNull(V1.inspect, V.inspect) "
                Case "33" '编往期付款记录
                    strSQL &= " AN.laCode=IsNull(V2.inspect, IsNull(V1.inspect, V.inspect)) "
            End Select
        End If

        ' WHERE 1 = 1 lets every later filter, including parWhereTxt, start with " And " whether
        ' or not an earlier filter was added.
        strSQL &= "   WHERE 1 = 1  "
        ' Filters differ by stage because each stage reads a different level: 0 and 1 test M, 2
        ' and 3 prefer M1 over M, 11 also reads M2, and 31 to 33 test V, V1 and V2. Stage 30 has
        ' no branch, so only the year and number conditions in the join apply. Arguments left at
        ' -1 for numbers, 0 for months and money, or empty for strings add no filter.
        Select Case Left(parVisaStageFlag, 2)
            Case "0", "1"
                ' The year is tested again here because, for kinds TrlOS and Other, the year in
                ' the left join's ON clause does not remove main rows of other years.
                strSQL &= " And   M.acmYear =" & parAcmYear
                If parAcmPassFlag > -1 OrElse parAcmReadyFlag <> Nothing Then
                    strSQL &= " And ( " & vbCrLf
                    Dim strtmp2 As String = ""
                    If parAcmPassFlag > -1 Then
                        If strtmp2 <> Nothing Then strtmp2 &= " Or "
                        strtmp2 &= " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
                    End If
                    If parAcmReadyFlag <> Nothing Then
                        If strtmp2 <> Nothing Then strtmp2 &= " Or "
                        strtmp2 &= " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag & "'" & vbCrLf
                    End If
                    strSQL &= strtmp2 & "  ) " & vbCrLf
                End If
                ' parAcmNoPrv and parAcmNo both test M.acmNo, so giving both with different
                ' numbers returns nothing.
                If parAcmNoPrv > -1 Then
                    strSQL &= " And  M.acmNo =" & parAcmNoPrv & vbCrLf
                End If
                If parAcmNo > -1 Then
                    strSQL &= " And  M.acmNo =" & parAcmNo & vbCrLf
                End If
                If parAcmKidNum <> Nothing Then
                    strSQL &= " And M.acmKidNum='" & parAcmKidNum & "'" & vbCrLf
                End If
                ' The exact month and the start/end range are independent and all given ones are
                ' ANDed; for example, month 3 with a range of 5 to 8 yields no rows.
                If parAcmMonth > 0 Then
                    strSQL &= " And  M.acmMonth  = " & parAcmMonth & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL &= " And M.acmMonth >= " & parSMonth
                End If
                If parEMonth > 0 Then
                    strSQL &= " And  M.acmMonth <= " & parEMonth
                End If
                ' Only the full flag "1" reads the work unit through actMainAss, matching the MA
                ' join added for that flag; stage 0 compares M.acmWorkUnitNo.
                If parVisaStageFlag = "1" Then
                    If parWorkUnitNo <> Nothing Then
                        strSQL &= " And  IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                Else
                    If parWorkUnitNo <> Nothing Then
                        strSQL &= " And  M.acmWorkUnitNo  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                End If
                If parBgtUnitNo <> Nothing Then
                    strSQL &= " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' Stage 0 has no X join, so it matches M's own acmWordNum. Stage 1 compares the
                ' grouped X number, so rows are found when their top or source word number equals
                ' the argument.
                If parVisaStageFlag = "0" Then     '初始时祇接受WordNum
                    If parAcmWordNum <> Nothing Then
                        strSQL &= "  And M.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                Else
                    If parAcmWordNum <> Nothing Then
                        strSQL &= "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                End If


                ' The memo and money filters each accept a match on either V or M, so one value
                ' can hit at either level. A money argument of 0 adds no filter.
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(V.acvMemo,'')='" & parAcvMemo & "'  Or IsNull(M.acmMemo, '')='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V.acvMoney,'')=" & parAcvMoney & "  Or IsNull(M.acmMoney, 0)=" & parAcvMoney & " )  "

            Case "2"
                ' NULLIF makes an empty M1 pass flag fall back to M's; for example, M1 '' with M
                ' '1' compares as '1'.
                If parAcmPassFlag > -1 Then strSQL &= "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
                strSQL &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                If parAcmNoPrv > -1 Then strSQL &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNoPrv & vbCrLf
                If parAcmNo > -1 Then strSQL &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                If parAcmKidNum <> Nothing Then
                    strSQL &= " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL &= " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If
                If parAcmWordNum <> Nothing Then
                    strSQL &= "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL &= " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If
                If parEMonth > 0 Then
                    strSQL &= " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If parWorkUnitNo <> Nothing Then
                    strSQL &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If parBgtUnitNo <> Nothing Then
                    ' The stage 2 budget-unit filter checks acvBgtDepCode first (V1, else V) and
                    ' only then the M1/M budget or work unit.
                    strSQL &= " And IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' Comparing V1.acmNo1 directly drops rows without a V1 match, even when the
                ' argument is 0.
                If parAcmNo1 > -1 Then
                    strSQL &= " And V1.acmNo1 = " & parAcmNo1 & vbCrLf
                End If
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(V1.acvMemo, IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V1.acvMoney, IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  "

            Case "3"
                If parAcmPassFlag > -1 Then strSQL &= "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
                strSQL &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                If parAcmNoPrv > -1 Then strSQL &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNoPrv & vbCrLf
                If parAcmNo > -1 Then strSQL &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                If parAcmKidNum <> Nothing Then
                    strSQL &= " And M.acmKidNum='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL &= " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If
                If parAcmWordNum <> Nothing Then
                    strSQL &= "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL &= " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If
                If parEMonth > 0 Then
                    strSQL &= " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If parWorkUnitNo <> Nothing Then
                    strSQL &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If parBgtUnitNo <> Nothing Then
                    strSQL &= " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' IsNull(M1.acmNo1, 0) lets an argument of 0 select rows that have no M1 match.
                If parAcmNo1 > -1 Then
                    strSQL &= " And  IsNull(M1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If
                ' M2.acmNo2 is compared without IsNull, so any value given drops rows without an
                ' M2 row.
                If parAcmNo2 > -1 Then
                    strSQL &= " And M2.acmNo2 =" & parAcmNo2 & vbCrLf
                End If
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(IsNull(M2.acmMemo,M1.acmMemo), IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V2.acvMoney, IsNull(V1.acvMoney, IsNull(V.acvMoney,0)) )=" & parAcvMoney & "  Or IsNull(IsNull(M2.acmMoney, M1.acmMoney), IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  "

            Case "11"
                ' Stage 11 looks through M2 and M1 to M for pass flag, year, number and month. For
                ' the pass flag, only an empty M1 value is turned into null; an empty M2 value is
                ' compared as ''.
                If parAcmPassFlag > -1 Then strSQL &= "   And (ISNULL(IsNull( M2.acmPassFlag,  NULLIF (M1.acmPassFlag, '') )     , M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
                strSQL &= " And IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear)=" & parAcmYear & vbCrLf
                If parAcmNoPrv > -1 Then strSQL &= " And IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo)=" & parAcmNoPrv & vbCrLf
                If parAcmNo > -1 Then strSQL &= " And IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo)=" & parAcmNo & vbCrLf
                If parAcmKidNum <> Nothing Then
                    strSQL &= " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    strSQL &= " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth) = " & parAcmMonth & vbCrLf
                End If
                If parAcmWordNum <> Nothing Then
                    strSQL &= "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    strSQL &= " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth)  >= " & parSMonth & vbCrLf
                End If
                If parEMonth > 0 Then
                    strSQL &= " And IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth)  <= " & parEMonth & vbCrLf
                End If
                If parWorkUnitNo <> Nothing Then
                    strSQL &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If parBgtUnitNo <> Nothing Then
                    strSQL &= " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                If parAcmNo1 > -1 Then
                    strSQL &= " And V1.acmNo1 = " & parAcmNo1 & vbCrLf
                End If
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(IsNull(V2.acvMoney, V1.acvMoney), IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  "

            Case "31" '复监通过
                Dim intOutlayYear As Int32 = 0
                ' Stage 31 codes may carry their outlay year as "year:code": "7:P01" filters year
                ' 7 and code P01. Without a colon, or with the colon at the start (IndexOf returns
                ' 0), the whole text is the code and the year is parOulYear when positive, else
                ' parAcmYear. Plan, outlay and business codes each add their own test on
                ' V.acvOutlayYear, so two codes given with different years leave no rows.
                If parPlanCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parPlanCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parPlanCode, ":")(0)
                        strOutlayCode = Split(parPlanCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parPlanCode
                    End If
                    strSQL &= " And V.acvOutlayYear =" & intOutlayYear & " And V.acvPlanCode = '" & strOutlayCode & "'"
                End If
                If parOulCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parOulCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parOulCode, ":")(0)
                        strOutlayCode = Split(parOulCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parOulCode
                    End If
                    strSQL &= " And V.acvOutlayYear=" & intOutlayYear & " And V.acvOutlayCode ='" & strOutlayCode & "'"
                End If
                ' The budget source has no year part and is matched as given.
                If parBgtSourceCode <> Nothing Then strSQL &= " And  V.acvBgtSourceCode='" & parBgtSourceCode & "'"

                ' Here the business code argument itself is overwritten with the part after the
                ' colon, whereas the plan and outlay codes use a local variable.
                If parAcvBizCode <> Nothing Then
                    If parAcvBizCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parAcvBizCode, ":")(0)
                        parAcvBizCode = Split(parAcvBizCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                    End If

                    strSQL &= " And V.acvOutlayYear=" & intOutlayYear & " And V.acvBizCode ='" & parAcvBizCode & "'"
                End If
                If parAccKindCode <> Nothing Then strSQL &= " And V.acvAccKind='" & parAccKindCode & "'"
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(V.acvMemo,'')='" & parAcvMemo & "'  Or IsNull(M.acmMemo, '')='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V.acvMoney,'')=" & parAcvMoney & "  Or IsNull(M.acmMoney, 0)=" & parAcvMoney & " )  "
                ' parAcmNoPrv matches V.acmNoPrv, falling back to V.acmNo, while parAcmNo matches
                ' V.acmNo.
                If parAcmNoPrv > -1 Then strSQL &= " And IsNull(V.acmNoPrv, V.acmNo)=" & parAcmNoPrv & vbCrLf
                If parAcmNo > -1 Then strSQL &= " And IsNull(V.acmNo, 0)=" & parAcmNo & vbCrLf
            ' A flag of "32-3" reaches this branch through its first two characters "32". Codes
            ' are split and defaulted as in stage 31 but are tested on V1 first, then V.
            Case "32", "32-3" '编付款记录 '支付后修改暂存或提请复监
                Dim intOutlayYear As Int32 = 0
                If parPlanCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parPlanCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parPlanCode, ":")(0)
                        strOutlayCode = Split(parPlanCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parPlanCode
                    End If
                    strSQL &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)  =" & intOutlayYear & " And IsNull(V1.acvPlanCode, V.acvPlanCode) = '" & strOutlayCode & "'"
                End If
                If parOulCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parOulCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parOulCode, ":")(0)
                        strOutlayCode = Split(parOulCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parOulCode
                    End If
                    strSQL &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) =" & intOutlayYear & " And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  ='" & strOutlayCode & "'"
                End If
                If parBgtSourceCode <> Nothing Then strSQL &= " And  IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) ='" & parBgtSourceCode & "'"
                If parAcvBizCode <> Nothing Then
                    Dim strBizCode As String
                    If parAcvBizCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parAcvBizCode, ":")(0)
                        strBizCode = Split(parAcvBizCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strBizCode = parAcvBizCode
                    End If
                    strSQL &= " And  IsNull(V1.acvOutlayYear, V.acvOutlayYear)=" & intOutlayYear & " And IsNull(V1.acvBizCode, V.acvBizCode) ='" & strBizCode & "'"
                End If
                If parAccKindCode <> Nothing Then strSQL &= " And IsNull(V1.acvAccKind,V.acvAccKind)='" & parAccKindCode & "'"

                ' With "32-3", a missing V1 counts as acmNo1 0, so an argument of 0 keeps V rows
                ' that have no V1 row. With "32", the plain comparison drops those rows for any
                ' value.
                If parVisaStageFlag = "32-3" Then
                    If parAcmNo1 > -1 Then strSQL &= " And IsNull(V1.acmNo1,0) =" & parAcmNo1
                Else
                    If parAcmNo1 > -1 Then strSQL &= " And V1.acmNo1 =" & parAcmNo1
                End If

                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(V1.acvMemo, IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(M1.acmMemo, IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V1.acvMoney, IsNull(V.acvMoney,0) )=" & parAcvMoney & "  Or IsNull(M1.acmMoney, IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  "

            Case "33" '编往期付款记录
                ' Stage 33 repeats the year:code handling but tests V2, then V1, then V, while the
                ' account kind stops at V1. The acmNo1 test treats a missing row as 0; the acmNo2
                ' test requires a V2 row.
                Dim intOutlayYear As Int32 = 0
                If parPlanCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parPlanCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parPlanCode, ":")(0)
                        strOutlayCode = Split(parPlanCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parPlanCode
                    End If
                    strSQL &= " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)  =" & intOutlayYear & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) = '" & strOutlayCode & "'"
                End If
                If parOulCode <> Nothing Then
                    Dim strOutlayCode As String
                    If parOulCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parOulCode, ":")(0)
                        strOutlayCode = Split(parOulCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strOutlayCode = parOulCode
                    End If
                    strSQL &= " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) =" & intOutlayYear & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode)  ='" & strOutlayCode & "'"
                End If
                If parBgtSourceCode <> Nothing Then strSQL &= " And  IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) ='" & parBgtSourceCode & "'"
                If parAcvBizCode <> Nothing Then
                    Dim strBizCode As String
                    If parAcvBizCode.IndexOf(":") > 0 Then
                        intOutlayYear = Split(parAcvBizCode, ":")(0)
                        strBizCode = Split(parAcvBizCode, ":")(1)
                    Else
                        If parOulYear > 0 Then
                            intOutlayYear = parOulYear
                        Else
                            intOutlayYear = parAcmYear
                        End If
                        strBizCode = parAcvBizCode
                    End If
                    strSQL &= " And  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=" & intOutlayYear & " And IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) ='" & strBizCode & "'"
                End If

                If parAccKindCode <> Nothing Then strSQL &= " And IsNull(V1.acvAccKind,V.acvAccKind)='" & parAccKindCode & "'"
                If parAcmNo1 > -1 Then strSQL &= " And IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)=" & parAcmNo1
                If parAcmNo2 > -1 Then strSQL &= " And V2.acmNo2=" & parAcmNo2
                If parAcvMemo <> Nothing Then strSQL &= " And ( IsNull(IsNull(V2.acvMemo, V1.acvMemo), IsNull(V.acvMemo,'') )='" & parAcvMemo & "'  Or IsNull(IsNull(M2.acmMemo,M1.acmMemo), IsNull(M.acmMemo, ''))='" & parAcvMemo & "' )  "
                If parAcvMoney <> 0 Then strSQL &= " And ( IsNull(V2.acvMoney, IsNull(V1.acvMoney, IsNull(V.acvMoney,0)) )=" & parAcvMoney & "  Or IsNull(IsNull(M2.acmMoney, M1.acmMoney), IsNull(M.acmMoney, 0))=" & parAcvMoney & " )  "


        End Select
        ' Custom conditions are appended as written after the stage filters, so they must begin
        ' with And or Or themselves; a line break follows them.
        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt & vbCrLf
        End If

        ' A custom ordering replaces the stage default entirely and must not repeat the ORDER BY
        ' keywords.
        strSQL &= " Order by "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            ' Main-record stages sort by year, then word number descending, then number, with
            ' acmNo1 descending for 2, 3 and 11. Stages 30 to 33, 41 and 42 sort by main and V
            ' numbers, then the deeper keys. Stage 12 also sorts by P.acpPayNo and stage 42 by
            ' PV.acpPayNo, which the PV/P join of those stages provides.
            Select Case Left(parVisaStageFlag, 2)
                Case "0" '初始
                    strSQL &= " M.acmYear, M.acmWordNum Desc, M.acmNo Desc "
                Case "1"
                    '20161230 当分单为最后一分单时 acmword head为 1
                    strSQL &= " M.acmYear, X.acmWordNum Desc, X.acmNo "
                Case "2"
                    strSQL &= " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo), " _
                           & " IsNull(M1.acmNo1, 0)  Desc  "
                Case "3"
                    strSQL &= " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo), " _
                           & " IsNull(M1.acmNo1, 0)  Desc  "
                Case "11"
                    strSQL &= " IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, X.acmNo), " _
                           & " IsNull(M1.acmNo1, 0)  Desc  "
                Case "12"
                    strSQL &= " M.acmYear, X.acmWordNum Desc, X.acmNo, M1.acmNo1, M2.acmNo2, P.acpPayNo  Desc "
                Case "30" '傅监通过
                    strSQL &= " V.acmNo, V.acvNo "
                Case "31" '复监通过
                    strSQL &= " V.acmNo, V.acvNo "
                Case "32" '编付款记录
                    strSQL &= " IsNull(V1.acmNo, V.acmNo), IsNull(V1.acvNo, V.acvNo) "
                Case "33" '编往期付款记录
                    strSQL &= " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) " _
                           & ", IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)," _
                           & "  IsNull(V2.acvNo2,0) "
                Case "41"
                    strSQL &= " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) " _
                           & ", IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)," _
                           & "  IsNull(V2.acvNo2,0) "
                Case "42"
                    strSQL &= " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) " _
                           & ", IsNull(IsNull(V2.acmNo1, V1.acmNo1),0), IsNull(IsNull(V2.acvNo1, V1.acvNo1),0),  IsNull(V2.acvNo2,0)" _
                           & ",  IsNull(PV.acpPayNo,0) "
                ' Any other stage sorts by the first output column, so the statement still ends
                ' with a valid ordering.
                Case Else
                    strSQL &= " 1 "
            End Select
        End If
        ' The string is returned through the function name; nothing is executed here.
        GetAllVisaMoreSql = strSQL
    End Function

    ''' <summary>
    ''' 取得Visa 付款动态查询全部内容
    ''' </summary>
    Public Shared Function GetAllVisaMoreDT(ByVal parAcmYear As Int32 _
                                      , Optional ByVal parAcmNoPrv As Int32 = -1 _
                                    , Optional ByVal parAcmNo As Int32 = -1 _
                                    , Optional ByVal parAcmNo1 As Int32 = -1 _
                                    , Optional ByVal parAcmNo2 As Int32 = -1 _
                                    , Optional ByVal parAcpPayYear As Int32 = -1 _
                                    , Optional ByVal parAcpPayNo As Int32 = -1 _
                                    , Optional ByVal parAcpPayNo1 As Int32 = -1 _
                                    , Optional ByVal parAcmKidNum As String = Nothing _
                                    , Optional ByVal parAcmMonth As Int32 = 0 _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcmPassFlag As Int32 = -1 _
                                    , Optional ByVal parSMonth As Int32 = 0 _
                                    , Optional ByVal parEMonth As Int32 = 0 _
                                    , Optional ByVal parMarkUnitNo As String = Nothing _
                                    , Optional ByVal parWorkUnitNo As String = Nothing _
                                    , Optional ByVal parBgtUnitNo As String = Nothing _
                                    , Optional ByVal parOulYear As Int32 = 0 _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parBgtSourceCode As String = Nothing _
                                    , Optional ByVal parAcvBizCode As String = Nothing _
                                    , Optional ByVal parAccKindCode As String = Nothing _
                                    , Optional ByVal parAcvMemo As String = Nothing _
                                    , Optional ByVal parAcvMoney As Double = 0 _
                                    , Optional ByVal parAcvPrePayFlag As String = Nothing _
                                    , Optional ByVal parAcvBgtYear As Int32 = 0 _
                                    , Optional ByVal parAcvBgtMonth As Int32 = 0 _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByVal parVisaStageFlag As String = "0" _
                                    , Optional ByVal parBaseAcmKidNum As String = Nothing _
                                    , Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
                                         ) As DataTable
        ' The integer pass flag goes into a string parameter, so VB turns -1 into "-1" and the
        ' default still adds no pass-flag filter. The ready-flag argument is passed as Nothing, so
        ' this overload never filters on it.
        Dim strSQL As String = GetAllVisaMoreSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcmNo2 _
                            , parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmKidNum, parAcmMonth, parAcmWordNum, parAcmPassFlag _
                            , parSMonth, parEMonth, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parOulYear _
                            , parPlanCode, parOulCode, parBgtSourceCode, parAcvBizCode, parAccKindCode, parAcvMemo, parAcvMoney _
                            , parAcvPrePayFlag, parAcvBgtYear, parAcvBgtMonth, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum, Nothing)
        Dim trn As SqlClient.SqlTransaction = Nothing

        ' The query text, no parameter list, the caller's connection, a Nothing transaction and -1
        ' are handed to GetDbTable, and its table is the result.
        GetAllVisaMoreDT = GetDbTable(strSQL, Nothing, parCn, trn, -1)
    End Function

End Class
