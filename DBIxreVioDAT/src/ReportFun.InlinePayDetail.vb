Option Strict Off
Option Explicit On
Imports ToolsFun.WebDateFun
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data.SqlClient
Partial Public Class ReportFun 
    '1.原預算的分配數 + 原預算的流用2轉入 - 原預算的流用3轉入 - 
    '流用預算支付數
    '2.圖利、歲出賸餘解庫繳回數、流用繳回數 - 實現數 - 其他減項
    '本年度可用之賸餘數=1+2
    Public Shared Function _GetPayDetailSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing _
    , Optional ByVal OtherFieldKind As Integer = 0, Optional ByVal acmYear As Integer = 0 _
    , Optional ByVal UserRes1Flag As Boolean = True _
    , Optional ByVal Kind1Res2_3_11Flag As Boolean = True _
    , Optional ByVal Kind2Res3_11Flag As Boolean = True _
    , Optional ByVal Kind3Res11Flag As Boolean = True _
    , Optional ByVal Kind11Res12Flag As Boolean = True _
    , Optional ByVal PassMode As String = Nothing _
    ) As String
        ' The statement is built by plain string concatenation. Starting from Nothing does no
        ' harm, because VB treats a Nothing string as "" when concatenating, so the first append
        ' gives just the appended text.
        Dim msSql As String = Nothing
        ' Each pass flag stays Nothing, meaning no filter, unless PassMode sets it to "0" or "1".
        ' The plain PassFlag names test a header's acmPassFlag or acpPassFlag. The Unit names test
        ' acmUnitPassFlag. UnitPassFlagP is the exception: it tests the sub-payment header P1 on
        ' its acpPassFlag.
        Dim UnitPassFlag1 As String = Nothing
        Dim PassFlag1 As String = Nothing
        Dim UnitPassFlagM1 As String = Nothing
        Dim PassFlagM1 As String = Nothing
        Dim PassFlagM2 As String = Nothing
        Dim UnitPassFlagP As String = Nothing
        Dim PassFlagP As String = Nothing
        ' Each section that emits a SELECT sets this, so "UNION ALL" goes only between sections
        ' and never before the first one. For example, with only the third and fourth sections on,
        ' the text is SELECT … UNION ALL SELECT ….
        Dim isUnion As Boolean = False
        ' Turning every section off would return no SQL, so the detail section is forced on in
        ' that case.
        If UserRes1Flag = False AndAlso Kind1Res2_3_11Flag = False AndAlso Kind2Res3_11Flag = False _
        AndAlso Kind3Res11Flag = False AndAlso Kind11Res12Flag = False Then UserRes1Flag = True
        ' When a fiscal year is given, a date bound that reaches the edge of that year or beyond
        ' it adds nothing that @acmYear does not already enforce. The bound is dropped so the date
        ' joins and date filters below are not emitted at all.
        If acmYear > 0 Then
            ' A VB String compared with Nothing treats "" as equal to Nothing, so an empty date
            ' string counts as no date everywhere in this function.
            If EDate <> Nothing Then
                ' The converted string is used only for this comparison. When the bound is kept,
                ' EDate itself is not changed, and the value bound to @EDate is whatever the
                ' caller supplies.
                Dim strEDate As String = StrToDate(EDate, 31)
                ' VB binds + tighter than &, so this compares the text (acmYear + 1911) &
                ' "/12/31"; for example 113 gives "2024/12/31". The comparison is textual, so it
                ' only holds while StrToDate returns the same zero-padded year/month/day form.
                If strEDate >= acmYear + 1911 & "/12/31" Then
                    ' If SDate is also dropped and no unit pass flag is set, this also stops the
                    ' detail section from joining ActMain, since that join depends on a non-empty
                    ' date or UnitPassFlag1.
                    EDate = Nothing
                End If
            End If
            ' This mirrors the end-date test. A start date on or before the first day of the year
            ' is dropped; for example, year 113 compares against "2024/01/01".
            If SDate <> Nothing Then
                Dim strSDate As String = StrToDate(SDate, 1)
                If strSDate <= acmYear + 1911 & "/01/01" Then
                    SDate = Nothing
                End If
            End If
        End If
        ' PassMode is a comma-separated list of codes, with spaces trimmed. Unknown codes are
        ' ignored, and a later code overwrites an earlier one that sets the same flag.
        If PassMode <> Nothing Then
            ' Split keeps empty entries, so "11,,6" gives {"11","","6"}. An empty or unknown entry
            ' matches no Case and changes nothing.
            Dim arPassMode() As String = PassMode.Split(",")
            For ii As Integer = 0 To arPassMode.Length - 1
                Dim PassModeScript As String = Trim(arPassMode(ii))

                ' Code families: 1x sets the main level (M), 2x level 1 (M1), 3x level 2 (M2), 6x
                ' payment (P) and 7x sub-payment (P1). Codes ending in 0 mean "not passed". The
                ' flags are only ever set from these literals, so only "0" or "1" reaches the SQL
                ' text below.
                Select Case PassModeScript
                    ' "11" keeps main records whose unit pass flag is '0' or NULL. The full pass
                    ' flag is not filtered, and the date range uses the document date because
                    ' neither flag is "1".
                    Case "11"
                        UnitPassFlag1 = "0"
                    ' "12" keeps unit-passed main records. Because UnitPassFlag1 is "1", the date
                    ' range then uses acmUnitPassDate instead of the document date.
                    Case "12"
                        UnitPassFlag1 = "1"
                    ' "10" also sets UnitPassFlag1 to "1". The SQL filters only on the full pass
                    ' flag being '0', since PassFlag1 takes precedence, but the date range uses
                    ' acmUnitPassDate. Setting the unit flag also brings in the ActMain join,
                    ' whose condition tests only UnitPassFlag1.
                    Case "10"
                        PassFlag1 = "0"
                        UnitPassFlag1 = "1"
                    ' "1" keeps fully passed main records and applies the date range to
                    ' acmPassDate. As with "10", UnitPassFlag1 is set as well, so the ActMain join
                    ' is emitted even without dates.
                    Case "1"
                        PassFlag1 = "1"
                        UnitPassFlag1 = "1"

                    ' Codes "21" to "2" work like "11" to "1", one level down on ActMain1. The
                    ' unit flag both filters and brings in the M1 join, because that join
                    ' condition tests UnitPassFlagM1 and not PassFlagM1.
                    Case "21"
                        UnitPassFlagM1 = "0"
                    Case "22"
                        UnitPassFlagM1 = "1"
                    Case "20"
                        PassFlagM1 = "0"
                        UnitPassFlagM1 = "1"
                    Case "2"
                        PassFlagM1 = "1"
                        UnitPassFlagM1 = "1"

                    ' The level-2 header ActMain2 is only ever filtered on acmPassFlag, so this
                    ' family has no unit codes. "3" also moves the M2 date range to acmPassDate.
                    Case "30"
                        PassFlagM2 = "0"
                    Case "3"
                        PassFlagM2 = "1"

                    ' "60" and "6" filter the payment header ActPay on acpPassFlag. "6" also moves
                    ' its date range to acpPassDate.
                    Case "60"
                        PassFlagP = "0"
                    Case "6"
                        PassFlagP = "1"

                    ' "70" and "7" filter the sub-payment header ActPay1 on its acpPassFlag
                    ' through UnitPassFlagP. "7" moves the P1 date range to acpPassDate.
                    Case "70"
                        UnitPassFlagP = "0"
                    Case "7"
                        UnitPassFlagP = "1"
                End Select
            Next
        End If
        ' In the detail section, each ActVisa line is joined down through its ActVisa1, ActVisa2,
        ' ActPayVisa and ActPayVisa1 children. A line with several children therefore appears once
        ' per joined combination, with NULLs for the levels a row does not reach.
        If UserRes1Flag = True Then
            isUnion = True
            ' Each descriptive column takes the value from the deepest level present on the row
            ' and falls back level by level: PV1, PV, V2, V1, then V.
            msSql = msSql & "SELECT ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
            ' The CASE tests the deepest level first (PV1, PV, V2, V1, V), so each row reports the
            ' amount of the lowest record reached on its path.
            msSql = msSql & "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & vbCrLf
            msSql = msSql & "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf
            msSql = msSql & "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf
            ' At the V level the adjustment is reported as 0.
            msSql = msSql & "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney" & vbCrLf
            '百本項目
            msSql = msSql & "      ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & vbCrLf
            ' ResFlag 1 marks detail rows; the remainder sections use 2, 3, 11 and 12.
            msSql = msSql & "        WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind,1 AS acvMoney_ResFlag" & vbCrLf
            ' The year and number come from V, the root of the FROM, with PV as the fallback.
            msSql = msSql & "      ,ISNULL(V.acmYear,PV.acmYear) AS acmYear,ISNULL(V.acmNo,PV.acmNo) as acmNo" & vbCrLf
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
            ' The last fallback is V.acmNo, not a previous number on V. A row whose levels carry
            ' no acmNoPrv therefore reports its own main number.
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf
            ' acpPayYear is read from PV only, so it is NULL on rows that stop above the payment
            ' level.
            msSql = msSql & "      ,ISNULL(V2.acvNo2,PV.acvNo2) AS acvNo2,PV.acpPayYear" & vbCrLf
            ' The CASE has no ELSE, so acpPayYear1 is NULL unless a PV1 row is present.
            msSql = msSql & "     ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1 " & _
                             "                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear " & vbCrLf & _
                             "                                                   And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                             "                                                   And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                           "     End ) As acpPayYear1 "

            ' OtherFieldKind adds columns in tiers (1, 2, 3). Every UNION ALL branch must add the
            ' same columns in the same order at each tier, or the union fails or shifts the
            ' columns.
            If OtherFieldKind >= 1 Then
                ' P, M2 and M1 are all joined whenever OtherFieldKind >= 1, so these names always
                ' resolve here. The payment header's name wins over the level-2 header's, which
                ' wins over the level-1 header's.
                msSql = msSql & "      ,IsNull(P.acpPayName, ISNULL(M2.acmPayName,M1.acmPayName)) AS acmPayName " & vbCrLf

                ' M is in the FROM list only when a date or the unit pass filter is set, so
                ' M.acmSubsidyCode can be named only then.
                If SDate <> Nothing OrElse EDate <> Nothing Then
                    msSql = msSql & "      ,ISNull(ISNULL(M2.acmSubsidyCode,M1.acmSubsidyCode),M.acmSubsidyCode)  AS acmSubsidyCode " & vbCrLf
                Else
                    ' ActMain may be missing from FROM in this case, so only the level-2 and
                    ' level-1 headers supply the subsidy code.
                    msSql = msSql & "      , ISNULL(M2.acmSubsidyCode,M1.acmSubsidyCode)  AS acmSubsidyCode " & vbCrLf
                End If

                ' acvNo comes from V, else PV. PV.acvSubNo is NULL on rows that have no payment.
                msSql = msSql & "      ,ISNULL(V.acvNo,PV.acvNo) AS acvNo,PV.acvSubNo" & vbCrLf
                ' There is one mark date per header level. A level the row does not reach leaves
                ' its column NULL.
                msSql = msSql & "      ,M1.acmMarkDate As acmMarkDateM1,M2.acmMarkDate AS acmMarkDateM2,P.acpMarkDate AS acpMarkDateP,P1.acpMarkDate AS acpMarkDateP1" & vbCrLf
                ' The raw amount of every level is shown next to the per-row acvMoney, so a
                ' consumer can compare a child with its parents on the same row.
                msSql = msSql & "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money,PV.acvMoney as PVMoney,PV1.acvMoney as PV1Money " & vbCrLf
                ' These fragments end without a line break. The next fragment starts with spaces
                ' and a comma, so the column list stays valid.
                msSql = msSql & "      ,ISNULL(ISNULL(V2.acvBgtYear,V1.acvBgtYear),V.acvBgtYear) AS acvBgtYear"
                ' The month falls back to the level-1 header's acmMonth before V's own budget
                ' month, so a V1 row without a budget month takes its header's month.
                msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(V2.acvBgtMonth,V1.acvBgtMonth),M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth"

            End If
            ' Tier 2 adds the key columns of each level, so each row can be traced back to the
            ' records it came from.
            If OtherFieldKind >= 2 Then
                msSql = msSql & "      ,ISNULL(V1.acmNo1,PV.acmNo1) AS acmNo1,ISNULL(V1.acvNo1,PV.acvNo1) AS acvNo1" & vbCrLf
                msSql = msSql & "      ,ISNULL(V2.acmNo2,PV.acmNo2) AS acmNo2" & vbCrLf
                msSql = msSql & "      ,PV.acpPayNo,PV1.acpPayNo1,PV1.acvSubNo1" & vbCrLf
                ' Product-case columns come only from the level-2 header. The remainder sections
                ' put NULL here, except the third, which reads them through its own M2 join.
                msSql = msSql & "     ,M2.acmProdCaseNum, M2.acmProdCaseName, M2.acmProdCaseDate, M2.acmProdCaseVDate, M2.acmProdCaseSDate, M2.acmProdCaseEDate, M2.acmProdCaseKind  " & vbCrLf
                ' acvRePayNo and the exchange numbers come from the payment levels. The remainder
                ' sections mostly put '' rather than NULL in these text columns.
                msSql = msSql & "      , PV1.acvRePayNo "
                msSql = msSql & "      , PV.acvExchNo As acvExchNoPV , PV1.acvExchNo As acvExchNoPV1 , PV1.acvExchNo1 As acvExchNo1PV1 "
            End If
            If OtherFieldKind >= 3 Then
                ' Prv is the amount of the nearest level above the row's own level. For a payment
                ' row it is the V2 amount, else the V1 amount, else the V amount.
                msSql = msSql & "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN ISNULL(ISNULL(ISNULL(V2.acvMoney,V1.acvMoney),V.acvMoney),PV.acvMoney)" & vbCrLf
                ' For a V2 row, the parent amount is V1's, or V's when the V2 hangs directly under
                ' V. A V1 row and a V row both show V's amount.
                msSql = msSql & "        WHEN V2.acvNo2 IS NOT NULL THEN ISNULL(V1.acvMoney,V.acvMoney) ELSE V.acvMoney END),0) AS acvMoney_Prv" & vbCrLf
                '百本項目
                msSql = msSql & "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 11 WHEN PV.acvSubNo IS NOT NULL THEN (CASE WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 WHEN V.acvNo IS NOT NULL THEN 1 ELSE 11 END)" & vbCrLf
                ' The parent kind is chosen the same way. For example, a payment under a V2 gives
                ' 3, a payment directly under V gives 1, a V2 directly under V gives 1, and a
                ' sub-payment gives 11. V1 and V rows both give 1.
                msSql = msSql & "        WHEN V2.acvNo2 IS NOT NULL THEN (CASE WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) ELSE 1 END),0) AS acvMoney_Kind_Prv" & vbCrLf

            End If
            msSql = msSql & " FROM" & vbCrLf
            ' ActVisa is the root of the detail section and every other level attaches to it, so a
            ' child whose ActVisa line does not exist never appears here.
            msSql = msSql & " ActVisa V " & vbCrLf
            ' This join is not nested, so its filters remove whole V rows from the detail section.
            ' The ON starts with the year test when a year is given.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse UnitPassFlag1 <> Nothing Then
                msSql = msSql & " JOIN ActMain M ON "
                ' The caller must bind @acmYear whenever acmYear > 0, and @SDate and @EDate
                ' whenever those strings are non-empty. Zero or a negative year means no year
                ' filter.
                If acmYear > 0 Then
                    ' The year test sits in the ON of an inner join, so it filters V rows exactly
                    ' as a WHERE would.
                    msSql = msSql & " V.acmYear=@acmYear AND "
                End If
                ' The main header is keyed on year and number only. Unlike the lower levels, it is
                ' not redirected through acmNoPrv.
                msSql = msSql & "M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
                ' The full pass flag takes precedence over the unit pass flag. A NULL flag is read
                ' as '0' (not passed).
                If PassFlag1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M.acmPassFlag,'0')='" & PassFlag1 & "' " & vbCrLf
                ElseIf UnitPassFlag1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M.acmUnitPassFlag,'0')='" & UnitPassFlag1 & "' " & vbCrLf
                End If

                ' The date range is applied to the date that matches the pass filter: the pass
                ' date, else the unit pass date, else the document date.
                If PassFlag1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M.acmPassDate<=@EDate " & vbCrLf
                    End If
                ElseIf UnitPassFlag1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M.acmUnitPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M.acmUnitPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        ' When acmDate is NULL, a date is built as year+1911/MM/DD, with a missing
                        ' day taken as 1. For example, year 112, month 3 and no day give
                        ' "2023/03/01". It is compared as text, so @SDate and @EDate must use the
                        ' same zero-padded form.
                        msSql = msSql & "AND (M.acmDate>=@SDate OR (M.acmDate IS NULL AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    ' RIGHT('0'+...,2) pads single-digit months and days, so month 3 gives "03"
                    ' while month 11 stays "11". This keeps the text comparison aligned with a
                    ' zero-padded @EDate.
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M.acmDate<=@EDate OR (M.acmDate IS NULL AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' The JOIN to ActMain1 is nested inside this LEFT JOIN. Its ON is the first one after
            ' it, and the ON at the end belongs to the LEFT JOIN. A pass or date filter on M1
            ' therefore only drops the V1 rows; the V row stays and its V1 columns come back NULL.
            msSql = msSql & " LEFT OUTER JOIN ActVisa1 V1 " & vbCrLf
            ' M1 is also needed whenever OtherFieldKind >= 1, because its columns are selected.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse UnitPassFlagM1 <> Nothing Then
                msSql = msSql & "JOIN ActMain1 M1 ON "
                If acmYear > 0 Then
                    ' This year test in the inner ON limits which V1 rows can pair with a header.
                    ' The LEFT JOIN's own ON below repeats the test.
                    msSql = msSql & " V1.acmYear=@acmYear AND "
                End If
                ' The header row is found through acmNoPrv when it is set, so a line that points
                ' at an earlier main record uses that record's header.
                msSql = msSql & " M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf

                ' The rule is the same as at the main level. The full pass flag is tested if set,
                ' else the unit pass flag, and the date range uses the pass date that matches.
                If PassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmPassFlag,'0')='" & PassFlagM1 & "' " & vbCrLf
                ElseIf UnitPassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmUnitPassFlag,'0')='" & UnitPassFlagM1 & "' " & vbCrLf
                End If
                If PassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate<=@EDate " & vbCrLf
                    End If
                ElseIf UnitPassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' This ON closes the LEFT JOIN of V1 to V. Moving the M1 block after it would turn the
            ' M1 filter into a filter on whole V rows.
            msSql = msSql & " ON "
            ' A V1 row from another year fails this ON and simply does not attach. The V row
            ' stays, with NULL V1 columns.
            If acmYear > 0 Then
                msSql = msSql & " V1.acmYear=@acmYear AND "
            End If
            msSql = msSql & "V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
            ' V2 is attached the same way, with its header M2 nested inside. The M2 join condition
            ' has no unit flag, because this level only has PassFlagM2.
            msSql = msSql & " LEFT OUTER JOIN ActVisa2 V2 " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse PassFlagM2 <> Nothing Then
                msSql = msSql & "JOIN ActMain2 M2 ON "
                If acmYear > 0 Then
                    msSql = msSql & " V2.acmYear=@acmYear AND "
                End If
                ' The level-2 header is also found through acmNoPrv. It must match both the
                ' level-1 and the level-2 numbers.
                msSql = msSql & "M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                If PassFlagM2 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M2.acmPassFlag,'0')='" & PassFlagM2 & "' " & vbCrLf
                End If
                ' This level has no unit pass date. A date range uses acmPassDate only for code
                ' "3"; otherwise it uses the document date with the built fallback.
                If PassFlagM2 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate<=@EDate " & vbCrLf
                    End If

                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If

            ' This ON closes the V2 left join. As with V1, a filter on M2 only drops V2 rows.
            msSql = msSql & " ON "
            If acmYear > 0 Then
                msSql = msSql & " V2.acmYear=@acmYear AND "
            End If
            msSql = msSql & "V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
            ' The same zero-key rule applies here: a V2 row with acmNo1 = 0 and acvNo1 = 0 hangs
            ' directly under V and matches when no V1 row exists.
            msSql = msSql & "                                And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
            msSql = msSql & " Left OUTER JOIN" & vbCrLf
            ' The parentheses group PV with P and with the nested PV1/P1 join, so the filters on P
            ' and P1 only remove payment rows and never the budget line they hang off.
            msSql = msSql & " (ActPayVisa PV " & vbCrLf
            ' The payment header is joined when a date, the extra columns or a payment pass state
            ' is requested.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse PassFlagP <> Nothing Then
                msSql = msSql & " JOIN ActPay P ON "
                If acmYear > 0 Then
                    msSql = msSql & " PV.acmYear=@acmYear AND "
                End If
                ' Besides the main number, taken through acmNoPrv, the payment header is keyed on
                ' pay year and pay number, so payments with the same number in different pay years
                ' stay separate.
                msSql = msSql & "P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If PassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P.acpPassFlag,'0')='" & PassFlagP & "' " & vbCrLf
                End If
                If PassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    ' The fallback date for a payment is built from pay year, month and day, with
                    ' no default for the day. A NULL pay day makes the built text NULL, so a row
                    ' with neither acmDate nor a pay day fails the test.
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            msSql = msSql & "  LEFT OUTER JOIN" & vbCrLf
            ' Sub-payments in PV1 are left joined to PV inside the bracket, with their header P1
            ' nested in the same way.
            msSql = msSql & "  ActPayVisa1 PV1 " & vbCrLf
            ' The P1 join follows the sub-payment state UnitPassFlagP, not the payment state
            ' PassFlagP.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse UnitPassFlagP <> Nothing Then
                msSql = msSql & " JOIN ActPay1 P1 ON "
                If acmYear > 0 Then
                    msSql = msSql & " PV1.acmYear=@acmYear AND "
                End If
                ' The sub-payment header adds acpPayNo1 to the payment key.
                msSql = msSql & "P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
                If UnitPassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P1.acpPassFlag,'0')='" & UnitPassFlagP & "' " & vbCrLf
                End If
                If UnitPassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P1.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P1.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        ' For sub-payments the year is taken from acpPayYear1 when it is set, and
                        ' from acpPayYear otherwise.
                        msSql = msSql & "AND (P1.acmDate>=@SDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P1.acmDate<=@EDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' This ON ties each PV1 row to its PV by the whole payment key: every level number,
            ' the pay year, the pay number and acvSubNo.
            msSql = msSql & "  ON "
            If acmYear > 0 Then
                msSql = msSql & " PV1.acmYear=@acmYear AND "
            End If
            msSql = msSql & "PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
            msSql = msSql & "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
            msSql = msSql & "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
            msSql = msSql & "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
            msSql = msSql & " )" & vbCrLf
            ' This ON attaches the whole bracketed payment block to V. It must stay after the
            ' closing bracket.
            msSql = msSql & " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            ' A level that is skipped is stored with 0 in its key columns. When V1 or V2 is
            ' missing, ISNULL(...,0) lets a payment that sits directly under V (or under V1) still
            ' match.
            msSql = msSql & " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
            msSql = msSql & " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf
            If acmYear > 0 Then
                ' When neither a date nor a unit pass flag is given, ActMain is not joined, and
                ' this WHERE is the only year test on V. The test uses V's year, with PV's year as
                ' a fallback.
                msSql = msSql & " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
            End If
        End If
        '第一項1.原預算的分配數 + 原預算的流用2轉入 - 原預算的流用3轉入 - 
        '流用預算支付數
        If Kind1Res2_3_11Flag = True Then
            ' UNION ALL keeps identical rows from different sections. Each section is a separate
            ' amount and must not be collapsed.
            If isUnion = True Then msSql = msSql & "UNION ALL" & vbCrLf
            isUnion = True
            ' Every remainder section selects the same leading columns in the same order as the
            ' detail section, reading them from its derived table E.
            msSql = msSql & "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' The remainder of the original line is its acvMoney minus everything passed down one
            ' level. Each child counts as its money plus its adjustment. For example, V = 1000, V1
            ' children 300 and -50, direct V2 100 and direct PV 200 give 1000 - 550 = 450.
            msSql = msSql & "      ,acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney,0 AS acvAdjustMoney,1 AS acvMoney_Kind" & vbCrLf
            ' The ResFlag records which child level consumed the amount. The V1 level wins over
            ' V2, and V2 wins over payments (11).
            msSql = msSql & "      ,(CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
            msSql = msSql & "      ,acmYear,acmNo" & vbCrLf
            msSql = msSql & "      ,acvMemo" & vbCrLf
            ' A V-level remainder has no previous number of its own, so its acmNo is repeated as
            ' acmNoPrv.
            msSql = msSql & "      , acmNo AS acmNoPrv" & vbCrLf
            ' These NULL placeholders keep the column count and order equal to the detail section,
            ' which UNION ALL needs.
            msSql = msSql & "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
            msSql = msSql & "    , Null As acpPayYear1 "
            If OtherFieldKind >= 1 Then
                ' acmPayName is read from E. E selects M.acmPayName whenever OtherFieldKind >= 1,
                ' so the column always exists when it is requested.
                msSql = msSql & "      , acmPayName " & vbCrLf
                msSql = msSql & "      ,NULL AS acmSubsidyCode " & vbCrLf
                msSql = msSql & "      ,acvNo,NULL AS acvSubNo,NULL As acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' VMoney is likewise E's unreduced amount.
                msSql = msSql & "      ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                msSql = msSql & "      ,acvBgtYear"
                msSql = msSql & "      ,acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                ' The tier-2 keys are NULL because this row stands for the V line itself, not for
                ' any child.
                msSql = msSql & "      ,NULL AS acmNo1,NULL AS acvNo1,NULL AS acmNo2,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                msSql = msSql & "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind   " & vbCrLf
                msSql = msSql & "      ,  '' As acvRePayNo "
                msSql = msSql & "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1 "
            End If
            ' The acvMoney named here is E's raw column, not the reduced value aliased above,
            ' because a SELECT cannot read its own aliases. Prv is therefore the amount before
            ' subtraction.
            If OtherFieldKind >= 3 Then msSql = msSql & "      ,acvMoney AS acvMoney_Prv,1 AS acvMoney_Kind_Prv" & vbCrLf
            msSql = msSql & "FROM (" & vbCrLf
            ' E has one row per ActVisa line, holding its own values plus three correlated sums of
            ' what was passed down to children.
            msSql = msSql & "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag,acvMemo" & vbCrLf
            msSql = msSql & " ,V.acmYear,V.acmNo,V.acvNo,acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                msSql = msSql & "      ,V.acvBgtYear AS acvBgtYear"
                msSql = msSql & "      ,V.acvBgtMonth AS acvBgtMonth" & vbCrLf
            End If
            ' SUM over no rows returns NULL, and the IS NOT NULL tests below rely on that to mean
            ' "no children". Children removed by the pass or date filter are not counted as
            ' consumed.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa1 V1 " & vbCrLf
            ' This header join tests no OtherFieldKind, because nothing is selected from M1 here.
            ' It has no year test either, since the WHERE below ties V1 to the current V row's
            ' year.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse UnitPassFlagM1 <> Nothing Then
                msSql = msSql & " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
                If PassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmPassFlag,'0')='" & PassFlagM1 & "' " & vbCrLf
                ElseIf UnitPassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmUnitPassFlag,'0')='" & UnitPassFlagM1 & "' " & vbCrLf
                End If
                If PassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate<=@EDate " & vbCrLf
                    End If
                ElseIf UnitPassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' The correlation ties the sum to the current V row. The joins above only narrow which
            ' children count.
            msSql = msSql & "  WHERE V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out_V1" & vbCrLf
            ' Level-2 transfers are summed the same way, with the date and pass filters applied
            ' through their M2 header.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse PassFlagM2 <> Nothing Then
                msSql = msSql & " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
                If PassFlagM2 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M2.acmPassFlag,'0')='" & PassFlagM2 & "' " & vbCrLf
                End If
                If PassFlagM2 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            msSql = msSql & "  WHERE V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
            ' Only transfers recorded directly under V (level-1 keys are 0) are counted here.
            ' Transfers under a V1 row are already inside acvMoney_Out_V1 and would otherwise be
            ' subtracted twice.
            msSql = msSql & "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out_V2" & vbCrLf
            ' Payment amounts under V are summed the same way, filtered through the ActPay header.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse PassFlagP <> Nothing Then
                msSql = msSql & " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If PassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P.acpPassFlag,'0')='" & PassFlagP & "' " & vbCrLf
                End If
                If PassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            msSql = msSql & "  WHERE PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            ' Only payments made directly against V (level-1 and level-2 keys all 0) are
            ' subtracted at this level.
            msSql = msSql & "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
            msSql = msSql & "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out_P" & vbCrLf
            ' E carries the main header's name whenever ActMain is joined for dates or extra
            ' columns, so the outer SELECT can read acmPayName.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 Then
                msSql = msSql & " , M.acmPayName " & vbCrLf
            End If
            msSql = msSql & "FROM actVisa V " & vbCrLf
            ' Unlike the detail section, this join is also needed for OtherFieldKind >= 1, because
            ' acmPayName is taken from M.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse UnitPassFlag1 <> Nothing Then
                msSql = msSql & " JOIN ActMain M ON "
                If acmYear > 0 Then
                    msSql = msSql & " V.acmYear=@acmYear AND "
                End If
                msSql = msSql & "M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
                If PassFlag1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M.acmPassFlag,'0')='" & PassFlag1 & "' " & vbCrLf
                ElseIf UnitPassFlag1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M.acmUnitPassFlag,'0')='" & UnitPassFlag1 & "' " & vbCrLf
                End If
                If PassFlag1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M.acmPassDate<=@EDate " & vbCrLf
                    End If
                ElseIf UnitPassFlag1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M.acmUnitPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M.acmUnitPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M.acmDate>=@SDate OR (M.acmDate IS NULL AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M.acmDate<=@EDate OR (M.acmDate IS NULL AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If

                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M.acmDate IS NOT NULL OR (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M.acmDate IS NOT NULL OR (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate) " & vbCrLf
                    End If
                End If
            End If
            If acmYear > 0 Then
                ' This year filter applies to the V rows that E summarises. The sub-queries follow
                ' it through their correlation to V.
                msSql = msSql & " WHERE V.acmYear=@acmYear "
            End If
            ' E is closed here and filtered at the outer level, where a line's amount can be
            ' compared with the sums of its children.
            msSql = msSql & ") E WHERE "
            ' A row is emitted only when at least one child exists and the children do not use up
            ' the whole amount. Lines with no children are already reported by the first section.
            msSql = msSql & "E.acvMoney<>(ISNULL(E.acvMoney_Out_V1,0)+ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V1 IS NOT NULL OR E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL )" & vbCrLf
        End If
        '第二項 2.圖利、歲出賸餘解庫繳回數、流用繳回數 - 實現數 - 其他減項
        If Kind2Res3_11Flag = True Then
            ' For example, a V1 of 600 with a V2 transfer of 100 and a direct payment of 200 gives
            ' a remainder of 300, with ResFlag 3 because V2 children exist.
            If isUnion = True Then msSql = msSql & "UNION ALL" & vbCrLf
            isUnion = True
            '對於第一項有的話則減掉此項
            msSql = msSql & "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Level-1 remainder: the V1 amount minus direct V2 transfers and direct payments under
            ' that V1.
            msSql = msSql & "      ,acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney,0 AS acvAdjustMoney,2 AS acvMoney_Kind" & vbCrLf
            ' 3 when V2 children exist, else 11 for payments only.
            msSql = msSql & "      ,(CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
            msSql = msSql & "      ,acmYear,acmNo" & vbCrLf
            msSql = msSql & "      ,acvMemo" & vbCrLf
            ' acmNoPrv comes from E, where it is V1's previous number or, failing that, the V
            ' number.
            msSql = msSql & "      ,  acmNoPrv " & vbCrLf
            msSql = msSql & "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
            msSql = msSql & "    , Null As acpPayYear1 "
            If OtherFieldKind >= 1 Then
                msSql = msSql & "      ,acmPayName " & vbCrLf
                ' M1 provides the subsidy code and the mark date for a level-1 remainder. It sits
                ' in the M1 mark-date column, matching the detail section.
                msSql = msSql & "      ,acmSubsidyCode  " & vbCrLf
                msSql = msSql & "      ,acvNo,NULL AS acvSubNo,acmMarkDate As acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' VMoney is the parent line's amount and V1Money is the unreduced V1 amount;
                ' acvMoney above is the reduced one.
                msSql = msSql & "      ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                msSql = msSql & "      ,acvBgtYear"
                msSql = msSql & "      ,acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                ' acmNo1 and acvNo1 identify the V1 row. The deeper keys are NULL.
                msSql = msSql & "      ,acmNo1,acvNo1,NULL AS acmNo2,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                msSql = msSql & "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                msSql = msSql & "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1 "
            End If
            If OtherFieldKind >= 3 Then msSql = msSql & "      ,acvMoney AS acvMoney_Prv,2 AS acvMoney_Kind_Prv" & vbCrLf
            msSql = msSql & "FROM (" & vbCrLf
            ' V is left joined and may be missing, so each value falls back from V1 to V.
            msSql = msSql & "SELECT ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            msSql = msSql & " ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            msSql = msSql & " ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & vbCrLf
            msSql = msSql & " ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag,ISNULL(V1.acvMemo,V.acvMemo) AS acvMemo" & vbCrLf

            ' When V1 has no acmNoPrv, the V number is reported as the previous number.
            msSql = msSql & "      ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv " & vbCrLf

            ' V1's own year, number and unreduced amount feed the remainder calculation in the
            ' outer SELECT.
            msSql = msSql & " ,V1.acmYear,V1.acmNo,V1.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' M1 is joined whenever OtherFieldKind >= 1, so these columns are always available
                ' when requested.
                msSql = msSql & "      ,M1.acmPayName AS acmPayName " & vbCrLf
                msSql = msSql & "      ,M1.acmSubsidyCode AS acmSubsidyCode " & vbCrLf
                msSql = msSql & "      ,V1.acvNo,M1.acmMarkDate"
                msSql = msSql & "      ,V.acvMoney as VMoney"
                msSql = msSql & "      ,M1.acmMonth"
                msSql = msSql & "      ,ISNULL(V1.acvBgtYear,V.acvBgtYear) AS acvBgtYear"
                ' The month falls back as in the detail section: V1's budget month, then its
                ' header's month, then V's budget month.
                msSql = msSql & "      ,ISNULL(ISNULL(V1.acvBgtMonth,M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                msSql = msSql & " ,V1.acmNo1,V1.acvNo1" & vbCrLf
                msSql = msSql & "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                msSql = msSql & "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If
            ' The sums in this section are correlated to the current V1 row instead of to V.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse PassFlagM2 <> Nothing Then
                msSql = msSql & " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
                If PassFlagM2 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M2.acmPassFlag,'0')='" & PassFlagM2 & "' " & vbCrLf
                End If
                If PassFlagM2 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' Only V2 rows under this exact V1 row (level-1 keys equal) are summed.
            msSql = msSql & "  WHERE V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo" & vbCrLf
            msSql = msSql & "  And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out_v2" & vbCrLf
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse PassFlagP <> Nothing Then
                msSql = msSql & " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If PassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P.acpPassFlag,'0')='" & PassFlagP & "' " & vbCrLf
                End If
                If PassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            msSql = msSql & "  WHERE PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo" & vbCrLf
            msSql = msSql & "  AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
            ' Payments made directly against a V1 row carry 0 in the level-2 keys. Payments under
            ' a V2 row are handled in the next section.
            msSql = msSql & "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out_P" & vbCrLf
            ' actVisa1 is the root here, so a level-1 line is considered even when its parent V
            ' has no row. In that case the V fallbacks are NULL.
            msSql = msSql & "FROM actVisa1 V1 " & vbCrLf
            ' This join is needed for dates, pass states and OtherFieldKind >= 1, since M1 columns
            ' are selected in E.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse UnitPassFlagM1 <> Nothing Then
                msSql = msSql & " JOIN ActMain1 M1 ON "
                If acmYear > 0 Then
                    msSql = msSql & " V1.acmYear=@acmYear AND "
                End If
                ' The header is found the same way as in the detail section, through acmNoPrv.
                msSql = msSql & "M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
                If PassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmPassFlag,'0')='" & PassFlagM1 & "' " & vbCrLf
                ElseIf UnitPassFlagM1 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M1.acmUnitPassFlag,'0')='" & UnitPassFlagM1 & "' " & vbCrLf
                End If
                If PassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmPassDate<=@EDate " & vbCrLf
                    End If
                ElseIf UnitPassFlagM1 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' V is matched on its three key columns only, so it supplies fallback values and
            ' VMoney without filtering V1 rows.
            msSql = msSql & "     LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
            If acmYear > 0 Then
                ' The year filter applies to the V1 rows this section summarises.
                msSql = msSql & " WHERE V1.acmYear=@acmYear "
            End If
            ' As in the first section: emitted only when children exist and do not use up the V1
            ' amount.
            msSql = msSql & ") E WHERE E.acvMoney<>(ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL)" & vbCrLf
        End If
        '第三項 - 實現數 - 其他減項
        If Kind3Res11Flag = True Then
            ' For example, a V2 of 400 with payments of 150 and 50 under it gives a remainder of
            ' 200, flagged 11.
            If isUnion = True Then msSql = msSql & "UNION ALL" & vbCrLf
            isUnion = True
            '對於第一項有的話則減掉此項
            msSql = msSql & "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Level-2 remainder: the V2 amount minus payments recorded under that V2 row.
            msSql = msSql & "      ,acvMoney-IsNull(acvMoney_Out,0) AS acvMoney,0 AS acvAdjustMoney,3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" & vbCrLf
            msSql = msSql & "      ,acmYear,acmNo" & vbCrLf
            msSql = msSql & "      ,acvMemo" & vbCrLf
            ' acmNoPrv comes from E, falling back from V2 to V1 and then to the V number.
            msSql = msSql & "       , acmNoPrv  " & vbCrLf
            ' This is the first remainder section that fills acvNo2, taking V2's own number from
            ' E.
            msSql = msSql & "      ,acvNo2,NULL AS acpPayYear" & vbCrLf
            msSql = msSql & "    , Null As acpPayYear1 "
            If OtherFieldKind >= 1 Then
                msSql = msSql & "      ,acmPayName " & vbCrLf
                msSql = msSql & "      ,acmSubsidyCode " & vbCrLf
                ' The OtherFieldKind 1 columns are listed in a different order here than in the
                ' first section.
                msSql = msSql & "      ,acvNo,NULL AS acpPayNo,NULL AS acmMarkDateM1,acmMarkDate AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' VMoney and V1Money are the ancestors' raw amounts, and V2Money is the unreduced
                ' V2 amount.
                msSql = msSql & "      ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                msSql = msSql & "      ,acvBgtYear"
                msSql = msSql & "      ,acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                msSql = msSql & "      ,acmNo1,acvNo1,acmNo2,NULL AS acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                ' OtherFieldKind >= 2 implies >= 1, so M2 is joined below whenever these names are
                ' read.
                msSql = msSql & "     ,acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate, acmProdCaseKind  " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                msSql = msSql & "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If
            If OtherFieldKind >= 3 Then msSql = msSql & "      ,acvMoney AS acvMoney_Prv,3 AS acvMoney_Kind_Prv" & vbCrLf
            msSql = msSql & "FROM (" & vbCrLf
            msSql = msSql & "SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(V2.acvPrePayFlag,V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag,ISNULL(ISNULL(V2.acvMemo,V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf

            msSql = msSql & "       ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  " & vbCrLf

            ' V2's own keys and unreduced amount are the inputs to the outer remainder.
            msSql = msSql & " ,V2.acmYear,V2.acmNo,V2.acvNo2,V2.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' The level-2 header's name and subsidy code win over the level-1 header's.
                msSql = msSql & "      ,ISNULL(M2.acmPayName,M1.acmPayName) AS acmPayName " & vbCrLf
                msSql = msSql & "      ,ISNULL(M2.acmSubSidyCode,M1.acmSubSidyCode) AS acmSubSidyCode " & vbCrLf
                msSql = msSql & "      ,V2.acvNo,M2.acmMarkDate" & vbCrLf
                msSql = msSql & "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money"
                msSql = msSql & "      ,M1.acmMonth" & vbCrLf
                msSql = msSql & "      ,ISNULL(ISNULL(V2.acvBgtYear,V1.acvBgtYear),V.acvBgtYear) AS acvBgtYear"
                msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(V2.acvBgtMonth,V1.acvBgtMonth),M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                msSql = msSql & " ,V2.acmNo1,V2.acvNo1,V2.acmNo2" & vbCrLf
                msSql = msSql & "     ,acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate, acmProdCaseKind  " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                msSql = msSql & "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If
            ' Payments are matched on every key up to the level-2 numbers, so payments under a
            ' sibling V2 row are not counted.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse EDate <> Nothing OrElse PassFlagP <> Nothing Then
                msSql = msSql & " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If PassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P.acpPassFlag,'0')='" & PassFlagP & "' " & vbCrLf
                End If
                If PassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            msSql = msSql & "  WHERE  PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo" & vbCrLf
            msSql = msSql & "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1" & vbCrLf
            msSql = msSql & "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out" & vbCrLf
            ' actVisa2 is the root, so each level-2 line is summarised once, whatever its
            ' ancestors.
            msSql = msSql & "FROM actVisa2 V2 " & vbCrLf
            ' M2 is joined for dates, the level-2 pass state, or when extra columns are selected
            ' from it.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse PassFlagM2 <> Nothing Then
                msSql = msSql & " JOIN ActMain2 M2 ON "
                If acmYear > 0 Then
                    msSql = msSql & " V2.acmYear=@acmYear AND "
                End If
                msSql = msSql & "M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                If PassFlagM2 <> Nothing Then
                    msSql = msSql & "AND ISNULL(M2.acmPassFlag,'0')='" & PassFlagM2 & "' " & vbCrLf
                End If
                If PassFlagM2 = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND M2.acmPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' V1 and V are left joined so a V2 row without a level-1 parent still appears, taking
            ' its values from V.
            msSql = msSql & "     LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' M1 is joined only when its month and name are selected.
                msSql = msSql & " LEFT OUTER JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            End If
            ' V is matched on its three key columns and only supplies fallbacks and VMoney.
            msSql = msSql & "     LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
            If acmYear > 0 Then
                ' The year filter applies to the V2 rows this section summarises.
                msSql = msSql & " WHERE V2.acmYear=@acmYear "
            End If
            ' A V2 row with no payments, or whose payments use up the whole amount, produces no
            ' row.
            msSql = msSql & ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        End If
        '第四項百本 11 實際數(12)
        If Kind11Res12Flag = True Then
            ' This is the last section, so isUnion is not updated afterwards.
            If isUnion = True Then msSql = msSql & "UNION ALL" & vbCrLf

            msSql = msSql & "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Payment remainder: the PV amount minus its sub-payments in PV1, flagged 12.
            msSql = msSql & "      ,acvMoney-IsNull(acvMoney_Out,0) AS acvMoney,0 AS acvAdjustMoney,11 AS acvMoney_Kind,12 AS acvMoney_ResFlag" & vbCrLf
            ' The year and number are the payment row's own.
            msSql = msSql & "      ,acmYear,acmNo" & vbCrLf
            msSql = msSql & "      ,acvMemo" & vbCrLf
            msSql = msSql & "      , acmNoPrv " & vbCrLf
            ' acvNo2 and acpPayYear come from the payment row. acpPayYear1 stays NULL, as in the
            ' other remainder sections.
            msSql = msSql & "      ,acvNo2,acpPayYear" & vbCrLf
            msSql = msSql & "    , Null As acpPayYear1 "
            If OtherFieldKind >= 1 Then
                msSql = msSql & "      , acmPayName " & vbCrLf
                ' This section does not read a subsidy code, so the column is NULL.
                msSql = msSql & "      ,NULL AS acmSubsidyCode " & vbCrLf
                ' Only the payment header's mark date is filled. The other levels' mark dates are
                ' NULL.
                msSql = msSql & "      ,acvNo,acvSubNo,NULL AS acmMarkDateM1,NULL AS acmMarkDateM2,acpMarkDate AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' PVMoney is the unreduced payment amount, shown next to its ancestors' raw
                ' amounts.
                msSql = msSql & "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf
                msSql = msSql & "      ,acvBgtYear"
                msSql = msSql & "      ,acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                msSql = msSql & "      ,acmNo1,acvNo1,acmNo2,acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                msSql = msSql & "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                ' acvExchNoPV is passed through from E, where it is PV's exchange number. The
                ' sub-payment exchange columns stay ''.
                msSql = msSql & "      ,   acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If
            If OtherFieldKind >= 3 Then msSql = msSql & "      ,acvMoney AS acvMoney_Prv,11 AS acvMoney_Kind_Prv" & vbCrLf

            msSql = msSql & "FROM (" & vbCrLf
            ' Descriptive values fall back from the payment to V2, V1 and then V.
            msSql = msSql & "SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
            msSql = msSql & " ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
            ' acmNoPrv follows the same chain, ending at V's own number.
            msSql = msSql & "      ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf
            ' These are the payment's own keys and unreduced amount, which the outer SELECT
            ' reduces by the sub-payment sum.
            msSql = msSql & " ,PV.acmYear,PV.acmNo,PV.acvNo2,PV.acpPayYear,PV.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' P is joined whenever OtherFieldKind >= 1, so acpMarkDate is available here.
                msSql = msSql & " ,PV.acvNo,PV.acvSubNo,P.acpMarkDate" & vbCrLf
                msSql = msSql & " ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money"
                ' V1.acmYear is set whenever a V1 row matched, so V.acvBgtYear is reached only for
                ' payments with no matching V1 row. V2's budget year is not consulted.
                msSql = msSql & " ,ISNULL(ISNULL(V1.acvBgtYear,V1.acmYear),V.acvBgtYear) As acvBgtYear"
                ' The budget month falls back to the month of the level-1 header, then to V's
                ' month. TOP 1 picks a single header if several match.
                msSql = msSql & " ,ISNULL(ISNULL(V1.acvBgtMonth,(SELECT TOP 1 M1Z.acmMonth FROM actMain1 M1Z WHERE M1Z.acmYear=V1.acmYear And M1Z.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)   And M1Z.acmNo1=V1.acmNo1)),V.acvBgtMonth) As acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                msSql = msSql & " ,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acpPayNo" & vbCrLf
                msSql = msSql & "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind   " & vbCrLf
                msSql = msSql & "      , '' As acvRePayNo "
                msSql = msSql & "      , PV.acvExchNo As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If
            ' The sub-payments are matched on the full PV key, including pay year, pay number and
            ' sub number.
            msSql = msSql & " ,(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa1 PV1 " & vbCrLf
            ' P1 is joined only when a date or a sub-payment pass state is given.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse UnitPassFlagP <> Nothing Then
                ' P1 narrows which sub-payments count, using their header's pass state and dates.
                msSql = msSql & "  JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
                If UnitPassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P1.acpPassFlag,'0')='" & UnitPassFlagP & "' " & vbCrLf
                End If
                If UnitPassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P1.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P1.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P1.acmDate>=@SDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P1.acmDate<=@EDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' The sub-payments are tied to this payment by every key column, so only its own
            ' children are summed.
            msSql = msSql & "  WHERE  PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
            msSql = msSql & "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
            msSql = msSql & "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
            msSql = msSql & "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
            msSql = msSql & "  ) AS acvMoney_Out" & vbCrLf

            ' When ActPay is joined, its acpPayName is tried first, then the M2, M1 and M headers
            ' joined below.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 Then
                msSql = msSql & " ,  IsNull(IsNull(IsNull(P.acpPayName , M2.acmPayName), M1.acmPayName), M.acmPayName) As acmPayName  " & vbCrLf
            Else
                ' Without ActPay in the FROM, the name comes only from the headers.
                msSql = msSql & " ,   IsNull(IsNull(M2.acmPayName, M1.acmPayName),M.acmPayName) As acmPayName  " & vbCrLf
            End If

            ' actPayVisa is the root here, so each payment row is summarised once.
            msSql = msSql & "FROM actPayVisa PV " & vbCrLf
            ' P is joined for dates, extra columns or a payment pass state. It is an inner join,
            ' so a payment whose header fails these filters is dropped.
            If SDate <> Nothing OrElse EDate <> Nothing OrElse OtherFieldKind >= 1 OrElse PassFlagP <> Nothing Then
                msSql = msSql & "  JOIN ActPay P ON "
                If acmYear > 0 Then
                    msSql = msSql & " PV.acmYear=@acmYear AND "
                End If
                msSql = msSql & "P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If PassFlagP <> Nothing Then
                    msSql = msSql & "AND ISNULL(P.acpPassFlag,'0')='" & PassFlagP & "' " & vbCrLf
                End If
                If PassFlagP = "1" Then
                    If SDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND P.acpPassDate<=@EDate " & vbCrLf
                    End If
                Else
                    If SDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        msSql = msSql & "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' V2, V1 and V are left joined on the payment's key prefixes and only supply fallbacks
            ' and raw amounts.
            msSql = msSql & "     LEFT OUTER JOIN actVisa2 V2 ON PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
            msSql = msSql & "     LEFT OUTER JOIN actVisa1 V1 ON PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
            msSql = msSql & "     LEFT OUTER JOIN actVisa V ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            '計畫編號若在行政院核定及立法院審議以第1.2筆為準,故利用acmNoPrv
            msSql = msSql & "     Left Join ActMain2 M2 On M2.acmYear=PV.acmYear And M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M2.acmNo1=IsNull(PV.acmNo1,0) And M2.acmNo2=IsNull(PV.acmNo2,0)" & vbCrLf
            ' The level-1 and level-2 headers are found through the payment's own numbers, with
            ' ISNULL(...,0) used for missing level numbers.
            msSql = msSql & "     Left Join ActMain1 M1 On M1.acmYear=PV.acmYear And M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=IsNull(PV.acmNo1,0) " & vbCrLf
            ' The main header is found through acmNoPrv when set, else the payment's acmNo.
            msSql = msSql & "     Left Join ActMain M  On   M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  " & vbCrLf

            ' The year filter is applied to the payment row itself.
            If acmYear > 0 Then
                ' The year filter applies to the payment row.
                msSql = msSql & " WHERE PV.acmYear=@acmYear "
            End If
            ' A payment appears only when sub-payments exist and leave part of its amount. For
            ' example, PV 500 with sub-payments summing 300 gives 200, while sub-payments summing
            ' 500 give no row.
            msSql = msSql & ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        End If
        ' At least one section is always on, so the text is never empty. The caller runs it and
        ' binds the parameters it names.
        Return msSql
    End Function

End Class
