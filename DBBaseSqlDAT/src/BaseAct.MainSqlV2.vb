' Builds one SQL Server SELECT statement, as a string, for a single year. It reads document master
' rows (actMain, alias M) joined to their visa lines (actVisa, V), and left-joins sub-case rows
' (actMain1 M1 with actVisa1 V1). The visa-stage flag chooses the default column list, the join
' keys, the WHERE filters and the default ordering. Stages 0 and 1 read master columns, while
' stages 2 and 31 prefer sub-row values and fall back to the master through IsNull. Lookup tables
' are joined only when their alias appears in the text built so far, so a caller-supplied column
' list also drives the joins. Integer arguments are concatenated directly, string filter values
' pass through SqlLiteral, and the finished text is returned to the caller without being run here.
Imports MyLib
Imports DB.DbTool
Imports DB.BaseSql.DAT.BaseSqlAdapter
Imports DB.BaseSql.DAT.BaseTool
Imports System.Data.SqlClient
Imports DB.BaseSql.Model

Partial Public Class BaseAct

#Region "非公用SQL"

    ''' <summary>
    ''' 主檔 查詢(使用子案Union人名用)
    ''' </summary>
    Public Shared Function GetAllActMainSqlV2(ByVal parAcmYear As Integer,
                                          Optional ByVal parAcmKidNum As String = Nothing,
                                          Optional ByVal parAcmMonth As Integer = 0,
                                          Optional ByVal parAcmNo As Integer = -1,
                                          Optional ByVal parAcmWordNum As String = Nothing,
                                          Optional ByVal parAcmPassFlag As String = "-1",
                                          Optional ByVal parSMonth As Integer = 0,
                                          Optional ByVal parEMonth As Integer = 0,
                                          Optional ByVal parMarkUnitNo As String = Nothing,
                                          Optional ByVal parWorkUnitNo As String = Nothing,
                                          Optional ByVal parBgtUnitNo As String = Nothing,
                                          Optional ByVal parAcpPayNo As Integer = -1,
                                          Optional ByVal parAcvBgtYear As Integer = 0,
                                          Optional ByVal parAcvBgtMonth As Integer = 0,
                                          Optional ByVal parAcmNo1 As Integer = -1,
                                          Optional ByVal parSelectTxt As String = Nothing,
                                          Optional ByVal parWhereTxt As String = Nothing,
                                          Optional ByVal parOrderTxt As String = Nothing,
                                          Optional ByVal parVisaStageFlag As String = "0",
                                          Optional ByVal parBaseAcmKidNum As String = Nothing,
                                          Optional ByVal parAcmReadyFlag As String = Nothing,
                                          Optional ByVal parTableNameFlag As String = "") As String

        ' Assembles the statement in one pass: column list, the fixed FROM joins, optional lookup
        ' joins, the WHERE group and then ORDER BY. Arguments left at their defaults (Nothing, 0,
        ' -1 or "-1") add no filter, while parAcmYear is applied inside the join conditions
        ' whatever the stage.
        Dim selectTxt As String

        ' VB compares a Nothing string as equal to "", so an empty parSelectTxt also falls through
        ' to the stage default. The same holds for every other "<> Nothing" test in this method.
        If parSelectTxt <> Nothing Then
            ' A caller column list replaces the defaults entirely and must itself begin with
            ' SELECT. Any aliases it names (WD., BD., O., PN. and so on) still trigger the
            ' matching lookup joins below.
            selectTxt = parSelectTxt
        Else

            ' Only flags "0", "1" and "2" have a default column list here, so other stages, such
            ' as 31 or 32, depend on parSelectTxt for their columns.
            Select Case parVisaStageFlag
                Case "0" '公文
                    ' FullAcmWordNum resolves the effective case number as the top number, else
                    ' the source number, else the row's own number. The correlated subqueries
                    ' count payments, first-level payments and sub rows per year and number, and
                    ' take the first payment's group, count and other-payment word number.
                    ' acmRequireUserName prefers the sub row's value over the master's.
                    selectTxt = " SELECT Distinct  Top 100 Percent                  M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf _
                          & "               , M.acmMonth, M.acmDay " & vbCrLf _
                          & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf _
                          & "               , M.acmMarkUnitNo, M.acmWorkUnitNo  " & vbCrLf _
                          & "               , M.acmMarkUserNo" & vbCrLf _
                          & "               , M.acmProdLevelKind" & vbCrLf _
                          & "               , M.acmProdVisaKind " & vbCrLf _
                          & "               , M.acmProdKind " & vbCrLf _
                          & "               , M.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum, M.acmSourWordNum " & vbCrLf _
                          & "               , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As FullAcmWordNum " & vbCrLf _
                          & "               , M.acmWorkUserNo, M.acmMoney " & vbCrLf _
                          & "               , M.acmMemo, M.acmModifyUser  " & vbCrLf _
                          & "               , M.acmPassUser, M.acmPassDate " & vbCrLf _
                          & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                          & "               , M.acmPassFlag, M.acmMarkDate " & vbCrLf _
                          & "               , M.acmPassMoney, M.acmPassMemo " & vbCrLf _
                          & "               , (Select Count(*) From actPay1 PD1 Where PD1.acmYear= M.acmYear And PD1.acmNo=M.acmNo  ) As P1Counter " & vbCrLf _
                          & "               , (Select Top 1 acpGroupNo From actPay PD  Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpGroupNo " & vbCrLf _
                          & "               , (Select Top 1 acpPayCnt From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpPayCnt " & vbCrLf _
                          & "               , (Select Top 1 acpEtcPayWordNum From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo) As acpEtcPayWordNum " & vbCrLf _
                          & "               , (Select Count(*) From actMain1 M1D Where M1D.acmYear=M.acmYear and M1D.acmNo=M.acmNo  ) as M1Counter " & vbCrLf _
                          & "               , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo  ) as M2Counter " & vbCrLf _
                          & "               , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo ) as PCounter " & vbCrLf _
                          & "               , IsNull( M.acmBgtKind ,'0') As acmBgtKind  " & vbCrLf _
                          & "               , M.acmSubsidyCode, M.acmEmpNo, M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser, M.acmPayName " & vbCrLf _
                          & "               , M.acmVisaKindCode, VK.vskName, M.acmProdMethodCode,  PM.pcmName, M.acmEtcPayment  " & vbCrLf _
                          & "               , M.acmAutoBidFlag, M.acmAutoPrePayFlag, M.acmReadyFlag, M.acmProdDepCode, M.acmBaseItemsKindCode, M.acmSubMemo " & vbCrLf _
                          & "               , BI.baiName, M.acmPayHour As acpPayHour, M.acmReturnDate As acpReturnDate, M.acmPrePayDate As acpPrePayDate " & vbCrLf _
                          & "               , M.acmRequireDepCode, IsNull(M1.acmRequireUserName, M.acmRequireUserName) As acmRequireUserName " & vbCrLf _
                          & "               , (Select dptName From codDepartName Where dptCode =M.acmRequireDepCode) As acmRequireDepName " & vbCrLf _
                          & "               , M.acmCateGrpFlag, M.acmRequireDate " & vbCrLf
                Case "1" '會辦階段
                    ' Work unit and money prefer the co-handling row (actMainAss, alias MA) when
                    ' one exists. Otherwise money is the sum, within the year, of every master
                    ' whose effective case number equals this row's acmWordNum. For example, a
                    ' head row W with 20 and two rows whose acmTopWordNum is W with 100 and 50
                    ' give 170.
                    selectTxt = " SELECT Distinct Top 100 Percent                  M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf _
                         & "               , M.acmMonth, M.acmDay " & vbCrLf _
                         & "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf _
                         & "               , M.acmMarkUnitNo, IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf _
                         & "               , M.acmMarkUserNo" & vbCrLf _
                         & "               , M.acmProdLevelKind" & vbCrLf _
                         & "               , M.acmProdVisaKind " & vbCrLf _
                         & "               , M.acmProdKind " & vbCrLf _
                         & "               ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum, M.acmWordNumSubNo " & vbCrLf _
                         & "               , M.acmWorkUserNo, IsNull(MA.assMoney,(Select  Sum(acmMoney) From actMain MD Where MD.acmYear=M.acmyear and IsNull(IsNull(MD.acmTopWordNum , MD.acmSourWordNum),MD.acmWordNum)=M.acmWordNum)) As acmMoney " & vbCrLf _
                         & "               , M.acmMemo, M.acmModifyUser  " & vbCrLf _
                         & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                         & "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode  " & vbCrLf _
                         & "              , M.acmPassMoney, M.acmPassMemo, M.acmPassDate  " & vbCrLf
                    ' The sub-row and payment counters are fixed at 0 so the result still carries
                    ' these column names without running the counting subqueries.
                    selectTxt &= "              , 0 as M2Counter " & vbCrLf
                    selectTxt &= "              , 0 as PCounter " & vbCrLf
                    selectTxt &= "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  " & vbCrLf _
                         & "               , M.acmCateGrpFlag " & vbCrLf
                Case "2"  '**ChkVisaStatusV1
                    ' Each output row is one visa line, with sub-row (M1) values preferred and
                    ' master values as the fallback, and acmNo1 is 0 when the line has no matching
                    ' sub row. acmModifyUser takes the modifier of the most recent payment (by
                    ' acpModifyDTime) for that year, number and sub number, else the sub row's
                    ' modifier when there is one, else the master's.
                    selectTxt = " SELECT Distinct Top 100 percent                  IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo" & vbCrLf _
                         & "               , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf _
                         & "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf _
                         & "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf _
                         & "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf _
                         & "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf _
                         & "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf _
                         & "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf _
                         & "               ,  IsNull(M1.acmPassFlag, M.acmPassFlag) As acmPassFlag " & vbCrLf _
                         & "               ,  IsNull(M1.acmPassUser, M.acmPassUser) As acmPassUser " & vbCrLf _
                         & "               ,  IsNull(M1.acmPassDate, M.acmPassDate) As acmPassDate " & vbCrLf _
                         & "              ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf _
                         & "              , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  (Select  Sum(acmMoney) From actMain MD Where MD.acmYear=M.acmyear and IsNull(IsNull(MD.acmTopWordNum , MD.acmSourWordNum),MD.acmWordNum)=M.acmWordNum)) as acmMoney " & vbCrLf _
                         & "              , IsNull(M1.acmMemo, M.acmMemo) As acmMemo, IsNull(M1.acmSubMemo, M.acmSubMemo) As acmSubMemo  " & vbCrLf _
                         & "              , IsNull((Select Top 1 acpModifyUser From actPay PD Where PD.acmYear= IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And IsNull(PD.acmNo1, 0)= IsNull(M1.acmNo1,0) Order By acpModifyDTime Desc ) " & vbCrLf _
                         & "              , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) ) as acmModifyUser " & vbCrLf _
                         & "              , IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' M2Counter compares M2D.acmNo1 with M1.acmNo1 directly, so it is 0 when the
                    ' line has no sub row. PCounter wraps both sides in IsNull(...,0), so payments
                    ' without a sub number match a line whose acmNo1 is 0. Both counts skip rows
                    ' flagged as automatic bid or automatic prepayment.
                    selectTxt &= "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 And IsNull(M2D.acmAutoBidFlag,'0')='0'  ) as M2Counter " & vbCrLf _
                         & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  And IsNull(PD.acpAutoPrePayFlag,'0')='0'  ) as PCounter " & vbCrLf
                    ' Counts every payment of the document regardless of sub number or automatic
                    ' flags, as a total beside the filtered PCounter.
                    selectTxt &= "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as TimesCounter " & vbCrLf
                    selectTxt &= "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind "
                    selectTxt &= "              , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) As acmSubidyCode " & vbCrLf _
                         & "              , IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo, IsNull(M1.acmPayName, M.acmPayName) As acmPayName " & vbCrLf _
                         & "              , IsNull(M1.acmEtcPayment, M.acmEtcPayment) As acmEtcPayment " & vbCrLf _
                         & "              , IsNull(M1.acmAutoPrePayFlag, M.acmAutoPrePayFlag) As acmAutoPrePayFlag " & vbCrLf
                Case Else

            End Select
        End If

        ' M and V are inner-joined and limited to parAcmYear in the ON clause, and M1 likewise in
        ' its own clause. That keeps stages with no year test in WHERE to the one year.
        ' parTableNameFlag is appended to both visa table names: "" reads actVisa and actVisa1,
        ' and a suffix reads the like-named tables. The bracketed left join keeps masters that
        ' have no sub rows. M1 matches V1 on acmNoPrv when that is set, else on acmNo, and V1 is
        ' tied to V by year, number and visa number acvNo.
        selectTxt &= "  From (actMain M Join actVisa" & parTableNameFlag & " V ON M.acmYear=" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf _
                   & "        Left Join  " & vbCrLf _
                   & "         " & vbTab & "(actMain1 M1 Join actVisa1" & parTableNameFlag & " V1 On M1.acmYear=" & parAcmYear & " And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                   & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " & vbCrLf


        ' The MA join has to be appended before the WD step, because that step searches the text
        ' for "MA." to pick its join key. Only stage 1 gets this join.
        If selectTxt.IndexOf("MA.") > 0 AndAlso "1" = parVisaStageFlag Then  '要抓子文_資料表
            selectTxt &= "Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo " & vbCrLf
        End If


        '處理承辦單位(相關欄位)
        If selectTxt.IndexOf("WD.") > 0 Then
            ' Each lookup join below is added only when its alias followed by a dot appears in the
            ' text built so far, which includes the column list, the FROM clause and any join
            ' appended earlier.
            selectTxt &= " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            ' Stages 0 and 1, and flag 30, name the work unit from the master, or from MA when
            ' that join is present. Other stages prefer the sub row's unit. Because of OrElse,
            ' CDbl runs only when Val returns more than 1.
            If Val(parVisaStageFlag) <= 1 OrElse CDbl(parVisaStageFlag) = 30 Then
                If selectTxt.IndexOf("MA.") > 0 Then '要抓子文_資料表合併
                    selectTxt &= " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
                Else
                    selectTxt &= " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
                End If
            Else
                selectTxt &= " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If

        '處理預算單位(相關欄位)
        If selectTxt.IndexOf("BD.") > 0 Then
            selectTxt &= " LEFT OUTER JOIN codDepartName BD ON " & vbCrLf
            ' Stages 0 and 1 use the master's budget unit, else its work unit. Later stages try
            ' the sub row's budget unit, then its work unit, then the master's pair. This mirrors
            ' the acmBgtUnitNo column each default list returns.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
            Else
                selectTxt &= " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode " & vbCrLf
            End If
        End If


        '處理(超過半數，人員未用資料表)
        If selectTxt.IndexOf("O.") > 0 Then
            selectTxt &= " Left Join codOutlayCode O On " & vbCrLf
            ' Outlay codes are matched on code and on outlay year as the code version. Stages 0
            ' and 1 use the master visa line, with '' and 0 standing for missing values, and later
            ' stages prefer V1 over V.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
            Else
                selectTxt &= " IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End If
        End If


        If selectTxt.IndexOf("PN.") > 0 Then
            selectTxt &= " Left Join codPlanCode PN On " & vbCrLf
            ' Plan codes follow the same pattern, also versioned by acvOutlayYear.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                selectTxt &= " IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf & " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If
        End If


        If selectTxt.IndexOf("BO.") > 0 Then
            selectTxt &= " Left Join codBgtOrigin BO On " & vbCrLf
            ' Budget source is keyed by code alone, with the same stage rule for choosing V or V1.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                selectTxt &= " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If


        If selectTxt.IndexOf("K.") > 0 Then
            selectTxt &= " Left Join codAccKindName K On " & vbCrLf
            ' Account kind is keyed by code alone, with the same stage rule.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                selectTxt &= " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If

        If selectTxt.IndexOf("BZ.") > 0 Then
            selectTxt &= " Left Join codBizName BZ On " & vbCrLf
            ' Business codes are versioned by outlay year like outlay and plan codes.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                selectTxt &= " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If

        If selectTxt.IndexOf("VK.") > 0 Then
            selectTxt &= " Left Join codVisaKind VK On " & vbCrLf
            ' VK, PM and BI receive join conditions only for stages 0 and 1, which matches the
            ' stage 0 default list being the only one that names them.
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " M.acmVisaKindCode=VK.vskCode "
            End If
        End If

        If selectTxt.IndexOf("PM.") > 0 Then
            selectTxt &= " Left Join codProdMethod PM On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                selectTxt &= " M.acmProdMethodCode=PM.pcmCode "
            End If
        End If

        If selectTxt.IndexOf("BI.") > 0 Then
            selectTxt &= " Left Join codBaseItems BI On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                ' Base items are identified by two columns together: the product department code
                ' and the base items kind code.
                selectTxt &= " M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode "
            End If
        End If


        ' "1 = 1" lets every filter that follows be appended uniformly with a leading And.
        selectTxt &= "   WHERE 1 = 1  "

        Select Case parVisaStageFlag
            Case "0", "1"
                ' Stage 1 also requires the top and source numbers to be null or empty, keeping
                ' only masters that head their own case.
                selectTxt &= " And   M.acmYear =" & parAcmYear
                If "1" = parVisaStageFlag Then
                    selectTxt &= "  And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), '')=''" & vbCrLf
                End If
                ' Opens a group that is closed by the " )" appended just before ORDER BY, so
                ' parWhereTxt also lands inside it.
                selectTxt &= " And ( 1=1 " & vbCrLf
                ' parAcmPassFlag must convert to a number: the default "-1" skips the test, and 0
                ' or above filters on it. When both flags are given they are ORed. For example,
                ' pass "1" and ready "2" give And ( IsNull(M.acmPassFlag,'') ='1' Or
                ' IsNull(M.acmReadyFlag,'') ='2' ), where a null column compares as ''.
                If CDbl(parAcmPassFlag) > -1 OrElse parAcmReadyFlag <> Nothing Then   '決行狀態(只用在針對核准有無資料)
                    selectTxt &= " And ( " & vbCrLf
                    Dim tmpText As String = ""
                    If CDbl(parAcmPassFlag) > -1 Then    '決行狀態(只用在針對核准有無資料)
                        ' The first term finds tmpText empty and gets no leading Or, and the
                        ' second term is prefixed with one.
                        If tmpText <> Nothing Then tmpText &= " Or "
                        tmpText &= " IsNull(M.acmPassFlag,'') ='" & SqlLiteral(parAcmPassFlag) & "'" & vbCrLf
                    End If

                    If parAcmReadyFlag <> Nothing Then  '待辦階段
                        If tmpText <> Nothing Then tmpText &= " Or "
                        tmpText &= " IsNull(M.acmReadyFlag,'') ='" & SqlLiteral(parAcmReadyFlag) & "'" & vbCrLf
                    End If
                    selectTxt &= tmpText & "  ) " & vbCrLf
                End If

                '有NO帶NO
                If parAcmNo > -1 Then
                    selectTxt &= " And  M.acmNo =" & parAcmNo & vbCrLf
                End If

                If parAcmKidNum <> Nothing Then
                    selectTxt &= " And M.acmKidNum='" & SqlLiteral(parAcmKidNum) & "'" & vbCrLf
                End If

                If parAcmMonth > 0 Then
                    selectTxt &= " And  M.acmMonth  = " & parAcmMonth & vbCrLf
                End If

                ' Bounds are inclusive and combine with parAcmMonth. For example, parSMonth 3 with
                ' parEMonth 5 keeps months 3, 4 and 5.
                If parSMonth > 0 Then
                    selectTxt &= " And M.acmMonth >= " & parSMonth
                End If

                If parEMonth > 0 Then
                    selectTxt &= " And  M.acmMonth <= " & parEMonth
                End If

                If "1" = parVisaStageFlag Then
                    ' Stage 1 filters on the co-handling unit when an MA row exists, matching the
                    ' acmWorkUnitNo column it returns.
                    If parWorkUnitNo <> Nothing Then
                        selectTxt &= " And  IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  = '" & SqlLiteral(parWorkUnitNo) & "'" & vbCrLf
                    End If
                Else
                    If parWorkUnitNo <> Nothing Then
                        selectTxt &= " And  M.acmWorkUnitNo  = '" & SqlLiteral(parWorkUnitNo) & "'" & vbCrLf
                    End If
                End If

                '預算單位
                If parBgtUnitNo <> Nothing Then
                    ' Tries the visa line's department code, then the master's budget unit, then
                    ' its work unit. For example, a null acvBgtDepCode with acmBgtUnitNo 'A'
                    ' compares 'A' with the argument.
                    selectTxt &= " And IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  ='" & SqlLiteral(parBgtUnitNo) & "'" & vbCrLf
                End If

                '案號
                If parVisaStageFlag = "0" Then
                    If parAcmWordNum <> Nothing Then
                        selectTxt &= "  And M.acmWordNum='" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf
                    End If
                Else
                    If parAcmWordNum <> Nothing Then
                        selectTxt &= "  And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf
                    End If
                End If

            Case "2"
                ' Stage 2 takes the year, number, kid number, month and unit tests from the sub
                ' row when present, else from the master.
                selectTxt &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                selectTxt &= " And ( 1=1 " & vbCrLf
                If CDbl(parAcmPassFlag) > -1 OrElse parAcmReadyFlag <> Nothing Then   '決行狀態(只用在針對核准有無資料)
                    selectTxt &= " And ( " & vbCrLf
                    Dim tmpText As String = ""
                    If CDbl(parAcmPassFlag) > -1 Then    '決行狀態(只用在針對核准有無資料)
                        If tmpText <> Nothing Then tmpText &= " Or "
                        ' NullIf treats an empty sub-row pass flag as missing, so the master's
                        ' flag decides. If both are null the comparison is not true and the row is
                        ' dropped.
                        tmpText &= " IsNull(NullIF(M1.acmPassFlag, ''), M.acmPassFlag) ='" & SqlLiteral(parAcmPassFlag) & "'" & vbCrLf
                    End If

                    If parAcmReadyFlag <> Nothing Then  '待辦階段
                        If tmpText <> Nothing Then tmpText &= " Or "
                        tmpText &= " IsNull(IsNull(M1.acmReadyFlag, M.acmReadyFlag),'') ='" & SqlLiteral(parAcmReadyFlag) & "'" & vbCrLf
                    End If
                    selectTxt &= tmpText & "  ) " & vbCrLf
                End If


                If parAcmNo > -1 Then
                    selectTxt &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                End If

                If parAcmKidNum <> Nothing Then
                    selectTxt &= " And IsNull(M1.acmKidNum, M.acmKidNum)='" & SqlLiteral(parAcmKidNum) & "'" & vbCrLf
                End If

                If parAcmMonth > 0 Then
                    selectTxt &= " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If

                If parAcmWordNum <> Nothing Then
                    ' The case-number filter always uses the master's effective number, never a
                    ' sub-row column.
                    selectTxt &= "  And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf
                End If

                If parSMonth > 0 Then
                    selectTxt &= " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If

                If parEMonth > 0 Then
                    selectTxt &= " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If

                If parWorkUnitNo <> Nothing Then
                    selectTxt &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & SqlLiteral(parWorkUnitNo) & "'" & vbCrLf
                End If

                '預算單位
                If parBgtUnitNo <> Nothing Then
                    ' Tries the sub row's chain first (visa department, budget unit, work unit)
                    ' and then the same chain on the master.
                    selectTxt &= " And IsNull(IsNull(V1.acvBgtDepCode, IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & SqlLiteral(parBgtUnitNo) & "'" & vbCrLf
                End If

                ' Passing 0 selects visa lines without a sub row, since a missing V1.acmNo1 is
                ' read as 0.
                If parAcmNo1 > -1 Then
                    selectTxt &= " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If
            ' Stage 31 uses the same filters as stage 2 but has no ready-flag test. Its budget
            ' test tries both visa department codes (V1, then V) before any unit column.
            Case "31" '撥款
                selectTxt &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                selectTxt &= " And ( 1=1 " & vbCrLf
                If CDbl(parAcmPassFlag) > -1 Then   '決行狀態(只用在針對核准有無資料)
                    selectTxt &= "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & SqlLiteral(parAcmPassFlag) & "') " & vbCrLf
                End If

                If parAcmNo > -1 Then
                    selectTxt &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                End If

                If parAcmKidNum <> Nothing Then
                    selectTxt &= " And IsNull(M1.acmKidNum, M.acmKidNum)='" & SqlLiteral(parAcmKidNum) & "'" & vbCrLf
                End If

                If parAcmMonth > 0 Then
                    selectTxt &= " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If

                If parAcmWordNum <> Nothing Then
                    selectTxt &= "  And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf
                End If

                If parSMonth > 0 Then
                    selectTxt &= " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If

                If parEMonth > 0 Then
                    selectTxt &= " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If

                If parWorkUnitNo <> Nothing Then
                    selectTxt &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & SqlLiteral(parWorkUnitNo) & "'" & vbCrLf
                End If

                '預算單位
                If parBgtUnitNo <> Nothing Then
                    selectTxt &= " And  IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & SqlLiteral(parBgtUnitNo) & "'" & vbCrLf
                End If

                If parAcmNo1 > -1 Then
                    selectTxt &= " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If

            ' Stage 32 only opens the group. The year comes from the FROM clause alone, and any
            ' further filtering must come from parWhereTxt.
            Case "32" '抽查
                selectTxt &= " And ( 1=1 " & vbCrLf
            Case Else
        End Select

        ' parWhereTxt is appended as given, inside the open group, so it has to begin with And or
        ' Or. Its values do not pass through SqlLiteral.
        If parWhereTxt <> Nothing Then  '(使用select 之Union後在抓一次) (主要是TAB2 抓MAIN1.要用的作為篩選的片段)
            selectTxt &= parWhereTxt & vbCrLf
        End If

        selectTxt &= " )  Order by "

        ' parOrderTxt replaces the default ordering entirely and supplies everything after "Order
        ' by".
        If parOrderTxt <> Nothing Then
            selectTxt &= parOrderTxt
        Else

            Select Case parVisaStageFlag
                Case "0" '公文
                    ' Sorts by year, then effective case number descending, then document number,
                    ' which places rows of the same case next to each other.
                    selectTxt &= " M.acmYear, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) Desc, M.acmNo "
                Case "1" '會辦階段
                    selectTxt &= " M.acmYear,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) Desc, M.acmNo "
                Case "2" '**ChkVisaStatusV1
                    ' Adds the sub number in descending order, so a document's highest sub row
                    ' comes first.
                    selectTxt &= " M.acmYear,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) Desc, M.acmNo, M1.acmNo1 Desc "
                Case Else
            End Select
        End If

        Return selectTxt

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal, for example A'B
    ''' becomes A''B. Nothing is returned unchanged and concatenates as an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

#End Region

End Class
