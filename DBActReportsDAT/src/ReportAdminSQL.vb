Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DB.Base.BIZ
Public Class ReportAdminSQL

    ''動支單狀態查詢表
    Public Shared Function GetActStatusSQL(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, _
                                                           Optional ByVal parAcmNo1 As Integer = -1, _
                                                           Optional ByVal parBaseAcmKidNum As String = Nothing, _
                                                           Optional ByVal parAcmKidNum As String = Nothing, _
                                                           Optional ByVal parAcmWordNum As String = Nothing, _
                                                           Optional ByVal parAcvAccKind As String = Nothing, _
                                                           Optional ByVal parBgtSourceCode As String = Nothing, _
                                                           Optional ByVal parBgtDepCode As String = Nothing, _
                                                           Optional ByVal parWorkDepCode As String = Nothing, _
                                                           Optional ByVal parPlanCode As String = Nothing, _
                                                           Optional ByVal parOulYear As Integer = 0, _
                                                           Optional ByVal parOulCode As String = Nothing, _
                                                           Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                                           Optional ByVal parWorkUserNo As String = Nothing, _
                                                           Optional ByVal parFinalKindStatus As String = Nothing, _
                                                           Optional ByVal parAcmPassFlag As String = Nothing, _
                                                           Optional ByVal parAcmUnitPassFlag As String = Nothing, _
                                                           Optional ByVal parAcpPassFlag As String = Nothing, _
                                                           Optional ByVal parSelectTxt As String = Nothing, _
                                                           Optional ByVal parWhereTxt As String = Nothing, _
                                                           Optional ByVal parOrderTxt As String = Nothing) As String

        ' In GetActStatusSQL the balance branch reads only the top-level actVisa row and subtracts
        ' what was spent at each sub-level. The payment branch left-joins the sub-levels and the
        ' pay records, so a visa with no payments still gives one row whose pay columns are null.
        ' The returned string is a full ordered statement that needs only its parameters bound.
        Dim saveString As String
        ' Prefix for the per-year tables _AccMain, _AccExch and _AccName. Only one zero is padded
        ' before the last three characters are taken: year 98 gives "098" and so Y098, 105 gives
        ' "0105" and so Y105, and 5 gives "05" and so Y05.
        Dim jobYearCode As String
        ' Outlay code with any "year:" prefix removed; it stays Nothing when parOulCode is empty,
        ' and then no outlay-code clause is emitted.
        Dim P1OulCode As String
        ' Plan code with any "year:" prefix removed; it stays Nothing when parPlanCode is empty,
        ' and then no plan-code clause is emitted.
        Dim P1Plan As String

        ' 作業年度代碼 
        jobYearCode = "Y" + Right("0" + CStr(parAcmYear), 3)

        ' The outer select only renames and tidies columns of the derived table DS, so every
        ' column it reads must exist in both UNION branches below.
        saveString = " Select "
        ' The display number joins OverFlag, the word number, acvNo and acpPayNo with dashes; e.g.
        ' OverFlag '*', acmWordNum 'A1', acvNo 3 and acpPayNo 0 give '*A1-3-0'. A null number
        ' becomes an empty segment, so a payment-branch row with no pay record reads 'A1-3-'. Text
        ' columns are trimmed, and acmProdVisaKind defaults to '0' when null.
        saveString += vbCrLf & "    OverFlag + acmWordNum + '-'+ IsNull (Convert(varChar, acvNo),'') + '-' +  IsNull (Convert(varChar, acpPayNo),'') As 動支編號   " & vbCrLf _
                     & "   , BgtDepName As 預算單位, WorkDepName As 執行單位 " & vbCrLf _
                     & "   , LTrim(RTrim(payName)) As 承辦人員 " & vbCrLf _
                     & "   , LTrim(RTrim(acmMemo)) As 摘要 " & vbCrLf _
                     & "   , acmUnitPassDateM As 單位審核日" & vbCrLf _
                     & "   , acmProdAssDate As 估價審核日" & vbCrLf _
                     & "   , acmPassDateM As 會計審核日" & vbCrLf _
                     & "   , acvMoney As 金額 " & vbCrLf _
                     & "   , acpMarkDate As 黏存日期" & vbCrLf _
                     & "   , acpPassDate As 會計核支日 " & vbCrLf _
                     & "   --, (Case When IsNull(acmProdVisaKind,'0')='1' Then 'V' Else '' End) As 零用金 " & vbCrLf _
                     & "   , IsNull(acmProdVisaKind,'0') As 零用金 " & vbCrLf _
                     & "   , LTrim(RTrim(F_MakeDate)) As 會計付款日 " & vbCrLf _
                     & "   , LTrim(RTrim(F_MakeCode)) As 憑單編號 " & vbCrLf _
                     & "   , LTrim(RTrim(F_Name)) As 廠商 " & vbCrLf
        ' Opens the derived table. The two branches inside it are joined by UNION, and it closes
        ' at ' ) DS' after the second branch.
        saveString += " From ( " & vbCrLf

        ' First UNION branch: one row per top-level visa that still has a balance. acpPayNo is
        ' fixed at 0 and the voucher columns are empty, so "1" in parFinalKindStatus drops these
        ' rows. Remaining = V.acvMoney minus amount plus adjustment summed over the visa's
        ' actVisa1 rows, its direct actVisa2 rows (acmNo1 and acvNo1 both 0) and its direct
        ' actPayVisa rows (all four sub-numbers 0); e.g. 1000 - 300 - 200 - 100 = 400. The memo
        ' gets a fixed suffix that marks these rows.
        saveString += " Select  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum) As acmWordNum, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
                     & "   , M.acmWorkUnitNo As acmWorkUnitNo " & vbCrLf _
                     & "   , BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf _
                     & "   , IsNull(IsNull(V.acvMemo, M.acmMemo), '')  +'(簽證剩餘數)' As acmMemo " & vbCrLf _
                     & "   , (Case When IsNull(M.acmUnitPassFlag,'0')='1' Then M.acmUnitPassDate Else Null End) As acmUnitPassDateM " & vbCrLf _
                     & "   , (Case When IsNull(M.acmPassFlag,'0')='1' Then M.acmPassDate Else Null End) As acmPassDateM " & vbCrLf _
                     & "   , (Select Case When IsNull(acmProdAssFlag,'0')='1' Then acmProdAssDate Else Null End From actMainProd MPD Where MPD.acmYear=M.acmYear And MPD.acmNo=M.acmNo And MPD.acmNo1=0 ) As acmProdAssDate " & vbCrLf _
                     & "   , Null As acpMarkDate, M.acmProdVisaKind " & vbCrLf _
                     & "   , V.acvPlanCode As acvPlanCode " & vbCrLf _
                     & "   , Null As acpPassDate " & vbCrLf _
                     & "   , '' As F_MakeDate " & vbCrLf _
                     & "   , '' As F_MakeCode " & vbCrLf _
                     & "   , '' As F_Name " & vbCrLf _
                     & "   , '' As OverFlag  " & vbCrLf _
                     & "   , IsNull(V.acvMoney,0)   " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D " & vbCrLf _
                     & "                      Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo ),0) " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa2 V2D " & vbCrLf _
                     & "                      Where V2D.acmYear=V.acmYear And V2D.acmNo=V.acmNo And V2D.acvNo=V.acvNo And V2D.acmNo1=0 And V2D.acvNo1=0 ), 0) " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa PVD " & vbCrLf _
                     & "                      Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo And PVD.acmNo1=0 And PVD.acvNo1=0 And PVD.acmNo2=0 And PVD.acvNo2=0 ),0) " & vbCrLf _
                     & "   As acvMoney " & vbCrLf _
                     & "  -- ,  IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) " & vbCrLf _
                     & "   --                            - IsNull((Select Sum( IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, AcvAdjustMoney),0))  " & vbCrLf _
                     & "    --                                           From actPayVisa PVD Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo  " & vbCrLf _
                     & "    --                       ),0) As acvMoney " & vbCrLf _
                     & "   , 0 As acpPayNo, V.acvNo, N.payName " & vbCrLf

        ' The year is written in as a literal here, and the WHERE clause repeats it as
        ' @parAcmYear, so the bound value must equal parAcmYear. The optional clauses below are
        ' added inside this inner join's ON condition, before the closing parenthesis, and there
        ' they filter rows just as a WHERE clause would.
        saveString = saveString _
                       & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & CStr(parAcmYear) & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
        ' Limits the query to one acmNo, written in as a number; 0 or a negative value adds no
        ' limit.
        If parAcmNoPrv > 0 Then saveString = saveString & "   And V.acmNo=" & CStr(parAcmNoPrv) & vbCrLf

        ' A Visual Basic String compared with Nothing treats Nothing as "", so this clause and
        ' every optional one like it is skipped for both Nothing and an empty string. The
        ' work-user value is written in as a quoted prefix pattern with single quotes doubled;
        ' e.g. O'K becomes 'O''K%'. The fragment has no line break after it and depends on the
        ' next fragment starting with a space.
        If parWorkUserNo <> Nothing Then saveString = saveString & " And M.acmWorkUserNo Like '" & Replace(parWorkUserNo, "'", "''") & "%'"

        ' Matches headers by top word number, then source word number, then own word number.
        ' NULLIF makes an empty top or source number fall through to the next one; e.g. top '' and
        ' source 'B2' match 'B2'. The value is bound as @parAcmWordNum.
        If parAcmWordNum <> Nothing Then saveString &= " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) =@parAcmWordNum )" & vbCrLf

        ' Closes the parenthesised FROM that starts with actMain, so every optional ON clause must
        ' be added before this point.
        saveString = saveString & "   )  " & vbCrLf

        ' Department names are left-joined, so a code with no name leaves the name null and the
        ' row is kept. The budget unit falls back to the work unit when acmBgtUnitNo is null.
        saveString += " Left Join codDepartName BD On BD.dptCode=IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  " & vbCrLf
        saveString += " Left Join codDepartName WD On WD.dptCode=M.acmWorkUnitNo  " & vbCrLf
        ' payName is looked up by the header's acmEmpNo. The left join keeps rows whose employee
        ' code has no entry in basPayName.
        saveString += "   Left Join basPayName N On N.payCode=M.acmEmpNo " & vbCrLf

        ' '1=1' lets every later filter start with ' And'. The OR block keeps only visas with some
        ' positive spending at a sub-level. The second condition needs the remaining amount,
        ' worked out as in the select, to be above zero. So a visa of 1000 with nothing spent
        ' gives no balance row, and neither does one fully spent (1000 - 1000 = 0).
        saveString += " Where 1=1 And M.acmYear=@parAcmYear " & vbCrLf _
                     & "               And ( " & vbCrLf _
                     & "                     IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D " & vbCrLf _
                     & "                      Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo ),0) > 0 " & vbCrLf _
                     & "                       Or " & vbCrLf _
                     & "    IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa2 V2D " & vbCrLf _
                     & "                    Where V2D.acmYear=V.acmYear And V2D.acmNo=V.acmNo And V2D.acvNo=V.acvNo And V2D.acmNo1=0 And V2D.acvNo1=0 ), 0) >0 " & vbCrLf _
                     & "                       Or " & vbCrLf _
                     & "   IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa PVD " & vbCrLf _
                     & "                      Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo And PVD.acmNo1=0 And PVD.acvNo1=0 And PVD.acmNo2=0 And PVD.acvNo2=0 ),0) >0 " & vbCrLf _
                     & "                  )     " & vbCrLf _
                     & "   And  IsNull(V.acvMoney,0)   " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D " & vbCrLf _
                     & "                      Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acvNo=V.acvNo ),0) " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa2 V2D " & vbCrLf _
                     & "                      Where V2D.acmYear=V.acmYear And V2D.acmNo=V.acmNo And V2D.acvNo=V.acvNo And V2D.acmNo1=0 And V2D.acvNo1=0 ), 0) " & vbCrLf _
                     & "   - IsNull(( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa PVD " & vbCrLf _
                     & "                      Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo And PVD.acmNo1=0 And PVD.acvNo1=0 And PVD.acmNo2=0 And PVD.acvNo2=0 ),0) " & vbCrLf _
                     & "  > 0 " & vbCrLf
        ' Optional equality filters on the top-level visa and header. When a clause is emitted,
        ' the caller must bind its named parameter.
        If parAcvAccKind <> Nothing Then saveString = saveString & " And V.acvAccKind=@parAcvAccKind " & vbCrLf
        If parBgtSourceCode <> Nothing Then saveString = saveString & " And V.acvBgtSourceCode=@parBgtSourceCode " & vbCrLf
        ' Compares against the same budget-then-work fallback used for the BD join, so the filter
        ' and the shown department name agree.
        If parBgtDepCode <> Nothing Then saveString = saveString & " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  = @parBgtDepCode " & vbCrLf
        ' Work department is tested on the top-level header only in this branch.
        If parWorkDepCode <> Nothing Then saveString = saveString & " And  M.acmWorkUnitNo=@parWorkDepCode " & vbCrLf

        ' parPlanCode may carry an outlay year as 'year:code'; e.g. '98:321' sets parOulYear to
        ' 98, but only if no year was passed, and keeps 321 as the plan. A colon at index 0 does
        ' not count, so ':321' is kept whole. In '98:321:5' only the first two parts are used.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                ' Visual Basic's implicit conversion turns the prefix into an Integer and throws
                ' InvalidCastException for a non-numeric prefix such as 'x:1'. An explicit
                ' parOulYear wins. The plan code is read before the outlay code, so its prefix
                ' wins over the outlay code's.
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                P1Plan = parPlanCode.Split(":")(1)
            Else
                P1Plan = parPlanCode
            End If
        End If
        ' P1Plan only decides whether the clause appears. The text refers to @parPlanCode, so the
        ' pattern, including any wildcards, comes from the value the caller binds.
        If P1Plan <> Nothing Then saveString = saveString & " And V.acvPlanCode Like @parPlanCode " & vbCrLf

        ' The outlay code uses the same 'year:code' handling. If parPlanCode already supplied a
        ' year, parOulYear is no longer 0 and this prefix is ignored.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                P1OulCode = parOulCode.Split(":")(1)
            Else
                P1OulCode = parOulCode
            End If
        End If
        ' Like the plan clause, this one only refers to @parOulCode; P1OulCode just decides
        ' whether it is emitted.
        If P1OulCode <> Nothing Then saveString = saveString & " And V.acvOutlayCode Like @parOulCode " & vbCrLf
        ' Emitted when a year was passed or taken from either prefix; a year of 0 or below adds no
        ' filter.
        If parOulYear > 0 Then saveString = saveString & " And V.acvOutlayYear=@parOulYear " & vbCrLf

        If parAcvPrePayFlag <> Nothing Then saveString = saveString & " And V.acvPrePayFlag=@parAcvPrePayFlag " & vbCrLf

        ' The caller's text is added raw to this branch's WHERE and again to the payment branch.
        ' It must start with a connective such as ' And', and it may use only aliases that both
        ' branches have, which are M, V, BD, WD and N.
        If parWhereTxt <> Nothing Then saveString += parWhereTxt

        ' UNION, not UNION ALL, so identical rows from the two branches merge into one. Both
        ' branches must keep the same 21 columns in the same order, and the column names come from
        ' the first branch.
        saveString += " Union " & vbCrLf

        ' Second UNION branch: one row per visa path and pay record. IsNull chains take the
        ' deepest level present; e.g. the memo comes from V2, else M2, V1, M1, V, then M. OverFlag
        ' is '*' only when the plan code does not start with 321 and the _AccExch total for '0-'
        ' plus the plan is below the pay amounts for that outlay year and plan marked on or before
        ' this row. That total counts F_DC '0' type-0 rows as positive and F_DC '1' type-1 rows as
        ' negative, and leaves out kind 4. E.g. 5000 booked against 6000 paid gives '*'.
        saveString += " Select  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum) As acmWordNum, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf _
                     & "   , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                     & "   , BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf _
                     & "   , IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(IsNull(V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo))) As acmMemo " & vbCrLf _
                     & "   , (Case When IsNull(M.acmUnitPassFlag,'0')='1' Then M.acmUnitPassDate Else Null End) As acmUnitPassDateM " & vbCrLf _
                     & "   , (Case When IsNull(M.acmPassFlag,'0')='1' Then M.acmPassDate Else Null End) As acmPassDateM " & vbCrLf _
                     & "   , (Select Case When IsNull(acmProdAssFlag,'0')='1' Then acmProdAssDate Else Null End From actMainProd MPD Where MPD.acmYear=M.acmYear And MPD.acmNo=M.acmNo And MPD.acmNo1=IsNull(M1.acmNo1,0) ) As acmProdAssDate " & vbCrLf _
                     & "   , P.acpMarkDate, IsNull(P.acpProdVisaKind, M.acmProdVisaKind) As acmProdVisaKind " & vbCrLf _
                     & "   , IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) As acvPlanCode " & vbCrLf _
                     & "   , (Case When IsNull(P.acpPassFlag,'0')= '1' Then P.acpPassDate Else Null End ) As acpPassDate " & vbCrLf _
                     & "   , ( Select Top 1 MD.F_MakeDate  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeDate " & vbCrLf _
                     & "   , ( Select Top 1   MD.F_MakeCode  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeCode " & vbCrLf _
                     & "   , (Select Top 1 (Case When Count(ND.F_Name)>1 Then Max(ND.F_Name ) +'...' Else Max(ND.F_Name) End) As F_Name " & vbCrLf _
                     & "       FROM " & jobYearCode & "_AccName ND " & vbCrLf _
                     & "           Join " & jobYearCode & "_AccExch DD ON ND.F_VouKind = DD.F_VouKind AND ND.FK_MainNo = DD.PFK_MainNo " & vbCrLf _
                     & "                       AND (ISNULL(ND.FK_DetailNo, 0) = DD.PK_DetailNo OR ISNULL(ND.FK_DetailNo, 0) = 0) " & vbCrLf _
                     & "           WHERE  (DD.F_AbatedVouKind = '1') AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )    " & vbCrLf _
                     & "       ) As F_Name " & vbCrLf _
                     & "   , (Case When   IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) NOT LIKE '321%'  " & vbCrLf _
                     & "           THEN " & vbCrLf _
                     & "               (CASE WHEN " & vbCrLf _
                     & "                           ISNULL( ( Select  Sum((CASE WHEN F_DC = '1' AND ISNULL(F_ExchType, '0') = '1' THEN f_money * - 1 ELSE f_money END)) AS f_money   " & vbCrLf _
                     & "                                               FROM " & jobYearCode & "_AccExch " & vbCrLf _
                     & "                                               WHERE  (ISNULL(F_ExchKind, '0')  <> '4') AND (F_DetailSubject LIKE '0-' + PV.acvPlanCode + '%')    " & vbCrLf _
                     & "                                                         And ((F_DC = '0'  And ISNULL(F_ExchType, '0') = '0' ) OR  (F_DC = '1'  AND ISNULL(F_ExchType, '0') = '1'))    " & vbCrLf _
                     & "                               ),0) <  " & vbCrLf _
                     & "                           ISNULL( (Select  Sum(PVD.acvMoney) AS acvMoney   " & vbCrLf _
                     & "                                           FROM actPayVisa PVD " & vbCrLf _
                     & "                                                   Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=IsNull(PVD.acmNoPrv, PVD.acmNo) And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo " & vbCrLf _
                     & "                                                   WHERE PV.acmYear = @parAcmYear " & vbCrLf _
                     & "                                                           And PVD.acvOutlayYear=PV.acvOutlayYear And PVD.acvPlanCode =PV.acvPlanCode And PD.acpMarkDate <= P.acpMarkDate  " & vbCrLf _
                     & "                           ),0)  THEN '*' ELSE '' END) ELSE '' END) as OverFlag  " & vbCrLf _
                     & "   , IsNull(PV.acvPassMoney, PV.acvMoney) As acvMoney " & vbCrLf _
                     & "   , PV.acpPayNo, V.acvNo, N.payName " & vbCrLf

        ' Same top-level pair and ON-clause filters as the balance branch. The two copies must
        ' change together, or the branches will cover different visas.
        saveString = saveString _
                       & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & CStr(parAcmYear) & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
        If parAcmNoPrv > 0 Then saveString = saveString & "   And V.acmNo=" & CStr(parAcmNoPrv) & vbCrLf

        If parWorkUserNo <> Nothing Then saveString = saveString & " And M.acmWorkUserNo Like '" & Replace(parWorkUserNo, "'", "''") & "%'"

        If parAcmWordNum <> Nothing Then saveString &= " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) =@parAcmWordNum )" & vbCrLf

        saveString = saveString & "   )  " & vbCrLf
        ' actMain1 and actVisa1 are inner-joined inside the parentheses and then left-joined as a
        ' unit, so M1 has values only when a matching V1 row exists. A visa with no first-level
        ' rows keeps one row with V1 and M1 null, and a visa with several V1 rows splits into one
        ' row each. The header is found through acmNoPrv when it is set.
        saveString = saveString & " Left Join  " & vbCrLf _
                             & "         	(actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & CStr(parAcmYear) & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                             & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf

        ' The second level hangs off V1 when there is one, and off V otherwise. With no V1, acmNo1
        ' and acvNo1 are compared with 0, which picks second-level rows attached straight to the
        ' top-level visa.
        saveString = saveString & " Left Join  " & vbCrLf _
                            & "         	(actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & CStr(parAcmYear) & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf _
                            & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
                            & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf _
                            & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf

        ' Pay records attach to the deepest visa level found, and unused sub-numbers are compared
        ' with 0; e.g. a path with V1 but no V2 needs PV.acmNo2 and PV.acvNo2 to be 0. As a left
        ' join, a path with no payments still gives one row whose pay columns, amount and acpPayNo
        ' are null. actPay is found through acmNoPrv when it is set.
        saveString = saveString & " Left Join  " & vbCrLf _
                                  & "              (actPayVisa PV Join  actPay P ON PV.acmYear=" & CStr(parAcmYear) & " And  P.acmYear=" & CStr(parAcmYear) & " And PV.acmYear = P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo   " & vbCrLf _
                                  & "                                                              AND   PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )   " & vbCrLf _
                                  & "                  On PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear ) And PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                                  & "                 And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                                  & "                  And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)  And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & vbCrLf _
                                  & "                  And PV.acmNo2=IsNull(V2.acmNo2, 0)  And PV.acvNo2=IsNull(V2.acvNo2, 0)   " & vbCrLf

        ' Units come from the first-level header before the top header, which matches this
        ' branch's acmBgtUnitNo and acmWorkUnitNo columns.
        saveString += " Left Join codDepartName BD On BD.dptCode=IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  " & vbCrLf
        saveString += " Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)  " & vbCrLf
        saveString += "   Left Join basPayName N On N.payCode=M.acmEmpNo  " & vbCrLf
        ' Filters in this branch test the deepest-level values through the same IsNull chains as
        ' the select. So an account-kind filter matches V2's value when a V2 row exists, even if
        ' V's value differs.
        saveString += " Where 1=1 And M.acmYear=@parAcmYear "

        If parAcvAccKind <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)=@parAcvAccKind " & vbCrLf
        If parBgtSourceCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode)=@parBgtSourceCode " & vbCrLf
        If parBgtDepCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then saveString = saveString & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode " & vbCrLf

        ' Parsed a second time with the same result as before. parOulYear was already settled in
        ' the balance branch, so this pass cannot change it.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                P1Plan = parPlanCode.Split(":")(1)
            Else
                P1Plan = parPlanCode
            End If
        End If
        ' Pattern match on the V2, V1, V chain; PV's own plan code is not in this chain, although
        ' it is in the shown acvPlanCode.
        If P1Plan <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) Like @parPlanCode " & vbCrLf

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                P1OulCode = parOulCode.Split(":")(1)
            Else
                P1OulCode = parOulCode
            End If
        End If
        If P1OulCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) Like @parOulCode " & vbCrLf
        If parOulYear > 0 Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=@parOulYear " & vbCrLf


        If parAcvPrePayFlag <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag)=@parAcvPrePayFlag " & vbCrLf

        ' The same caller text is added here. In this branch it could also see M1, V1, M2, V2, PV
        ' and P, but those names would fail in the balance branch above.
        If parWhereTxt <> Nothing Then saveString += parWhereTxt

        ' Closes DS. Filters after this point work on DS column names, not on the table aliases
        ' used inside it.
        saveString += " ) DS " & vbCrLf _
                    & " Where 1=1 " & vbCrLf

        ' Status filter on DS: "1" keeps rows with a non-empty F_MakeDate, and any other non-empty
        ' value keeps rows without one. Balance rows always hold '', so "1" drops them all.
        ' Payment rows with no matching voucher have a null date, and IsNull turns that into '' as
        ' well.
        If parFinalKindStatus <> Nothing Then
            If parFinalKindStatus = "1" Then
                saveString += " And  IsNull(F_MakeDate,'') <> '' "
            Else
                saveString += " And  IsNull(F_MakeDate,'') = '' "
            End If
        End If
        ' The caller's order text replaces the default entirely and is added raw, so it must name
        ' DS columns or output aliases. The default sorts by word number, visa number and pay
        ' number, which puts a visa's balance row (pay number 0) next to its payment rows.
        saveString += " Order By "
        If parOrderTxt <> Nothing Then
            saveString += parOrderTxt
        Else
            saveString += " acmWordNum, acvNo, acpPayNo  "
        End If


        Return saveString
    End Function

    ''' <summary>
    ''' Builder with the same parameters; its output has no payName column and no trimming. Its
    ''' balance branch also joins the first and second levels, so it can give one balance row per V1
    ''' or V2 path. There the remaining amount is the deepest visa amount minus every actPayVisa row
    ''' of the top visa. Its payment branch inner-joins the pay records, so a visa with no payments
    ''' shows up only through the balance branch.
    ''' </summary>
    Public Shared Function GetActStatusSQLV1(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, _
                                                 Optional ByVal parAcmNo1 As Integer = -1, _
                                                   Optional ByVal parBaseAcmKidNum As String = Nothing, _
                                                   Optional ByVal parAcmKidNum As String = Nothing, _
                                                   Optional ByVal parAcmWordNum As String = Nothing, _
                                                   Optional ByVal parAcvAccKind As String = Nothing, _
                                                   Optional ByVal parBgtSourceCode As String = Nothing, _
                                                   Optional ByVal parBgtDepCode As String = Nothing, _
                                                   Optional ByVal parWorkDepCode As String = Nothing, _
                                                   Optional ByVal parPlanCode As String = Nothing, _
                                                   Optional ByVal parOulYear As Integer = 0, _
                                                   Optional ByVal parOulCode As String = Nothing, _
                                                   Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                                   Optional ByVal parWorkUserNo As String = Nothing, _
                                                   Optional ByVal parFinalKindStatus As String = Nothing, _
                                                           Optional ByVal parAcmPassFlag As String = Nothing, _
                                                           Optional ByVal parAcmUnitPassFlag As String = Nothing, _
                                                           Optional ByVal parAcpPassFlag As String = Nothing, _
                                                           Optional ByVal parSelectTxt As String = Nothing, _
                                                            Optional ByVal parWhereTxt As String = Nothing, _
                                                           Optional ByVal parOrderTxt As String = Nothing) As String

        Dim saveString As String
        Dim jobYearCode As String

        ' 作業年度代碼 
        jobYearCode = "Y" + Right("0" + CStr(parAcmYear), 3)

        ' Values pass through untrimmed, and acmProdVisaKind has no '0' default, so a null stays
        ' null.
        saveString = " Select "
        saveString += vbCrLf & "    OverFlag + acmWordNum + '-'+ IsNull (Convert(varChar, acvNo),'') + '-' +  IsNull (Convert(varChar, acpPayNo),'') As 動支編號   " & vbCrLf _
                     & "   , BgtDepName As 預算單位, WorkDepName As 執行單位 " & vbCrLf _
                     & "   , acmMemo As 摘要 " & vbCrLf _
                     & "   , acmUnitPassDateM As 單位審核日" & vbCrLf _
                     & "   , acmProdAssDate As 估價審核日" & vbCrLf _
                     & "   , acmPassDateM As 會計審核日" & vbCrLf _
                     & "   , acvMoney As 金額 " & vbCrLf _
                     & "   , acpMarkDate As 黏存日期" & vbCrLf _
                     & "   , acpPassDate As 會計核支日 " & vbCrLf _
                     & "   , acmProdVisaKind As 零用金 " & vbCrLf _
                     & "   , F_MakeDate As 會計付款日 " & vbCrLf _
                     & "   , F_MakeCode As 憑單編號 " & vbCrLf _
                     & "   , F_Name As 廠商 " & vbCrLf
        saveString += " From ( " & vbCrLf

        ' Balance branch with the sub-levels joined. Remaining = deepest visa amount (V2, else V1,
        ' else V) minus the sum over the top visa's actPayVisa rows, each counted as approved
        ' amount (or plain amount when null) plus approved adjustment (or plain adjustment). E.g.
        ' V1 800 and pay rows of 300 and 200 with no adjustments give 300. With no M1 row,
        ' acmProdAssDate compares against null and is null.
        saveString += " Select  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum) As acmWordNum, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf _
                     & "   , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                     & "   , BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf _
                     & "   , IsNull(IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(IsNull(V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo))), '')  +'(簽證剩餘數)' As acmMemo " & vbCrLf _
                     & "   , (Case When IsNull(M.acmUnitPassFlag,'0')='1' Then M.acmUnitPassDate Else Null End) As acmUnitPassDateM " & vbCrLf _
                     & "   , (Case When IsNull(M.acmPassFlag,'0')='1' Then M.acmPassDate Else Null End) As acmPassDateM " & vbCrLf _
                     & "   , (Select Case When IsNull(acmProdAssFlag,'0')='1' Then acmProdAssDate Else Null End From actMainProd MPD Where MPD.acmYear=M.acmYear And MPD.acmNo=M.acmNo And MPD.acmNo1=M1.acmNo1 ) As acmProdAssDate " & vbCrLf _
                     & "   , Null As acpMarkDate, M.acmProdVisaKind " & vbCrLf _
                     & "   , IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As acvPlanCode " & vbCrLf _
                     & "   , Null As acpPassDate " & vbCrLf _
                     & "   , '' As F_MakeDate " & vbCrLf _
                     & "   , '' As F_MakeCode " & vbCrLf _
                     & "   , '' As F_Name " & vbCrLf _
                     & "   , '' As OverFlag  " & vbCrLf _
                     & "   ,  IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) " & vbCrLf _
                     & "                               - IsNull((Select Sum( IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, AcvAdjustMoney),0))  " & vbCrLf _
                     & "                                               From actPayVisa PVD Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo  " & vbCrLf _
                     & "                           ),0) As acvMoney " & vbCrLf _
                     & "   , 0 As acpPayNo, V.acvNo " & vbCrLf

        saveString = saveString _
                       & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & CStr(parAcmYear) & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
        If parAcmNoPrv > 0 Then saveString = saveString & "   And V.acmNo=" & CStr(parAcmNoPrv) & vbCrLf

        ' The word number is written in as a quoted literal with single quotes doubled, e.g. A'1
        ' becomes 'A''1', so no @parAcmWordNum parameter is used.
        If parAcmWordNum <> Nothing Then saveString = saveString & " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "' )" & vbCrLf

        saveString = saveString & "   )  " & vbCrLf
        ' Same first- and second-level joins as the payment branch, so a visa with two V1 rows
        ' gives two balance rows, each with its own remaining amount.
        saveString = saveString & " Left Join  " & vbCrLf _
                             & "         	(actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & CStr(parAcmYear) & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                             & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf

        saveString = saveString & " Left Join  " & vbCrLf _
                            & "         	(actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & CStr(parAcmYear) & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf _
                            & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
                            & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf _
                             & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf

        saveString += " Left Join codDepartName BD On BD.dptCode=IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  " & vbCrLf
        saveString += " Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)  " & vbCrLf

        ' Only paths with a remaining amount above zero are kept. There is no need for anything to
        ' have been spent yet, so a new visa of 1000 with no payments gives a balance row of 1000.
        saveString += " Where 1=1 And M.acmYear=@parAcmYear " & vbCrLf _
                     & "                       And IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) " & vbCrLf _
                     & "                               - IsNull((Select Sum( IsNull(IsNull(acvPassMoney, acvMoney),0) + IsNull(IsNull(acvPassAdjustMoney, AcvAdjustMoney),0))  " & vbCrLf _
                     & "                                               From actPayVisa PVD Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo  " & vbCrLf _
                     & "                           ),0) >0 " & vbCrLf

        ' Optional filters compare the deepest-level values, as in the payment branch.
        If parAcvAccKind <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)=@parAcvAccKind " & vbCrLf
        If parBgtSourceCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode)=@parBgtSourceCode " & vbCrLf
        If parBgtDepCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = @parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then saveString = saveString & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode " & vbCrLf

        ' Declared here, not at the top. It stays Nothing until a non-empty parPlanCode or
        ' parOulCode sets it, and the payment branch below sets it again to the same values.
        Dim P1OulCode As String
        Dim P1Plan As String
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                P1Plan = parPlanCode.Split(":")(1)
            Else
                P1Plan = parPlanCode
            End If
        End If
        If P1Plan <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) Like @parPlanCode " & vbCrLf

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                P1OulCode = parOulCode.Split(":")(1)
            Else
                P1OulCode = parOulCode
            End If
        End If
        If P1OulCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) Like @parOulCode " & vbCrLf

        If parOulYear > 0 Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=@parOulYear " & vbCrLf
        If parAcvPrePayFlag <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag)=@parAcvPrePayFlag " & vbCrLf

        ' Added to both branches. The balance branch here has M, V, M1, V1, M2, V2, BD and WD but
        ' not PV or P, so the caller's text must keep to those eight aliases.
        If parWhereTxt <> Nothing Then saveString += parWhereTxt

        ' UNION merges identical rows; both branches here have the same 20 columns in the same
        ' order.
        saveString += " Union " & vbCrLf

        ' Payment branch. F_MakeDate and F_MakeCode each come from the earliest-dated voucher in
        ' the year's _AccMain whose _AccExch lines have F_AbatedVouKind 1 and point at this pay
        ' record's FK_VisaNo and FK_DetailNo; if none match they are null. F_Name gathers matching
        ' _AccName names at the detail or at detail 0 or null. One name is shown as it is; several
        ' give the greatest plus '...', e.g. 'A' and 'B' give 'B...'. The amount takes
        ' acvPassMoney before acvMoney.
        saveString += " Select  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum) As acmWordNum, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf _
                     & "   , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                     & "   , BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf _
                     & "   , IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(IsNull(V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo))) As acmMemo " & vbCrLf _
                     & "   , (Case When IsNull(M.acmUnitPassFlag,'0')='1' Then M.acmUnitPassDate Else Null End) As acmUnitPassDateM " & vbCrLf _
                     & "   , (Case When IsNull(M.acmPassFlag,'0')='1' Then M.acmPassDate Else Null End) As acmPassDateM " & vbCrLf _
                     & "   , (Select Case When IsNull(acmProdAssFlag,'0')='1' Then acmProdAssDate Else Null End From actMainProd MPD Where MPD.acmYear=M.acmYear And MPD.acmNo=M.acmNo And MPD.acmNo1=M1.acmNo1 ) As acmProdAssDate " & vbCrLf _
                     & "   , P.acpMarkDate, IsNull(P.acpProdVisaKind, M.acmProdVisaKind) As acmProdVisaKind " & vbCrLf _
                     & "   , IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) As acvPlanCode " & vbCrLf _
                     & "   , (Case When IsNull(P.acpPassFlag,'0')= '1' Then P.acpPassDate Else Null End ) As acpPassDate " & vbCrLf _
                     & "   , ( Select Top 1 MD.F_MakeDate  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeDate " & vbCrLf _
                     & "   , ( Select Top 1   MD.F_MakeCode  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeCode " & vbCrLf _
                     & "   , (Select Top 1 (Case When Count(ND.F_Name)>1 Then Max(ND.F_Name ) +'...' Else Max(ND.F_Name) End) As F_Name " & vbCrLf _
                     & "       FROM " & jobYearCode & "_AccName ND " & vbCrLf _
                     & "           Join " & jobYearCode & "_AccExch DD ON ND.F_VouKind = DD.F_VouKind AND ND.FK_MainNo = DD.PFK_MainNo " & vbCrLf _
                     & "                       AND (ISNULL(ND.FK_DetailNo, 0) = DD.PK_DetailNo OR ISNULL(ND.FK_DetailNo, 0) = 0) " & vbCrLf _
                     & "           WHERE  (DD.F_AbatedVouKind = '1') AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )    " & vbCrLf _
                     & "       ) As F_Name " & vbCrLf _
                     & "   , (Case When   IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) NOT LIKE '321%'  " & vbCrLf _
                     & "           THEN " & vbCrLf _
                     & "               (CASE WHEN " & vbCrLf _
                     & "                           ISNULL( ( Select  Sum((CASE WHEN F_DC = '1' AND ISNULL(F_ExchType, '0') = '1' THEN f_money * - 1 ELSE f_money END)) AS f_money   " & vbCrLf _
                     & "                                               FROM " & jobYearCode & "_AccExch " & vbCrLf _
                     & "                                               WHERE  (ISNULL(F_ExchKind, '0')  <> '4') AND (F_DetailSubject LIKE '0-' + PV.acvPlanCode + '%')    " & vbCrLf _
                     & "                                                         And ((F_DC = '0'  And ISNULL(F_ExchType, '0') = '0' ) OR  (F_DC = '1'  AND ISNULL(F_ExchType, '0') = '1'))    " & vbCrLf _
                     & "                               ),0) <  " & vbCrLf _
                     & "                           ISNULL( (Select  Sum(PVD.acvMoney) AS acvMoney   " & vbCrLf _
                     & "                                           FROM actPayVisa PVD " & vbCrLf _
                     & "                                                   Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=IsNull(PVD.acmNoPrv, PVD.acmNo) And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo " & vbCrLf _
                     & "                                                   WHERE PV.acmYear = @parAcmYear " & vbCrLf _
                     & "                                                           And PVD.acvOutlayYear=PV.acvOutlayYear And PVD.acvPlanCode =PV.acvPlanCode And PD.acpMarkDate <= P.acpMarkDate  " & vbCrLf _
                     & "                           ),0)  THEN '*' ELSE '' END) ELSE '' END) as OverFlag  " & vbCrLf _
                     & "   , IsNull(PV.acvPassMoney, PV.acvMoney) As acvMoney " & vbCrLf _
                     & "   , PV.acpPayNo, PV.acvNo " & vbCrLf

        saveString = saveString _
                       & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & CStr(parAcmYear) & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
        If parAcmNoPrv > 0 Then saveString = saveString & "   And V.acmNo=" & CStr(parAcmNoPrv) & vbCrLf

        If parAcmWordNum <> Nothing Then saveString = saveString & " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "' )" & vbCrLf

        saveString = saveString & "   )  " & vbCrLf
        saveString = saveString & " Left Join  " & vbCrLf _
                             & "         	(actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & CStr(parAcmYear) & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                             & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf

        saveString = saveString & " Left Join  " & vbCrLf _
                            & "         	(actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & CStr(parAcmYear) & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf _
                            & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
                            & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf _
                            & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf

        ' Inner join: a path with no pay record gives no payment row, so every row of this branch
        ' carries PV's acpPayNo and acvNo.
        saveString = saveString & "     Join  " & vbCrLf _
                                  & "              (actPayVisa PV Join  actPay P ON PV.acmYear=" & CStr(parAcmYear) & " And  P.acmYear=" & CStr(parAcmYear) & " And PV.acmYear = P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo   " & vbCrLf _
                                  & "                                                              AND   PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )   " & vbCrLf _
                                  & "                  On PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear ) And PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                                  & "                 And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                                  & "                  And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)  And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & vbCrLf _
                                  & "                  And PV.acmNo2=IsNull(V2.acmNo2, 0)  And PV.acvNo2=IsNull(V2.acvNo2, 0)   " & vbCrLf

        saveString += " Left Join codDepartName BD On BD.dptCode=IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  " & vbCrLf
        saveString += " Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)  " & vbCrLf
        saveString += " Where 1=1 And M.acmYear=@parAcmYear "

        If parAcvAccKind <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)=@parAcvAccKind " & vbCrLf
        If parBgtSourceCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode)=@parBgtSourceCode " & vbCrLf
        If parBgtDepCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then saveString = saveString & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode " & vbCrLf

        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                P1Plan = parPlanCode.Split(":")(1)
            Else
                P1Plan = parPlanCode
            End If
        End If
        If P1Plan <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) Like @parPlanCode " & vbCrLf

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                P1OulCode = parOulCode.Split(":")(1)
            Else
                P1OulCode = parOulCode
            End If
        End If
        If P1OulCode <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) Like @parOulCode " & vbCrLf
        If parOulYear > 0 Then saveString = saveString & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=@parOulYear " & vbCrLf

        If parAcvPrePayFlag <> Nothing Then saveString = saveString & " And IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag)=@parAcvPrePayFlag " & vbCrLf

        ' The same caller text as in the balance branch; PV and P are also in scope here, but not
        ' in that branch.
        If parWhereTxt <> Nothing Then saveString += parWhereTxt

        saveString += " ) DS " & vbCrLf _
                    & " Where 1=1 " & vbCrLf

        If parFinalKindStatus <> Nothing Then
            If parFinalKindStatus = "1" Then
                saveString += " And  IsNull(F_MakeDate,'') <> '' "
            Else
                saveString += " And  IsNull(F_MakeDate,'') = '' "
            End If
        End If
        saveString += " Order By "
        ' Same default ordering. Every payment row here comes from a pay record, and balance rows
        ' carry pay number 0.
        If parOrderTxt <> Nothing Then
            saveString += parOrderTxt
        Else
            saveString += " acmWordNum, acvNo, acpPayNo  "
        End If


        Return saveString
    End Function

    ''動支單狀態查詢表 (原)
    Private Function GetStatusBaseSql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, _
                                   Optional ByVal parAcmNo1 As Integer = -1, _
                                     Optional ByVal parBaseAcmKidNum As String = Nothing, _
                                     Optional ByVal parAcmKidNum As String = Nothing, _
                                     Optional ByVal parAcmWordNum As String = Nothing, _
                                     Optional ByVal parAcvAccKind As String = Nothing, _
                                     Optional ByVal parBgtSourceCode As String = Nothing, _
                                     Optional ByVal parBgtDepCode As String = Nothing, _
                                     Optional ByVal parWorkDepCode As String = Nothing, _
                                     Optional ByVal parPlanCode As String = Nothing, _
                                     Optional ByVal parOulYear As Integer = 0, _
                                     Optional ByVal parOulCode As String = Nothing, _
                                     Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                     Optional ByVal parWorkUserNo As String = Nothing, _
                                     Optional ByVal parFinalKindStatus As String = Nothing, _
                                             Optional ByVal parAcmPassFlag As String = Nothing, _
                                             Optional ByVal parAcmUnitPassFlag As String = Nothing, _
                                             Optional ByVal parAcpPassFlag As String = Nothing, _
                                             Optional ByVal parSelectTxt As String = Nothing, _
                                             Optional ByVal parWhereTxt As String = Nothing, _
                                             Optional ByVal parOrderTxt As String = Nothing) As String

        ' Private instance function that returns only a payment-branch select. It has no outer
        ' wrapper, balance branch, amount, pay-number or visa-number columns, and no ORDER BY. Pay
        ' records are inner-joined, so only paths with payments appear. Plan and outlay codes are
        ' compared with = rather than LIKE.
        Dim jobYearCode As String
        Dim strSQL As String

        ' 作業年度代碼 
        jobYearCode = "Y" + Right("0" + CStr(parAcmYear), 3)

        ' Columns follow the payment branch of the two Shared builders, except that the product
        ' kind is named acmPrdVisaKind. acmProdAssDate matches actMainProd on M1.acmNo1, so it is
        ' null when there is no first-level header. As a scalar subquery it must find at most one
        ' row, or SQL Server raises an error. The plan code shown takes PV, then V2, V1 and V.
        strSQL = " Select  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),  M.acmWordNum) As acmWordNum, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf _
                     & "   , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                     & "   , BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf _
                     & "   , IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(IsNull(V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo))) As acmMemo " & vbCrLf _
                     & "   , (Case When IsNull(M.acmUnitPassFlag,'0')='1' Then M.acmUnitPassDate Else Null End) As acmUnitPassDateM " & vbCrLf _
                     & "   , (Case When IsNull(M.acmPassFlag,'0')='1' Then M.acmPassDate Else Null End) As acmPassDateM " & vbCrLf _
                     & "   , (Select Case When IsNull(acmProdAssFlag,'0')='1' Then acmProdAssDate Else Null End From actMainProd MPD Where MPD.acmYear=M.acmYear And MPD.acmNo=M.acmNo And MPD.acmNo1=M1.acmNo1 ) As acmProdAssDate " & vbCrLf _
                     & "   , P.acpMarkDate, IsNull(P.acpProdVisaKind, M.acmProdVisaKind) As acmPrdVisaKind " & vbCrLf _
                     & "   , IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) As acvPlanCode " & vbCrLf _
                     & "   , (Case When IsNull(P.acpPassFlag,'0')= '1' Then P.acpPassDate Else Null End ) As acpPassDate " & vbCrLf _
                     & "   , ( Select Top 1 MD.F_MakeDate  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeDate " & vbCrLf _
                     & "   , ( Select Top 1   MD.F_MakeCode  " & vbCrLf _
                     & "               From " & jobYearCode & "_AccMain MD  " & vbCrLf _
                     & "                   Join " & jobYearCode & "_AccExch DD ON MD.F_VouKind = DD.F_VouKind AND MD.PK_MainNo = DD.PFK_MainNo   " & vbCrLf _
                     & "               Where (DD.F_AbatedVouKind = 1) AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )   " & vbCrLf _
                     & "       ORDER BY  MD.F_MakeDate ) As F_MakeCode " & vbCrLf _
                     & "   , (Select Top 1 (Case When Count(ND.F_Name)>1 Then Max(ND.F_Name ) +'...' Else Max(ND.F_Name) End) As F_Name " & vbCrLf _
                     & "       FROM " & jobYearCode & "_AccName ND " & vbCrLf _
                     & "           Join " & jobYearCode & "_AccExch DD ON ND.F_VouKind = DD.F_VouKind AND ND.FK_MainNo = DD.PFK_MainNo " & vbCrLf _
                     & "                       AND (ISNULL(ND.FK_DetailNo, 0) = DD.PK_DetailNo OR ISNULL(ND.FK_DetailNo, 0) = 0) " & vbCrLf _
                     & "           WHERE  (DD.F_AbatedVouKind = '1') AND (DD.F_AbatedMainNo =  PV.FK_VisaNo) And (DD.F_AbatedDetailNo = PV.FK_DetailNo )    " & vbCrLf _
                     & "       ) As F_Name " & vbCrLf _
                     & "   , (Case When   IsNull(IsNull(IsNull(PV.acvPlanCode, V2.acvPlanCode), V1.acvPlanCode), V.acvPlanCode) NOT LIKE '321%'  " & vbCrLf _
                     & "           THEN " & vbCrLf _
                     & "               (CASE WHEN " & vbCrLf _
                     & "                           ISNULL( ( Select  Sum((CASE WHEN F_DC = '1' AND ISNULL(F_ExchType, '0') = '1' THEN f_money * - 1 ELSE f_money END)) AS f_money   " & vbCrLf _
                     & "                                               FROM Y098_AccExch " & vbCrLf _
                     & "                                               WHERE  (ISNULL(F_ExchKind, '0')  <> '4') AND (F_DetailSubject LIKE '0-' + PV.acvPlanCode + '%')    " & vbCrLf _
                     & "                                                         And ((F_DC = '0'  And ISNULL(F_ExchType, '0') = '0' ) OR  (F_DC = '1'  AND ISNULL(F_ExchType, '0') = '1'))    " & vbCrLf _
                     & "                               ),0) <  " & vbCrLf _
                     & "                           ISNULL( (Select  Sum(PVD.acvMoney) AS acvMoney   " & vbCrLf _
                     & "                                           FROM actPayVisa PVD " & vbCrLf _
                     & "                                                   Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=IsNull(PVD.acmNoPrv, PVD.acmNo) And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo " & vbCrLf _
                     & "                                                   WHERE PV.acmYear = @parAcmYear " & vbCrLf _
                     & "                                                           And PVD.acvOutlayYear=PV.acvOutlayYear And PVD.acvPlanCode =PV.acvPlanCode And PD.acpMarkDate <= P.acpMarkDate  " & vbCrLf _
                     & "                           ),0)  THEN '*' ELSE '' END) ELSE '' END) as OverFlag  " & vbCrLf

        strSQL = strSQL _
                       & "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear =" & CStr(parAcmYear) & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo   " & vbCrLf
        If parAcmNoPrv > 0 Then strSQL = strSQL & "   And V.acmNo=" & CStr(parAcmNoPrv) & vbCrLf

        ' The word number is written in as a quoted literal with single quotes doubled; e.g. A'1
        ' becomes 'A''1'.
        If parAcmWordNum <> Nothing Then strSQL = strSQL & " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "' )" & vbCrLf

        strSQL = strSQL & "   )  " & vbCrLf
        strSQL = strSQL & " Left Join  " & vbCrLf _
                       & "         	(actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & CStr(parAcmYear) & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
                       & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf

        strSQL = strSQL & " Left Join  " & vbCrLf _
                      & "         	(actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & CStr(parAcmYear) & " And  M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo )  " & vbCrLf _
                      & "                                                                And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
                      & "              On V2.acmYear=IsNull(V1.acmYear, V.acmYear)  And  V2.acmNo= IsNull(V1.acmNo, V.acmNo)  And V2.acvNo= IsNull(V1.acvNo, V.acvNo)   " & vbCrLf _
                       & "             And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf

        ' Inner join to the pay records, matched at the deepest visa level with unused sub-numbers
        ' compared to 0.
        strSQL = strSQL & "    Join  " & vbCrLf _
                            & "              (actPayVisa PV Join  actPay P ON PV.acmYear=" & CStr(parAcmYear) & " And  P.acmYear=" & CStr(parAcmYear) & " And PV.acmYear = P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo   " & vbCrLf _
                            & "                                                              AND   PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )   " & vbCrLf _
                            & "                  On PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear ) And PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                            & "                 And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                            & "                  And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0)  And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & vbCrLf _
                            & "                  And PV.acmNo2=IsNull(V2.acmNo2, 0)  And PV.acvNo2=IsNull(V2.acvNo2, 0)   " & vbCrLf

        strSQL += " Left Join codDepartName BD On BD.dptCode=IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  " & vbCrLf
        strSQL += " Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)  " & vbCrLf
        ' Base filter. The optional clauses after it each compare the deepest-level value from the
        ' IsNull chains.
        strSQL += " Where 1=1 And M.acmYear=@parAcmYear "

        If parAcvAccKind <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)=@parAcvAccKind " & vbCrLf
        If parBgtSourceCode <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode)=@parBgtSourceCode " & vbCrLf
        If parBgtDepCode <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode " & vbCrLf
        ' Same 'year:code' parsing as the Shared builders: the first prefix found sets parOulYear
        ' only while it is still 0.
        Dim P1OulCode As String
        Dim P1Plan As String
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                P1Plan = parPlanCode.Split(":")(1)
            Else
                P1Plan = parPlanCode
            End If
        End If
        ' Exact match, so @parPlanCode must be bound to the bare plan code, and wildcard
        ' characters in it are taken literally.
        If P1Plan <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode)=@parPlanCode " & vbCrLf

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                P1OulCode = parOulCode.Split(":")(1)
            Else
                P1OulCode = parOulCode
            End If
        End If
        ' Exact match on the outlay code too, so @parOulCode must hold the code without its year
        ' prefix.
        If P1OulCode <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode)=@parOulCode " & vbCrLf
        If parOulYear > 0 Then strSQL = strSQL & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)=@parOulYear " & vbCrLf


        If parAcvPrePayFlag <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag)=@parAcvPrePayFlag " & vbCrLf

        ' Raw caller text, which may use any alias of this query: M, V, M1, V1, M2, V2, PV, P, BD
        ' or WD.
        If parWhereTxt <> Nothing Then strSQL += parWhereTxt

        ' Returns a bare SELECT. Whoever runs it must still bind @parAcmYear and each optional
        ' parameter whose clause was emitted.
        Return strSQL
    End Function

End Class
