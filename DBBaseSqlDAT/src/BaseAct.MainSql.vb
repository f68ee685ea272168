Imports Tools
Imports DbTools.MyDbTools

Partial Public Class BaseAct


    ''' <summary>
    ''' Builds and returns the text of one SQL Server SELECT, without running it, over actMain
    ''' records joined to their visa rows for one year. parVisaStageFlag drives the whole build. It
    ''' picks the built-in column list and whether the visa join follows the previous-number link.
    ''' For stages above zero it also adds the grouped word-number subquery X and the
    ''' actMain1/actVisa1 sub-record join. It then chooses which filter set goes into the WHERE
    ''' clause and what the default ordering is. Lookup joins are appended only when their alias
    ''' already appears in the text, so a custom select list can pull one in by naming it. Each
    ''' filter is skipped at its default value (-1, 0, Nothing or empty). parWhereTxt and
    ''' parOrderTxt are appended as given.
    ''' </summary>
    Public Shared Function GetAllActMainSql( _
                              ByVal parAcmYear As Integer, _
                              Optional ByVal parAcmKidNum As String = Nothing, _
                              Optional ByVal parAcmMonth As Integer = 0, _
                              Optional ByVal parAcmNo As Integer = -1, _
                              Optional ByVal parAcmWordNum As String = Nothing, _
                              Optional ByVal parAcmPassFlag As String = "-1", _
                              Optional ByVal parSMonth As Integer = 0, _
                              Optional ByVal parEMonth As Integer = 0, _
                              Optional ByVal parMarkUnitNo As String = Nothing, _
                              Optional ByVal parWorkUnitNo As String = Nothing, _
                              Optional ByVal parBgtUnitNo As String = Nothing, _
                              Optional ByVal parAcpPayNo As Integer = -1, _
                              Optional ByVal parAcvBgtYear As Integer = 0, _
                              Optional ByVal parAcvBgtMonth As Integer = 0, _
                              Optional ByVal parAcmNo1 As Integer = -1, _
                              Optional ByVal parSelectTxt As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing, _
                              Optional ByVal parVisaStageFlag As String = "0", _
                              Optional ByVal parBaseAcmKidNum As String = Nothing, _
                              Optional ByVal parAcmReadyFlag As String = Nothing, _
                              Optional ByVal parTableNameFlag As String = "") As String

        Dim vSQL As String
        Dim vSQLWhere As String

        ' Single quotes are doubled so that these values can sit inside the quoted SQL literals
        ' built below. A value such as O'Neil becomes O''Neil. Numeric parameters are concatenated
        ' directly and need no escaping.
        If parAcmKidNum IsNot Nothing Then parAcmKidNum = parAcmKidNum.Replace("'", "''")
        If parAcmWordNum IsNot Nothing Then parAcmWordNum = parAcmWordNum.Replace("'", "''")
        If parWorkUnitNo IsNot Nothing Then parWorkUnitNo = parWorkUnitNo.Replace("'", "''")
        If parBgtUnitNo IsNot Nothing Then parBgtUnitNo = parBgtUnitNo.Replace("'", "''")
        If parBaseAcmKidNum IsNot Nothing Then parBaseAcmKidNum = parBaseAcmKidNum.Replace("'", "''")
        If parAcmReadyFlag IsNot Nothing Then parAcmReadyFlag = parAcmReadyFlag.Replace("'", "''")

        '   *** Load SelectTxt ***
        If parSelectTxt IsNot Nothing Then
            ' A caller-supplied select text replaces the whole column list and must include the
            ' SELECT keyword itself. The FROM, join, WHERE and ORDER parts are still built around
            ' it, so any alias it uses must be one this method joins.
            vSQL = parSelectTxt
        Else
            ' Stage "0" reads main records directly. Stage "1" reports money from the grouped
            ' subquery X and from assignment rows. Stage "2" prefers actMain1 sub-record values
            ' over main-record values. Stage "31" has no built-in column list here, so its columns
            ' come only from parSelectTxt.
            Select Case parVisaStageFlag
                Case "0"
                    ' The correlated subqueries count or sample related actPay, actPay1, actMain1
                    ' and actMain2 rows per year and acmNo. FullAcmWordNum shows the top word
                    ' number if present, else the source word number, else the record's own word
                    ' number.
                    vSQL = " SELECT Distinct  Top 100 Percent   " & _
                             "               M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf & _
                             "               , M.acmMonth, M.acmDay " & vbCrLf & _
                             "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf & _
                             "               , M.acmMarkUnitNo, M.acmWorkUnitNo  " & vbCrLf & _
                             "               , M.acmMarkUserNo" & vbCrLf & _
                             "               , M.acmProdLevelKind" & vbCrLf & _
                             "               , M.acmProdVisaKind " & vbCrLf & _
                             "               , M.acmProdKind " & vbCrLf & _
                             "               , M.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum, M.acmSourWordNum " & vbCrLf & _
                             "               , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As FullAcmWordNum " & vbCrLf & _
                             "               , M.acmWorkUserNo, M.acmMoney " & vbCrLf & _
                             "               , M.acmMemo, M.acmModifyUser  " & vbCrLf & _
                             "               , M.acmPassUser, M.acmPassDate " & vbCrLf & _
                             "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf & _
                             "               , M.acmPassFlag, M.acmMarkDate " & vbCrLf & _
                             "               , M.acmPassMoney, M.acmPassMemo " & vbCrLf & _
                             "               , (Select Count(*) From actPay1 PD1 Where PD1.acmYear= M.acmYear And PD1.acmNo=M.acmNo  ) As P1Counter " & vbCrLf & _
                             "               , (Select Top 1 acpGroupNo From actPay PD  Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpGroupNo " & vbCrLf & _
                             "               , (Select Top 1 acpPayCnt From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=M.acmNo  ) As acpPayCnt " & vbCrLf & _
                             "               , (Select Top 1 acpEtcPayWordNum From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo) As acpEtcPayWordNum " & vbCrLf & _
                             "               , (Select Count(*) From actMain1 M1D Where M1D.acmYear=M.acmYear and M1D.acmNo=M.acmNo  ) as M1Counter " & vbCrLf & _
                             "               , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo  ) as M2Counter " & vbCrLf & _
                             "               , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo ) as PCounter " & vbCrLf & _
                             "               , IsNull( M.acmBgtKind ,'0') As acmBgtKind  " & vbCrLf & _
                             "               , M.acmSubsidyCode, M.acmEmpNo, M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser, M.acmPayName " & vbCrLf & _
                             "               , M.acmVisaKindCode, VK.vskName, M.acmProdMethodCode,  PM.pcmName, M.acmEtcPayment  " & vbCrLf & _
                             "               , M.acmAutoBidFlag, M.acmAutoPrePayFlag, M.acmReadyFlag, M.acmProdDepCode, M.acmBaseItemsKindCode, M.acmSubMemo " & vbCrLf & _
                             "               , BI.baiName, M.acmPayHour As acpPayHour, M.acmReturnDate As acpReturnDate, M.acmPrePayDate As acpPrePayDate " & vbCrLf & _
                             "               , M.acmRequireDepCode, acmRequireUserName, (Select dptName From codDepartName Where dptCode =M.acmRequireDepCode) As acmRequireDepName " & vbCrLf & _
                             "               , M.acmCateGrpFlag, M.acmRequireDate, M.acmSelfProdFlag " & vbCrLf & _
                             "               , M.acmReserveFlag, M.acmReserveWordNum " & vbCrLf & _
                             "               , M.acmActKind ,M.acmPayeeNo, M.acmExt , M.acmFimPK, M.acmFormName, M.acmAddInMisFlag, M.BPMAccount, M.BPMDisplayName " & vbCrLf
                Case "1" '草擬中--->校級
                    ' Money comes from an assignment row (MA) when one exists, otherwise from the
                    ' group total in X. The work unit is likewise overridden by MA. Because this
                    ' text contains "MA.", the actMainAss join is added further down.
                    vSQL = " SELECT Distinct Top 100 Percent   " & _
                             "               M.acmYear, M.acmNo, M.acmKidNum " & vbCrLf & _
                             "               , M.acmMonth, M.acmDay " & vbCrLf & _
                             "               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  " & vbCrLf & _
                             "               , M.acmMarkUnitNo, IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf & _
                             "               , M.acmMarkUserNo" & vbCrLf & _
                             "               , M.acmProdLevelKind" & vbCrLf & _
                             "               , M.acmProdVisaKind " & vbCrLf & _
                             "               , M.acmProdKind " & vbCrLf & _
                             "               , X.acmWordNum, M.acmWordNumSubNo " & vbCrLf & _
                             "               , M.acmWorkUserNo, IsNull(MA.assMoney,X.acmMoney) As acmMoney " & vbCrLf & _
                             "               , M.acmMemo, M.acmModifyUser  " & vbCrLf & _
                             "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf & _
                             "               , M.acmPassFlag, M.acmMarkDate, M.acmSubsidyCode  " & vbCrLf & _
                             "              , M.acmPassMoney, M.acmPassMemo, M.acmPassDate, M.acmSelfProdFlag  " & vbCrLf
                    ' Stage 1 does not compute these counters and returns constant zeros, so
                    ' result sets from different stages keep the same column names.
                    vSQL = vSQL & "              , 0 as M2Counter " & vbCrLf
                    vSQL = vSQL & "              , 0 as PCounter " & vbCrLf
                    vSQL = vSQL & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind, M.acmEmpNo  " & vbCrLf & _
                             "               , M.acmCateGrpFlag " & vbCrLf
                    ' This sums the money of every actMain1 sub-record under the same year and
                    ' acmNo. If there are no sub-records, the sum is null.
                    vSQL = vSQL & "              ,  (Select Sum(acmMoney) From actMain1 M1D Where M1D.acmYear=M.acmYear And M1D.acmNo=M.acmNo) As TotalSubApplyMoney  " & vbCrLf
                Case "2" '校級--->業務
                    ' Each column takes the actMain1 sub-record value when the left join found one
                    ' and falls back to the main record otherwise. The kind columns switch on
                    ' whether M1.acmNo1 is null, so a sub-record's kind is used whole rather than
                    ' field by field.
                    vSQL = " SELECT Distinct Top 100 percent   " & _
                             "               IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo" & vbCrLf & _
                             "               , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf & _
                             "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf & _
                             "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf & _
                             "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf & _
                             "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                             "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf & _
                             "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf & _
                             "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf & _
                             "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf & _
                             "               ,  IsNull(M1.acmPassFlag, M.acmPassFlag) As acmPassFlag " & vbCrLf & _
                             "               ,  IsNull(M1.acmPassUser, M.acmPassUser) As acmPassUser " & vbCrLf & _
                             "               ,  IsNull(M1.acmPassDate, M.acmPassDate) As acmPassDate " & vbCrLf & _
                             "              , X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf & _
                             "              , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  X.acmMoney) as acmMoney " & vbCrLf & _
                             "              , IsNull(M1.acmMemo, M.acmMemo) As acmMemo, IsNull(M1.acmSubMemo, M.acmSubMemo) As acmSubMemo  " & vbCrLf & _
                             "              , IsNull((Select Top 1 acpModifyUser From actPay PD Where PD.acmYear= IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And IsNull(PD.acmNo1, 0)= IsNull(M1.acmNo1,0) Order By acpModifyDTime Desc ) " & vbCrLf & _
                             "              , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) ) as acmModifyUser " & vbCrLf & _
                             "              , IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
                    ' M2Counter counts only actMain2 rows of the same sub-number that are not
                    ' auto-bid, with a null flag counting as '0'. PCounter counts payments matched
                    ' on sub-number, with null treated as 0 on both sides, and excludes
                    ' auto-prepay payments.
                    vSQL = vSQL & "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 And IsNull(M2D.acmAutoBidFlag,'0')='0'  ) as M2Counter " & vbCrLf & _
                             "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  And IsNull(PD.acmAutoPrePayFlag,'0')='0'  ) as PCounter " & vbCrLf
                    ' TimesCounter ignores sub-numbers and flags and counts every payment of the
                    ' main record.
                    vSQL = vSQL & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as TimesCounter " & vbCrLf
                    ' No line break is added after this fragment, but the next fragment starts
                    ' with a comma, so the column list stays valid.
                    vSQL = vSQL & "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind "
                    vSQL = vSQL & "              , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) As acmSubidyCode " & vbCrLf & _
                             "              , IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo, IsNull(M1.acmPayName, M.acmPayName) As acmPayName " & vbCrLf & _
                             "              , IsNull(M1.acmEtcPayment, M.acmEtcPayment) As acmEtcPayment " & vbCrLf & _
                             "              , IsNull(M1.acmAutoPrePayFlag, M.acmAutoPrePayFlag) As acmAutoPrePayFlag " & vbCrLf & _
                             "              , IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag) As acmCateGrpFlag " & vbCrLf & _
                             "              , IsNull(M1.acmSelfProdFlag, M.acmSelfProdFlag) As acmSelfProdFlag " & vbCrLf
                    ' TotalBidMoney sums actMain2 money for the effective year, number and
                    ' sub-number. A missing sub-record is taken as sub-number 0.
                    vSQL = vSQL & "              ,  (Select Sum(acmMoney) From actMain2 M2D Where M2D.acmYear= IsNull(M1.acmYear, M.acmYear) And M2D.acmNo=IsNull(M1.acmNo, M.acmNo) And M2D.acmNo1=IsNull(M1.acmNo1,0)) As TotalBidMoney  " & vbCrLf
            End Select
        End If
        '   *** Load Table ***
        If Val(parVisaStageFlag) > 0 Then
            ' From stage 1 on, a visa row links to a main record through acmNoPrv when it is set.
            ' This lets a visa carried over from a previous number still attach to that main
            ' record. parTableNameFlag is appended to the visa table name to pick a variant table.
            vSQL = vSQL & "  FROM (actMain M Join actVisa" & parTableNameFlag & " V ON M.acmYear = V.acmYear AND IsNull(V.acmNoPrv, V.acmNo) = M.acmNo)  " & vbCrLf
        Else
            ' The Else branch also covers any flag whose numeric value is not above zero.
            vSQL = vSQL & "  FROM (actMain M Join actVisa" & parTableNameFlag & " V ON M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        End If

        ' This collects the pass-flag and ready-flag tests for the grouped subquery so that they
        ' can be joined with Or.
        Dim vGroupWhere As String
        If Val(parVisaStageFlag) > 0 Then
            ' X groups all actMain rows of the year by their top word number, then source word
            ' number, then own word number, and sums their money. NULLIF makes a blank top or
            ' source number count as missing. Example: row A has acmWordNum W1 and money 100, and
            ' row B has top number W1 and money 50. Both fall in group W1 with a total of 150. A
            ' main row joins X only when its own acmWordNum equals a group key.
            vSQL = vSQL & " Join (  " & vbCrLf & _
                             "                 SELECT  " & vbCrLf & _
                             "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf & _
                             "                                   , Z.acmYear, Sum(Z.acmMoney) as acmMoney    " & vbCrLf & _
                             "                         FROM actMain Z    " & vbCrLf & _
                             "                         Where  Z.acmYear = " & parAcmYear & vbCrLf
            ' Because VB compares strings against Nothing as against "", an empty ready flag is
            ' treated as absent. A pass flag of "-1", the default, turns that test off.
            If parAcmPassFlag > -1 Or parAcmReadyFlag <> Nothing Then
                vSQL = vSQL & " And ( " & vbCrLf
                vGroupWhere = ""
                If parAcmPassFlag > -1 Then
                    ' Only conditions after the first get the Or prefix. With both flags given, a
                    ' row passes when either flag matches. Inside the subquery, a null flag counts
                    ' as '0'.
                    If vGroupWhere <> Nothing Then
                        vGroupWhere = vGroupWhere & " Or "
                    End If
                    vGroupWhere = vGroupWhere & " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
                End If

                If parAcmReadyFlag <> Nothing Then
                    If vGroupWhere <> Nothing Then
                        vGroupWhere = vGroupWhere & " Or "
                    End If
                    vGroupWhere = vGroupWhere & " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag & "'" & vbCrLf
                End If
                vSQL = vSQL & vGroupWhere & "  ) " & vbCrLf
            End If

            ' The kid-number limit on the grouped rows is applied only at stage 1, because this
            ' whole block runs only above stage 0. A non-Nothing parBaseAcmKidNum takes
            ' precedence. If it is passed as "", the kid filter is dropped here even when
            ' parAcmKidNum is set.
            If parVisaStageFlag <= 1 Then
                If parBaseAcmKidNum IsNot Nothing Then
                    If parBaseAcmKidNum <> "" Then
                        vSQL = vSQL & " And Z.acmKidNum ='" & parBaseAcmKidNum & "'" & vbCrLf
                    End If
                Else
                    If parAcmKidNum <> Nothing Then
                        vSQL = vSQL & " And Z.acmKidNum ='" & parAcmKidNum & "'" & vbCrLf
                    End If
                End If
            End If

            ' The GROUP BY repeats the key expression of the select list exactly. X then matches M
            ' on word number and year, which limits the stage 1 and 2 rows to records that head a
            ' word-number group.
            vSQL = vSQL & "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf & _
                         "          ) X On    " & vbCrLf & _
                         "                      X.acmWordNum = M.acmWordNum  " & vbCrLf & _
                         "            AND X.acmyear = M.acmYear      "

            ' Each visa row is paired with the actVisa1 row that has the same year, effective main
            ' number and acvNo, and through it with its actMain1 sub-record. This is a left join,
            ' so when no sub-visa exists, M1 and V1 are null and the IsNull fallbacks above use
            ' the main record.
            vSQL = vSQL & " Left Join  " & vbCrLf & _
                         "         " & vbTab & "(actMain1 M1 Join actVisa1" & parTableNameFlag & " V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf & _
                         "              On V1.acmYear=V.acmYear And IsNull(V1.acmNoPrv, V1.acmNo)=IsNull(V.acmNoPrv, V.acmNo) And V1.acvNo=V.acvNo "
        End If

        ' The assignment join is added only for stage 1 and only when the text already refers to
        ' MA. Later code tests for "MA." again when writing the work-unit join, so this join must
        ' come first.
        If vSQL.IndexOf("MA.") > 0 AndAlso parVisaStageFlag = "1" Then
            vSQL &= "Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo"
        End If

        ' Each lookup join below is added only if its alias followed by a dot appears somewhere in
        ' the text built so far. This is a plain substring test, so an alias named in parSelectTxt
        ' is enough to pull the join in.
        If vSQL.IndexOf("WD.") > 0 Then
            vSQL = vSQL & " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            ' Stages 0 and 1, and the value 30, name the department from the main record's work
            ' unit, or from the assigned unit when MA is present. Later stages prefer the
            ' sub-record's unit.
            If Val(parVisaStageFlag) <= 1 OrElse parVisaStageFlag = 30 Then
                If vSQL.IndexOf("MA.") > 0 Then
                    vSQL = vSQL & " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
                Else
                    vSQL = vSQL & " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
                End If
            Else
                vSQL = vSQL & " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If
        ' The budget department resolves in this order: the budget unit, then the work unit. From
        ' stage 2, the sub-record's pair is tried before the main record's pair.
        If vSQL.IndexOf("BD.") > 0 Then
            vSQL = vSQL & " LEFT OUTER JOIN codDepartName BD ON " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
            Else
                vSQL = vSQL & " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode " & vbCrLf
            End If
        End If
        ' The outlay, plan and business code tables are keyed by code and code version. The visa's
        ' outlay year serves as the version: a null year becomes 0 at stages 0–1, and V1's value
        ' is preferred at later stages.
        If vSQL.IndexOf("O.") > 0 Then
            vSQL = vSQL & " Left Join codOutlayCode O On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf & _
                              " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
            Else
                vSQL = vSQL & " IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & _
                              " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End If
        End If
        If vSQL.IndexOf("PN.") > 0 Then
            vSQL = vSQL & " Left Join codPlanCode PN On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf & _
                              " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                vSQL = vSQL & " IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf & _
                              " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If

        End If
        If vSQL.IndexOf("BO.") > 0 Then
            vSQL = vSQL & " Left Join codBgtOrigin BO On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                vSQL = vSQL & " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If
        If vSQL.IndexOf("K.") > 0 Then
            vSQL = vSQL & " Left Join codAccKindName K On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                vSQL = vSQL & " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If
        If vSQL.IndexOf("BZ.") > 0 Then
            vSQL = vSQL & " Left Join codBizName BZ On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf & _
                              " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                vSQL = vSQL & " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf & _
                              " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If
        ' The visa kind, production method and base item joins carry an ON condition only for
        ' stages 0 and 1.
        If vSQL.IndexOf("VK.") > 0 Then
            vSQL = vSQL & " Left Join codVisaKind VK On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " M.acmVisaKindCode=VK.vskCode "
            End If
        End If
        If vSQL.IndexOf("PM.") > 0 Then
            vSQL = vSQL & " Left Join codProdMethod PM On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " M.acmProdMethodCode=PM.pcmCode "
            End If
        End If
        '基礎言目
        If vSQL.IndexOf("BI.") > 0 Then
            vSQL = vSQL & " Left Join codBaseItems BI On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                vSQL = vSQL & " M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode "
            End If
        End If
        '   *** Load Where ***
        vSQL = vSQL & "   WHERE 1 = 1  "
        ' Stages "0" and "1" filter directly on main-record columns. Stages "2" and "31" filter on
        ' the sub-record value with a fallback to the main record. The clause opened here with "(
        ' 1=1" is closed just before ORDER BY, so parWhereTxt lands inside it.
        Select Case parVisaStageFlag
            Case "0", "1"
                vSQL = vSQL & " And   M.acmYear =" & parAcmYear
                vSQL = vSQL & " And ( 1=1 " & vbCrLf
                ' Unlike the grouped subquery, a null flag here becomes '' rather than '0'. A pass
                ' flag of '0' therefore matches null-flag groups in X but not null-flag rows at
                ' this level.
                If parAcmPassFlag > -1 Or parAcmReadyFlag <> Nothing Then
                    vSQL = vSQL & " And ( " & vbCrLf
                    Dim vSubWhere As String = ""
                    If parAcmPassFlag > -1 Then
                        If vSubWhere <> Nothing Then
                            vSubWhere = vSubWhere & " Or "
                        End If
                        vSubWhere = vSubWhere & " IsNull(M.acmPassFlag,'') ='" & parAcmPassFlag & "'" & vbCrLf
                    End If

                    If parAcmReadyFlag <> Nothing Then
                        If vSubWhere <> Nothing Then
                            vSubWhere = vSubWhere & " Or "
                        End If
                        vSubWhere = vSubWhere & " IsNull(M.acmReadyFlag,'') ='" & parAcmReadyFlag & "'" & vbCrLf
                    End If
                    vSQL = vSQL & vSubWhere & "  ) " & vbCrLf
                End If

                ' acmNo 0 is a real filter value, because only values below zero switch this
                ' filter off.
                If parAcmNo > -1 Then
                    vSQL = vSQL & " And  M.acmNo =" & parAcmNo & vbCrLf
                End If
                If parAcmKidNum <> Nothing Then
                    vSQL = vSQL & " And M.acmKidNum='" & parAcmKidNum & "'" & vbCrLf
                End If
                ' An exact month and a month range can be given together, and all of them are
                ' applied. For example, SMonth 3 and EMonth 6 keep months 3 to 6.
                If parAcmMonth > 0 Then
                    vSQL = vSQL & " And  M.acmMonth  = " & parAcmMonth & vbCrLf
                End If
                If parSMonth > 0 Then
                    vSQL = vSQL & " And M.acmMonth >= " & parSMonth
                End If
                If parEMonth > 0 Then
                    vSQL = vSQL & " And  M.acmMonth <= " & parEMonth
                End If
                ' Stage 1 matches the work unit on the assigned unit when an assignment row
                ' exists. This relies on the actMainAss join added earlier.
                If parVisaStageFlag = "1" Then  '校級
                    If parWorkUnitNo <> Nothing Then
                        vSQL = vSQL & " And  IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                Else
                    If parWorkUnitNo <> Nothing Then
                        vSQL = vSQL & " And  M.acmWorkUnitNo  = '" & parWorkUnitNo & "'" & vbCrLf
                    End If
                End If
                If parBgtUnitNo <> Nothing Then
                    ' The budget unit is taken from the visa's budget department first, then the
                    ' main record's budget unit, then its work unit. A row with no visa department
                    ' and no budget unit is therefore matched on its work unit.
                    vSQL = vSQL & " And IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  ='" & parBgtUnitNo & "'" & vbCrLf
                End If

                ' Stage 0 matches the record's own word number. Stage 1 matches the group key from
                ' X, so a word number there selects every main record in that group.
                If parVisaStageFlag = "0" Then
                    If parAcmWordNum <> Nothing Then
                        vSQL = vSQL & "  And M.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                Else
                    If parAcmWordNum <> Nothing Then
                        vSQL = vSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                    End If
                End If
            Case "2"
                ' From here on, each column test resolves to the sub-record value when a
                ' sub-record exists and to the main record otherwise.
                vSQL = vSQL & " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                vSQL = vSQL & " And ( 1=1 " & vbCrLf
                If parAcmPassFlag > -1 Or parAcmReadyFlag <> Nothing Then
                    vSQL = vSQL & " And ( " & vbCrLf
                    Dim vSubWhere As String = ""
                    If parAcmPassFlag > -1 Then
                        If vSubWhere <> Nothing Then
                            vSubWhere = vSubWhere & " Or "
                        End If
                        ' NULLIF turns a blank sub-record pass flag into null, so the main
                        ' record's flag decides. A null ready flag on both records compares as ''.
                        vSubWhere = vSubWhere & " IsNull(NullIF(M1.acmPassFlag, ''), M.acmPassFlag) ='" & parAcmPassFlag & "'" & vbCrLf
                    End If

                    If parAcmReadyFlag <> Nothing Then
                        If vSubWhere <> Nothing Then
                            vSubWhere = vSubWhere & " Or "
                        End If
                        vSubWhere = vSubWhere & " IsNull(IsNull(M1.acmReadyFlag, M.acmReadyFlag),'') ='" & parAcmReadyFlag & "'" & vbCrLf
                    End If
                    vSQL = vSQL & vSubWhere & "  ) " & vbCrLf
                End If

                If parAcmNo > -1 Then
                    vSQL = vSQL & " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                End If
                If parAcmKidNum <> Nothing Then
                    vSQL = vSQL & " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    vSQL = vSQL & " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If
                If parAcmWordNum <> Nothing Then
                    vSQL = vSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    vSQL = vSQL & " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If
                If parEMonth > 0 Then
                    vSQL = vSQL & " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If parWorkUnitNo <> Nothing Then
                    vSQL = vSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If parBgtUnitNo <> Nothing Then
                    ' The budget unit falls back in this order: the sub-visa's department, then
                    ' the sub-record's budget or work unit, then the same three sources on the
                    ' main side.
                    vSQL = vSQL & " And IsNull(IsNull(V1.acvBgtDepCode, IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                ' A sub-number of 0 selects visa rows that have no sub-visa, because null
                ' V1.acmNo1 is treated as 0.
                If parAcmNo1 > -1 Then
                    vSQL = vSQL & " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If
            ' Stage 31 uses the stage 2 filters except that the ready flag is not tested. The pass
            ' flag alone is applied when it is not -1.
            Case "31" '業務員分攤
                vSQL = vSQL & " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
                vSQL = vSQL & " And ( 1=1 " & vbCrLf
                If parAcmPassFlag > -1 Then
                    vSQL = vSQL & "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
                End If
                If parAcmNo > -1 Then
                    vSQL = vSQL & " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
                End If
                If parAcmKidNum <> Nothing Then
                    vSQL = vSQL & " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum & "'" & vbCrLf
                End If
                If parAcmMonth > 0 Then
                    vSQL = vSQL & " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
                End If
                If parAcmWordNum <> Nothing Then
                    vSQL = vSQL & "  And X.acmWordNum='" & parAcmWordNum & "'" & vbCrLf
                End If
                If parSMonth > 0 Then
                    vSQL = vSQL & " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
                End If
                If parEMonth > 0 Then
                    vSQL = vSQL & " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
                End If
                If parWorkUnitNo <> Nothing Then
                    vSQL = vSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo & "'" & vbCrLf
                End If
                If parBgtUnitNo <> Nothing Then
                    ' The order here differs from stage 2: both visa departments (V1, then V) are
                    ' tried before any of the record unit columns.
                    vSQL = vSQL & " And  IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), " & _
                                  "IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & parBgtUnitNo & "'" & vbCrLf
                End If
                If parAcmNo1 > -1 Then
                    vSQL = vSQL & " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
                End If
        End Select

        '  *** Load All Where ***
        If parWhereTxt <> Nothing Then
            ' The extra condition is appended as given inside the open parenthesis, so it must
            ' begin with its own And or Or.
            vSQL = vSQL & parWhereTxt & vbCrLf
        End If

        '  *** Load Order ***
        vSQL = vSQL & " )  Order by "
        ' A caller order text replaces the default order entirely.
        If parOrderTxt <> Nothing Then
            vSQL = vSQL & parOrderTxt
        Else
            Select Case parVisaStageFlag
                Case "0"
                    ' The records are ordered by year, then by display word number in descending
                    ' order, then by record number.
                    vSQL = vSQL & " M.acmYear, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) Desc, M.acmNo "
                Case "1"
                    vSQL = vSQL & " M.acmYear, X.acmWordNum Desc, M.acmNo "
                Case "2"
                    ' Stage 2 lists the main-record row before its sub-record rows within each
                    ' record, because sub-number 0 sorts last in descending order.
                    vSQL = vSQL & "  IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, M.acmNo), ISNULL(M1.acmNo1,0) Desc "
            End Select
        End If

        ' The result is only SQL text. The caller is responsible for executing it.
        Return vSQL
    End Function

End Class
