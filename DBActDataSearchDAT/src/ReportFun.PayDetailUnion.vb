' Builds, without running it, the SQL text for a report of paid amounts spread over five linked
' record levels. The levels are ActVisa (V), ActVisa1 (V1), ActVisa2 (V2), ActPayVisa (PV) and
' ActPayVisa1 (PV1), and each can be joined to its own header table: ActMain, ActMain1, ActMain2,
' ActPay or ActPay1. _GetPayDetailSQL first narrows the date range against the fiscal year and
' turns the PassMode codes into per-level status filters. It then appends up to five SELECT blocks
' joined by UNION ALL. The first walks every path down the levels and takes each value from the
' deepest level present; the other four each return what is left of one level's amount after its
' qualifying children are subtracted. Within one call every block must emit the same columns in
' the same order for the chosen OtherFieldKind, and the caller runs the text and binds @acmYear,
' @SDate and @EDate.
Imports System.Data.SqlClient

Imports ToolsFun
Imports ToolsFun.DBFun
Imports ToolsFun.LogFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.GenFun


Partial Public Class ReportFun


    ''' <summary>
    ''' 取得 實付明細
    ''' </summary>
    ''' <param name="EDate"></param>
    ''' <param name="SDate"></param>
    ''' <param name="OtherFieldKind">0:不要其他欄位1:額外欄位,2:再加額外欄位,3:再加受06(業務上年度)影響欄位</param>
    ''' <param name="acmYear">會計年度</param>
    ''' <param name="UserRes1Flag"></param>
    ''' <param name="Kind1Res2_3_11Flag"></param>
    ''' <param name="Kind2Res3_11Flag"></param>
    ''' <param name="Kind3Res11Flag"></param>
    ''' <param name="Kind11Res12Flag"></param>
    ''' <param name="PassMode">案件狀態</param>
    ''' <returns></returns>
    ''' <remarks>為了部分額外欄位會特別處理
    ''' 2:不要ActMain,ActMain1,ActMain2之額外欄位,3:不要傳票日期(acpMarkDateP+1),11:不要傳票日期(.acvMarkDate) 
    ''' 目的皆為減低傳輸量 增加效能 2012/07/21
    ''' </remarks>
    Shared Function _GetPayDetailSQL(Optional ByVal EDate As String = Nothing, _
                                    Optional ByVal SDate As String = Nothing, _
                                    Optional ByVal OtherFieldKind As Integer = 0, _
                                    Optional ByVal acmYear As Integer = 0, _
                                    Optional ByVal UserRes1Flag As Boolean = True, _
                                    Optional ByVal Kind1Res2_3_11Flag As Boolean = True, _
                                    Optional ByVal Kind2Res3_11Flag As Boolean = True, _
                                    Optional ByVal Kind3Res11Flag As Boolean = True, _
                                    Optional ByVal Kind11Res12Flag As Boolean = True, _
                                    Optional ByVal PassMode As String = Nothing _
                                    ) As String
        ' Each Save* variable holds "0", "1" or Nothing, and Nothing leaves that level unfiltered.
        ' SavePassFlag and SaveUnitPassFlag filter ActMain, the _1 pair filters ActMain1, _2
        ' filters ActMain2, _P filters ActPay and _P1 filters ActPay1. In VB a string compared
        ' with Nothing is treated as an empty string, so an empty value also counts as unset
        ' everywhere below.
        Dim SavePassFlag As String
        Dim SaveUnitPassFlag As String
        Dim SavePassFlag_1 As String
        Dim SaveUnitPassFlag_1 As String
        Dim SavePassFlag_2 As String
        Dim SavePassFlag_P As String
        Dim SavePassFlag_P1 As String

        ' Holds the comma-separated status codes taken from PassMode, one entry per code.
        Dim passFlags() As String
        Dim i As Integer
        Dim tmpPassFlag As String

        ' Records whether a SELECT block has already been appended, so the next block knows it
        ' must be prefixed with UNION ALL.
        Dim UnionFlag As Boolean = False
        ' Starts as Nothing. VB's string += treats Nothing as an empty string, so the first append
        ' simply becomes the start of the query.
        Dim strSQL As String

        ' The end date after WebDateFun.StrToDate. It is compared as text against a year-end
        ' string of the form yyyy/12/31.
        Dim QryEDate As String
        ' Set to 1 when the caller switched off all five blocks. The code then forces the first
        ' block on, so the returned text is never empty.
        Dim SearchOnlyType As Integer

        ' With every block flag False, no SELECT would be appended and the function would return
        ' Nothing. This check is what prevents that.
        If UserRes1Flag = False And _
            Kind1Res2_3_11Flag = False And _
         Kind2Res3_11Flag = False And _
         Kind3Res11Flag = False And _
         Kind11Res12Flag = False Then
            SearchOnlyType = 1
        Else
            SearchOnlyType = 0
        End If

        ' The Integer is converted to Boolean here, so 1 reads as True and 0 as False.
        If SearchOnlyType Then
            UserRes1Flag = True
        End If

        '2005/11/22 Add Start
        If acmYear > 0 Then
            '起日要小於今年度終日
            If EDate <> Nothing Then
                ' The result is compared as a string, so the test is lexical and depends on
                ' StrToDate producing the same zero-padded year/month/day shape as the bound it is
                ' compared with.
                QryEDate = WebDateFun.StrToDate(EDate, 31)
                ' The fiscal year is stored as an ROC year and 1911 is added to reach the
                ' Gregorian year. For acmYear 100 the bound is 2011/12/31, and any end date on or
                ' after it is dropped.
                If QryEDate >= CStr(acmYear + 1911) & "/12/31" Then
                    ' Clearing EDate removes every end-date condition from the text, leaving the
                    ' @acmYear conditions to bound the range. EDate is ByVal, so the caller's
                    ' value is unchanged, and the caller may still bind @EDate even though the
                    ' text no longer refers to it.
                    EDate = Nothing
                End If
            End If
            '迄日要大於今年度起日
            If SDate <> Nothing AndAlso WebDateFun.StrToDate(SDate, 1) <= CStr(acmYear + 1911) & "/01/01" Then
                ' Same reasoning for the start: a start date on or before January 1 of the fiscal
                ' year adds nothing beyond @acmYear, so all @SDate conditions are left out.
                SDate = Nothing
            End If
        End If
        '2005/11/22 Add End

        If PassMode <> Nothing Then
            ' Codes are read from left to right and later codes overwrite earlier ones at the same
            ' level. For example, "11,12" leaves SaveUnitPassFlag at "1". Empty entries from ",,"
            ' and unknown codes match no branch and are ignored.
            passFlags = PassMode.Split(","c)

            For i = 0 To passFlags.Length - 1
                ' Trimming lets callers write "1, 11" with spaces after the commas.
                tmpPassFlag = Trim(passFlags(i))

                ' Codes 11/12, 10/1 and 21/22, 20/2 drive the unit and pass flags of ActMain and
                ' ActMain1. Codes 30/3, 60/6 and 70/7 each set the single pass flag of ActMain2,
                ' ActPay and ActPay1, which have no unit-review filter here.
                If tmpPassFlag = "11" Then
                    ' 案件單位審核狀態=0:未審核
                    SaveUnitPassFlag = "0"
                ElseIf tmpPassFlag = "12" Then
                    ' 案件單位審核狀態=1:已審核
                    SaveUnitPassFlag = "1"
                ElseIf tmpPassFlag = "10" Then
                    ' 案件狀態=0:未確認
                    SavePassFlag = "0"
                    ' Setting the unit flag as well matters because the ActMain join below is
                    ' added only when SaveUnitPassFlag or a date is set. Without this line, a lone
                    ' SavePassFlag would never reach the query.
                    SaveUnitPassFlag = "1"
                ElseIf tmpPassFlag = "1" Then
                    ' 案件狀態=1:已確認
                    SavePassFlag = "1"
                    ' Same as code 10: the unit flag is forced to "1" so that the ActMain join,
                    ' and with it the pass-flag test, is emitted.
                    SaveUnitPassFlag = "1"
                ElseIf tmpPassFlag = "21" Then
                    ' 憑證單位審核狀態=0:未審核
                    SaveUnitPassFlag_1 = "0"
                ElseIf tmpPassFlag = "22" Then
                    ' 憑證單位審核狀態=1:已審核
                    SaveUnitPassFlag_1 = "1"
                ElseIf tmpPassFlag = "20" Then
                    ' 憑證狀態=0:未確認
                    SavePassFlag_1 = "0"
                    ' The ActMain1 join guards check SaveUnitPassFlag_1, so setting it here lets
                    ' SavePassFlag_1 take effect.
                    SaveUnitPassFlag_1 = "1"
                ElseIf tmpPassFlag = "2" Then
                    ' 憑證狀態=1:已確認
                    SavePassFlag_1 = "1"
                    ' Same pairing as code 20, this time for the confirmed state of ActMain1.
                    SaveUnitPassFlag_1 = "1"
                ElseIf tmpPassFlag = "30" Then
                    ' 沖結單位審核狀態=0:未審核
                    SavePassFlag_2 = "0"
                ElseIf tmpPassFlag = "3" Then
                    ' 沖結單位審核狀態=1:已審核
                    SavePassFlag_2 = "1"
                ElseIf tmpPassFlag = "60" Then
                    ' 支付狀態=0:未確認
                    SavePassFlag_P = "0"
                ElseIf tmpPassFlag = "6" Then
                    ' 支付狀態=1:已確認
                    SavePassFlag_P = "1"
                ElseIf tmpPassFlag = "70" Then
                    ' 支付憑證狀態=0:未確認
                    SavePassFlag_P1 = "0"
                ElseIf tmpPassFlag = "7" Then
                    ' 支付憑證狀態=1:已確認
                    SavePassFlag_P1 = "1"
                End If
            Next i
        End If

        ' First block: one row per path V to V1 to V2 to PV to PV1, with every lower level
        ' outer-joined. Each value is taken from the deepest level that exists on the path.
        ' acvMoney_ResFlag is fixed at 1, which marks rows from this block.
        If UserRes1Flag = True Then
            UnionFlag = True
            ' The nested ISNULL order sets the priority PV1, then PV, V2, V1 and finally V. A
            ' level's value is used only when every deeper level's value is NULL, so a NULL field
            ' at the deepest level falls back to its parent.
            strSQL += "SELECT ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
            ' Unlike the ISNULL chains, the amount is chosen by which level's key is present. A
            ' deepest-level row with a NULL amount therefore gives 0 rather than the parent's
            ' amount; for example, a PV1 row with NULL acvMoney yields 0.
            strSQL += "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & vbCrLf
            strSQL += "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf
            '...調整金額      
            strSQL += "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf
            ' The V level has no adjustment in this block, so a path ending at V reports 0
            ' adjustment.
            strSQL += "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney" & vbCrLf
            ' Kind codes tell which level the amount came from: 12 for PV1, 11 for PV, 3 for V2, 2
            ' for V1 and 1 for V. The remainder blocks reuse the same codes.
            strSQL += "      ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & vbCrLf
            strSQL += "        WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind,1 AS acvMoney_ResFlag" & vbCrLf
            strSQL += "      ,ISNULL(V.acmYear,PV.acmYear) AS acmYear,ISNULL(V.acmNo,PV.acmNo) as acmNo" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
            ' The previous number falls back to V.acmNo, so rows without a previous number still
            ' carry a usable main number.
            strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf
            ' acpPayYear exists only on the PV level, so it is NULL for paths that stop above PV.
            strSQL += "      ,ISNULL(V2.acvNo2,PV.acvNo2) AS acvNo2,PV.acpPayYear" & vbCrLf
            ' Correlated lookup into actPay1, run only when a PV1 row is present; the CASE has no
            ' ELSE, so other paths get NULL. The key includes acpPayNo1, and SQL Server raises an
            ' error if the lookup returns more than one row.
            strSQL += "     ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1                                                    Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear " & vbCrLf & _
                      "                                                      And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                      "                                                      And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                      "     End ) As acpPayYear1 "

            ' These columns read M1, M2, P and P1. Those header joins below are added whenever
            ' OtherFieldKind is 1 or more, so the references always have a table to resolve
            ' against.
            If OtherFieldKind >= 1 Then
                ' The payee name prefers the payment header, then ActMain2, then ActMain1.
                strSQL += "      ,IsNull(P.acpPayName, ISNULL(M2.acmPayName,M1.acmPayName)) AS acmPayName " & vbCrLf
                ' ActMain (M) is joined only when a date or SaveUnitPassFlag is set, so M is
                ' referenced only when a date is present. Without a date the subsidy code comes
                ' from M2 or M1 alone.
                If SDate <> Nothing OrElse EDate <> Nothing Then
                    strSQL += "      ,ISNull(ISNULL(M2.acmSubsidyCode,M1.acmSubsidyCode),M.acmSubsidyCode)  AS acmSubsidyCode " & vbCrLf
                Else
                    strSQL += "      , ISNULL(M2.acmSubsidyCode,M1.acmSubsidyCode)  AS acmSubsidyCode " & vbCrLf
                End If
                strSQL += "      ,ISNULL(V.acvNo,PV.acvNo) AS acvNo,PV.acvSubNo" & vbCrLf
                ' Each level's own mark date is returned side by side, so the caller can tell
                ' which stages have been marked.
                strSQL += "      ,M1.acmMarkDate As acmMarkDateM1,M2.acmMarkDate AS acmMarkDateM2,P.acpMarkDate AS acpMarkDateP,P1.acpMarkDate AS acpMarkDateP1" & vbCrLf
                ' The amounts of all five levels are returned next to the chosen acvMoney, letting
                ' the caller see the whole path.
                strSQL += "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money,PV.acvMoney as PVMoney,PV1.acvMoney as PV1Money " & vbCrLf
                strSQL += "      ,ISNULL(ISNULL(V2.acvBgtYear,V1.acvBgtYear),V.acvBgtYear) AS acvBgtYear"
                ' The budget month falls back through V2, V1, the ActMain1 month and finally V.
                strSQL += "      ,ISNULL(ISNULL(ISNULL(V2.acvBgtMonth,V1.acvBgtMonth),M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth"
            End If

            ' OtherFieldKind 2 adds the key columns of the intermediate levels and the ActMain2
            ' case details.
            If OtherFieldKind >= 2 Then
                strSQL += "      ,ISNULL(V1.acmNo1,PV.acmNo1) AS acmNo1,ISNULL(V1.acvNo1,PV.acvNo1) AS acvNo1" & vbCrLf
                strSQL += "      ,ISNULL(V2.acmNo2,PV.acmNo2) AS acmNo2" & vbCrLf
                strSQL += "      ,PV.acpPayNo,PV1.acpPayNo1,PV1.acvSubNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "     ,M2.acmProdCaseNum, M2.acmProdCaseName, M2.acmProdCaseDate, M2.acmProdCaseVDate, M2.acmProdCaseSDate, M2.acmProdCaseEDate, M2.acmProdCaseKind  " & vbCrLf
                ' acvRePayNo comes only from PV1, so it is NULL unless the path reaches PV1.
                strSQL += "      , PV1.acvRePayNo "
                'End Added
                strSQL += "      , PV.acvExchNo As acvExchNoPV , PV1.acvExchNo As acvExchNoPV1 , PV1.acvExchNo1 As acvExchNo1PV1 "
            End If

            ' OtherFieldKind 3 adds the amount and kind of the level one above the deepest. If PV1
            ' is present, it returns PV's amount with kind 11. If PV is under a V2, it returns the
            ' V2 amount with kind 3. If the path ends at V1, it returns V's amount with kind 1.
            If OtherFieldKind >= 3 Then
                strSQL += "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN ISNULL(ISNULL(ISNULL(V2.acvMoney,V1.acvMoney),V.acvMoney),PV.acvMoney)" & vbCrLf
                strSQL += "        WHEN V2.acvNo2 IS NOT NULL THEN ISNULL(V1.acvMoney,V.acvMoney) ELSE V.acvMoney END),0) AS acvMoney_Prv" & vbCrLf
                ' When PV is present but no V, V1 or V2 row matched, the inner CASE yields 11,
                ' consistent with the amount falling through to PV.acvMoney.
                strSQL += "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 11 WHEN PV.acvSubNo IS NOT NULL THEN (CASE WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 WHEN V.acvNo IS NOT NULL THEN 1 ELSE 11 END)" & vbCrLf
                strSQL += "        WHEN V2.acvNo2 IS NOT NULL THEN (CASE WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) ELSE 1 END),0) AS acvMoney_Kind_Prv" & vbCrLf
            End If

            ' V is the driving table of this block, so every output row starts from an ActVisa
            ' row.
            strSQL += " FROM" & vbCrLf
            strSQL += " ActVisa V " & vbCrLf
            ' This join to ActMain is an inner join, so a V row that fails the status or date test
            ' disappears together with every path beneath it.
            If SDate <> Nothing OrElse _
                  EDate <> Nothing OrElse _
                  SaveUnitPassFlag <> Nothing Then
                strSQL += " JOIN ActMain M ON "
                ' The year test sits inside the ON clause. For an inner join this has the same
                ' effect as a WHERE condition.
                If acmYear > 0 Then strSQL += " V.acmYear=@acmYear AND "
                strSQL += "M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf

                ' A confirmed or unconfirmed pass flag takes precedence, and the unit-review flag
                ' is tested only when no pass flag was requested.
                If SavePassFlag <> Nothing Then
                    strSQL += "AND ISNULL(M.acmPassFlag,'0')='" & SavePassFlag & "' " & vbCrLf
                Else
                    If SaveUnitPassFlag <> Nothing Then
                        strSQL += "AND ISNULL(M.acmUnitPassFlag,'0')='" & SaveUnitPassFlag & "' " & vbCrLf
                    End If
                End If

                ' The date column follows the status filter: the pass date for confirmed, the
                ' unit-review date for reviewed, and otherwise acmDate.
                If SavePassFlag = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SaveUnitPassFlag = "1" Then
                        If SDate <> Nothing Then strSQL += "AND M.acmUnitPassDate>=@SDate " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND M.acmUnitPassDate<=@EDate " & vbCrLf
                    Else
                        ' When acmDate is NULL, a date string is built from the header's year,
                        ' month and day, with day defaulting to 1. For acmYear 100, acmMonth 3 and
                        ' no day this gives 2011/03/01, which is compared as text with @SDate.
                        If SDate <> Nothing Then strSQL += "AND (M.acmDate>=@SDate OR (M.acmDate IS NULL AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate)) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M.acmDate<=@EDate OR (M.acmDate IS NULL AND " & _
                                                 " (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If

            ' The syntax "LEFT JOIN ActVisa1 V1 JOIN ActMain1 M1 ON ... ON ..." joins V1 to M1
            ' first and then left-joins that pair to V. A V1 row whose header fails the filter
            ' therefore turns into NULLs and the path falls back to V, instead of the V row being
            ' dropped.
            strSQL += " LEFT OUTER JOIN ActVisa1 V1 " & vbCrLf
            'Added 2007/04/09
            If SDate <> Nothing OrElse _
                  EDate <> Nothing OrElse _
                  OtherFieldKind >= 1 OrElse _
                  SaveUnitPassFlag_1 <> Nothing Then
                ' The header is found by V1's previous main number when one is set, otherwise by
                ' its own acmNo.
                strSQL += "JOIN ActMain1 M1 ON "
                If acmYear > 0 Then strSQL += " V1.acmYear=@acmYear AND "
                strSQL += " M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
                If SavePassFlag_1 <> Nothing Then
                    strSQL += "AND ISNULL(M1.acmPassFlag,'0')='" & SavePassFlag_1 & "' " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 <> Nothing Then
                        strSQL += "AND ISNULL(M1.acmUnitPassFlag,'0')='" & SaveUnitPassFlag_1 & "' " & vbCrLf
                    End If
                End If

                ' Same date-column choice as ActMain, applied to the ActMain1 header.
                If SavePassFlag_1 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M1.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M1.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 = "1" Then
                        If SDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    Else
                        If SDate <> Nothing Then strSQL += "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND " & _
                                                 " (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            '2007/04/09 End
            strSQL += " ON "
            ' This condition belongs to the outer ON clause that attaches the V1/M1 pair to V.
            If acmYear > 0 Then strSQL += " V1.acmYear=@acmYear AND "
            ' V1 rows hang under V by year, main number and acvNo.
            strSQL += "V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
            ' V2 gets the same nested-join treatment, so a V2 row failing its ActMain2 filter
            ' becomes NULL on the path.
            strSQL += " LEFT OUTER JOIN ActVisa2 V2 " & vbCrLf
            'Added 2007/05/08
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 OrElse _
                SavePassFlag_2 <> Nothing Then
                ' ActMain2 has only a pass flag, so no unit-review date branch exists for it.
                strSQL += "JOIN ActMain2 M2 ON "
                If acmYear > 0 Then strSQL += " V2.acmYear=@acmYear AND "
                strSQL += "M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                If SavePassFlag_2 <> Nothing Then
                    strSQL += "AND ISNULL(M2.acmPassFlag,'0')='" & SavePassFlag_2 & "' " & vbCrLf
                End If
                ' The date column for ActMain2 is either the pass date or acmDate with the
                ' built-date fallback.
                If SavePassFlag_2 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M2.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M2.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND " & _
                                                 " (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If
            '2007/04/09 End
            strSQL += " ON "
            If acmYear > 0 Then strSQL += " V2.acmYear=@acmYear AND "
            ' V2 links to V by the main keys.
            strSQL += "V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
            ' V2 rows that sit directly under V carry 0 in acmNo1 and acvNo1. Mapping a missing V1
            ' to 0 lets those rows match, while V2 rows under a V1 match that V1's numbers.
            strSQL += "                                And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf

            ' The parenthesised group joins PV to ActPay and left-joins PV1 with ActPay1 inside
            ' it. The whole group is then left-joined to V, so a PV failing its header filter
            ' drops its PV1 rows too.
            strSQL += " Left OUTER JOIN" & vbCrLf
            strSQL += " (ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 OrElse _
                SavePassFlag_P <> Nothing Then
                ' The payment header is matched by PV's previous main number when set, plus pay
                ' year and pay number.
                strSQL += " JOIN ActPay P ON "
                If acmYear > 0 Then strSQL += " PV.acmYear=@acmYear AND "
                strSQL += "P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf

                If SavePassFlag_P <> Nothing Then
                    strSQL += "AND ISNULL(P.acpPassFlag,'0')='" & SavePassFlag_P & "' " & vbCrLf
                End If
                ' Confirmed payments filter on acpPassDate; otherwise acmDate is used, falling
                ' back to a date built from the pay year, month and day.
                If SavePassFlag_P = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P.acpPassDate<=@EDate " & vbCrLf
                Else
                    ' No default is applied to acpPayDay here, so a NULL day makes the built
                    ' string NULL. Such a row fails the comparison whenever acmDate is also NULL.
                    If SDate <> Nothing Then strSQL += "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  LEFT OUTER JOIN" & vbCrLf
            ' PV1 is outer-joined inside the group, so PV rows without sub-payments keep their
            ' place with NULL PV1 columns.
            strSQL += "  ActPayVisa1 PV1 " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 OrElse _
                SavePassFlag_P1 <> Nothing Then
                strSQL += " JOIN ActPay1 P1 ON "
                If acmYear > 0 Then strSQL += " PV1.acmYear=@acmYear AND "
                strSQL += "P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
                If SavePassFlag_P1 <> Nothing Then
                    strSQL += "AND ISNULL(P1.acpPassFlag,'0')='" & SavePassFlag_P1 & "' " & vbCrLf
                End If
                If SavePassFlag_P1 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P1.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P1.acpPassDate<=@EDate " & vbCrLf
                Else
                    ' The year of the built date uses acpPayYear1 when present and falls back to
                    ' acpPayYear.
                    If SDate <> Nothing Then strSQL += "AND (P1.acmDate>=@SDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P1.acmDate<=@EDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If
            strSQL += "  ON "
            If acmYear > 0 Then strSQL += " PV1.acmYear=@acmYear AND "
            ' PV1 must match PV on every key column, including pay year, pay number, acvSubNo and
            ' both intermediate levels, so each PV1 row attaches to exactly one PV.
            strSQL += "PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
            strSQL += "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
            strSQL += "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
            strSQL += "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
            ' This closes the PV group before its ON clause to V.
            strSQL += " )" & vbCrLf
            ' PV attaches to V by the main keys.
            strSQL += " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            ' PV rows directly under V carry 0 for the V1 and V2 keys, so missing V1 or V2 values
            ' are mapped to 0 to match them. This is the same convention as the V2 join.
            strSQL += " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
            ' The same zero-key matching applies to the V2 keys.
            strSQL += " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf

            ' This WHERE limits the block to the fiscal year; since V is the driving table,
            ' V.acmYear is the value actually tested.
            If acmYear > 0 Then strSQL += " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If

        ' Second block: for each ActVisa row, its amount minus the qualifying V1 children, V2 rows
        ' directly under it and PV rows directly under it. It returns only what is left over, with
        ' kind 1.
        If Kind1Res2_3_11Flag = True Then
            ' UNION ALL keeps duplicates and lines up columns by position, and the output names
            ' come from the first block appended.
            If UnionFlag Then strSQL += "UNION ALL" & vbCrLf
            UnionFlag = True
            strSQL += "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Worked example: V amount 1000 with V1 children totalling 600, no direct V2 rows and
            ' direct PV totalling 300 gives 1000 - (600 + 0 + 300) = 100.
            strSQL += "      ,acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney,0 AS acvAdjustMoney,1 AS acvMoney_Kind" & vbCrLf
            ' The ResFlag names the first child level that had rows: 2 for V1, 3 for V2, otherwise
            ' 11 for PV.
            strSQL += "      ,(CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
            strSQL += "      ,acmYear,acmNo" & vbCrLf
            strSQL += "      ,acvMemo" & vbCrLf
            ' At the V level the previous number is simply acmNo.
            strSQL += "      , acmNo AS acmNoPrv" & vbCrLf
            strSQL += "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
            strSQL += "    , Null As acpPayYear1 "

            ' Levels that this block does not read are filled with NULL placeholders, so the
            ' column count matches the first block for every OtherFieldKind.
            If OtherFieldKind >= 1 Then
                strSQL += "      , acmPayName " & vbCrLf
                strSQL += "      ,NULL AS acmSubsidyCode " & vbCrLf
                strSQL += "      ,acvNo,NULL AS acvSubNo,NULL As acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                strSQL += "      ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                strSQL += "      ,acvBgtYear"
                strSQL += "      ,acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += "      ,NULL AS acmNo1,NULL AS acvNo1,NULL AS acmNo2,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind   " & vbCrLf
                ' Empty-string placeholders stand in for the PV1-only number and the exchange
                ' numbers, which this level lacks.
                strSQL += "      ,  '' As acvRePayNo "
                'End Added
                strSQL += "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1 "
            End If

            If OtherFieldKind >= 3 Then
                ' Inside this SELECT, acvMoney refers to E's column, not to the alias being
                ' computed in the same list. acvMoney_Prv is therefore the full amount before
                ' subtraction.
                strSQL += "      ,acvMoney AS acvMoney_Prv,1 AS acvMoney_Kind_Prv" & vbCrLf
            End If

            ' Derived table E holds each V row with the three child totals computed beside it.
            strSQL += "FROM (" & vbCrLf
            strSQL += "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag,acvMemo" & vbCrLf
            strSQL += " ,V.acmYear,V.acmNo,V.acvNo,acvMoney" & vbCrLf
            ' The budget year and month are needed only by the OtherFieldKind 1 columns of the
            ' outer SELECT.
            If OtherFieldKind >= 1 Then
                strSQL += "      ,V.acvBgtYear AS acvBgtYear"
                strSQL += "      ,V.acvBgtMonth AS acvBgtMonth" & vbCrLf
            End If
            ' SUM over no rows is NULL, so a NULL total means no child passed the filters.
            ' Adjustments are added to the child amounts before they are subtracted.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 " & vbCrLf
            ' The child header is joined only to filter which children count. OtherFieldKind is
            ' not part of this test because no header columns are read here.
            If SDate <> Nothing OrElse _
            EDate <> Nothing OrElse _
            SaveUnitPassFlag_1 <> Nothing Then

                strSQL += " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
                If SavePassFlag_1 <> Nothing Then
                    strSQL += "AND ISNULL(M1.acmPassFlag,'0')='" & SavePassFlag_1 & "' " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 <> Nothing Then
                        strSQL += "AND ISNULL(M1.acmUnitPassFlag,'0')='" & SaveUnitPassFlag_1 & "' " & vbCrLf
                    End If
                End If

                If SavePassFlag_1 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M1.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M1.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 = "1" Then
                        If SDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    Else
                        If SDate <> Nothing Then strSQL += "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND " & _
                                                     " (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If

            ' The correlation ties the V1 children to the outer V row.
            strSQL += "  WHERE V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
            strSQL += "  ) AS acvMoney_Out_V1" & vbCrLf

            ' V2 rows counted here are only those directly under V; rows under a V1 are already
            ' inside that V1's amount.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
            If SDate <> Nothing OrElse _
            EDate <> Nothing OrElse _
            SavePassFlag_2 <> Nothing Then

                strSQL += " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
                If SavePassFlag_2 <> Nothing Then
                    strSQL += "AND ISNULL(M2.acmPassFlag,'0')='" & SavePassFlag_2 & "' " & vbCrLf
                End If
                If SavePassFlag_2 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M2.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M2.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND " & _
                                                 " (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
            ' acmNo1 = 0 and acvNo1 = 0 mark a V2 row that has no V1 parent.
            strSQL += "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
            strSQL += "  ) AS acvMoney_Out_V2" & vbCrLf

            ' Only PV rows hanging directly under V are counted, that is, those with zero V1 and
            ' V2 keys.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                SavePassFlag_P <> Nothing Then

                strSQL += " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If SavePassFlag_P <> Nothing Then
                    strSQL += "AND ISNULL(P.acpPassFlag,'0')='" & SavePassFlag_P & "' " & vbCrLf
                End If
                If SavePassFlag_P = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P.acpPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            ' Zero V1 keys mean this PV row has no V1 parent.
            strSQL += "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
            ' Zero V2 keys mean this PV row has no V2 parent.
            strSQL += "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            strSQL += "  ) AS acvMoney_Out_P" & vbCrLf

            ' M.acmPayName is read only when M is joined. This test is contained in the join
            ' condition below, and the outer acmPayName needs OtherFieldKind of at least 1, which
            ' also forces the join.
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 Then
                strSQL += " , M.acmPayName " & vbCrLf
            End If

            strSQL += "FROM actVisa V " & vbCrLf

            ' Unlike the first block, OtherFieldKind also forces this join, because acmPayName is
            ' read from M.
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 OrElse _
                SaveUnitPassFlag <> Nothing Then
                strSQL += " JOIN ActMain M ON "
                If acmYear > 0 Then strSQL += " V.acmYear=@acmYear AND "
                strSQL += "M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf

                If SavePassFlag <> Nothing Then
                    strSQL += "AND ISNULL(M.acmPassFlag,'0')='" & SavePassFlag & "' " & vbCrLf
                Else
                    If SaveUnitPassFlag <> Nothing Then
                        strSQL += "AND ISNULL(M.acmUnitPassFlag,'0')='" & SaveUnitPassFlag & "' " & vbCrLf
                    End If
                End If

                If SavePassFlag = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SaveUnitPassFlag = "1" Then
                        If SDate <> Nothing Then strSQL += "AND M.acmUnitPassDate>=@SDate " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND M.acmUnitPassDate<=@EDate " & vbCrLf
                    Else
                        If SDate <> Nothing Then strSQL += "AND (M.acmDate>=@SDate OR (M.acmDate IS NULL AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate)) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M.acmDate<=@EDate OR (M.acmDate IS NULL AND " & _
                                                               " (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate)) " & vbCrLf
                        ' For headers with a NULL acmDate these add the built-date test again.
                        ' Rows with a set acmDate pass them unchanged.
                        If SDate <> Nothing Then strSQL += "AND (M.acmDate IS NOT NULL OR (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M.acmDate IS NOT NULL OR " & _
                                                               " (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate) " & vbCrLf
                    End If
                End If
            End If

            ' The year filter on V applies even when M is not joined.
            If acmYear > 0 Then strSQL += " WHERE V.acmYear=@acmYear "
            strSQL += ") E WHERE "
            ' A row survives only if something is left and at least one child total exists. A V
            ' row with no qualifying children is left out here; the first block reports it at kind
            ' 1.
            strSQL += "E.acvMoney<>(ISNULL(E.acvMoney_Out_V1,0)+ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V1 IS NOT NULL OR E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL )" & vbCrLf
        End If

        ' Third block: for each ActVisa1 row, its amount minus its V2 children and its PV rows
        ' that have no V2 parent. It returns the remainder with kind 2.
        If Kind2Res3_11Flag = True Then
            If UnionFlag Then strSQL += "UNION ALL" & vbCrLf
            UnionFlag = True
            strSQL += "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Worked example: V1 amount 500 with V2 children of 200 and direct PV of 250 leaves
            ' 50.
            strSQL += "      ,acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney,0 AS acvAdjustMoney,2 AS acvMoney_Kind" & vbCrLf
            ' ResFlag is 3 when V2 children were found, otherwise 11.
            strSQL += "      ,(CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
            strSQL += "      ,acmYear,acmNo" & vbCrLf
            strSQL += "      ,acvMemo" & vbCrLf
            ' acmNoPrv comes from E, which falls back to V.acmNo.
            strSQL += "      ,  acmNoPrv " & vbCrLf
            strSQL += "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
            strSQL += "    , Null As acpPayYear1 "

            If OtherFieldKind >= 1 Then
                strSQL += "      ,acmPayName " & vbCrLf
                strSQL += "      ,acmSubsidyCode  " & vbCrLf
                ' Only the ActMain1 mark date is known at this level, so it is placed in the M1
                ' slot.
                strSQL += "      ,acvNo,NULL AS acvSubNo" & _
                                       ",acmMarkDate As acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' VMoney carries the parent V amount read through the outer join, and this row's
                ' own amount goes to V1Money.
                strSQL += "      ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                strSQL += "      ,acvBgtYear"
                strSQL += "      ,acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += "      ,acmNo1,acvNo1,NULL AS acmNo2,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1 "
            End If

            If OtherFieldKind >= 3 Then
                ' As in the second block, acvMoney_Prv is the V1 amount before the children are
                ' subtracted.
                strSQL += "      ,acvMoney AS acvMoney_Prv,2 AS acvMoney_Kind_Prv" & vbCrLf
            End If

            strSQL += "FROM (" & vbCrLf
            ' Each descriptive value is taken from V1 and falls back to the parent V when V1's
            ' value is NULL.
            strSQL += "SELECT ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            strSQL += " ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            strSQL += " ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & vbCrLf
            strSQL += " ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag,ISNULL(V1.acvMemo,V.acvMemo) AS acvMemo" & vbCrLf
            ' acmNoPrv falls back to the parent V's main number.
            strSQL += "      ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv " & vbCrLf
            strSQL += " ,V1.acmYear,V1.acmNo,V1.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' M1 is available here because the ActMain1 join below is added whenever
                ' OtherFieldKind is 1 or more.
                strSQL += "      ,M1.acmPayName AS acmPayName " & vbCrLf
                strSQL += "      ,M1.acmSubsidyCode AS acmSubsidyCode " & vbCrLf
                strSQL += "      ,V1.acvNo,M1.acmMarkDate"
                strSQL += "      ,V.acvMoney as VMoney"
                strSQL += "      ,M1.acmMonth"
                strSQL += "      ,ISNULL(V1.acvBgtYear,V.acvBgtYear) AS acvBgtYear"
                ' The budget month falls back from V1 to the ActMain1 month and then to V.
                strSQL += "      ,ISNULL(ISNULL(V1.acvBgtMonth,M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += " ,V1.acmNo1,V1.acvNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If

            ' These are the V2 children of this V1, filtered by their ActMain2 status and dates.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                SavePassFlag_2 <> Nothing Then

                strSQL += " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
                If SavePassFlag_2 <> Nothing Then
                    strSQL += "AND ISNULL(M2.acmPassFlag,'0')='" & SavePassFlag_2 & "' " & vbCrLf
                End If
                If SavePassFlag_2 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M2.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M2.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND " & _
                                                " (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo" & vbCrLf
            ' V2 must carry this V1's acmNo1 and acvNo1 to count as its child.
            strSQL += "  And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
            strSQL += "  ) AS acvMoney_Out_v2" & vbCrLf

            ' These are the PV rows under this V1 that have no V2 parent.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                SavePassFlag_P <> Nothing Then

                strSQL += " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If SavePassFlag_P <> Nothing Then
                    strSQL += "AND ISNULL(P.acpPassFlag,'0')='" & SavePassFlag_P & "' " & vbCrLf
                End If
                If SavePassFlag_P = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P.acpPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo" & vbCrLf
            strSQL += "  AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
            ' Zero V2 keys exclude PV rows that sit under a V2; those are counted in the V2
            ' remainder instead.
            strSQL += "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            strSQL += "  ) AS acvMoney_Out_P" & vbCrLf

            ' V1 drives this block.
            strSQL += "FROM actVisa1 V1 " & vbCrLf
            ' The inner join drops V1 rows whose ActMain1 fails the status or date filter.
            If SDate <> Nothing OrElse _
               EDate <> Nothing OrElse _
               OtherFieldKind >= 1 OrElse _
               SaveUnitPassFlag_1 <> Nothing Then
                strSQL += " JOIN ActMain1 M1 ON "
                If acmYear > 0 Then strSQL += " V1.acmYear=@acmYear AND "
                strSQL += "M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
                If SavePassFlag_1 <> Nothing Then
                    strSQL += "AND ISNULL(M1.acmPassFlag,'0')='" & SavePassFlag_1 & "' " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 <> Nothing Then
                        strSQL += "AND ISNULL(M1.acmUnitPassFlag,'0')='" & SaveUnitPassFlag_1 & "' " & vbCrLf
                    End If
                End If

                If SavePassFlag_1 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M1.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M1.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SaveUnitPassFlag_1 = "1" Then
                        If SDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate>=@SDate " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND M1.acmUnitPassDate<=@EDate " & vbCrLf
                    Else
                        If SDate <> Nothing Then strSQL += "AND (M1.acmDate>=@SDate OR (M1.acmDate IS NULL AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate)) " & vbCrLf
                        If EDate <> Nothing Then strSQL += "AND (M1.acmDate<=@EDate OR (M1.acmDate IS NULL AND " & _
                                                    " (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate)) " & vbCrLf
                    End If
                End If
            End If
            ' A LEFT join keeps V1 rows that have no V row, and in that case the fallbacks and
            ' VMoney come out NULL.
            strSQL += "     LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf

            ' This filters the block to the fiscal year of the V1 rows.
            If acmYear > 0 Then strSQL += " WHERE V1.acmYear=@acmYear "
            ' Same survival rule as the V block: something must be left and at least one child
            ' total must exist.
            strSQL += ") E WHERE E.acvMoney<>(ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL)" & vbCrLf
        End If

        ' Fourth block: for each ActVisa2 row, its amount minus its PV children. It returns the
        ' remainder with kind 3 and ResFlag 11.
        If Kind3Res11Flag = True Then
            If UnionFlag Then strSQL += "UNION ALL" & vbCrLf
            UnionFlag = True
            strSQL += "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Worked example: V2 amount 300 with PV children of 120 leaves 180.
            strSQL += "      ,acvMoney-IsNull(acvMoney_Out,0) AS acvMoney,0 AS acvAdjustMoney,3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" & vbCrLf
            strSQL += "      ,acmYear,acmNo" & vbCrLf
            strSQL += "      ,acvMemo" & vbCrLf
            strSQL += "       , acmNoPrv  " & vbCrLf
            strSQL += "      ,acvNo2,NULL AS acpPayYear" & vbCrLf
            strSQL += "    , Null As acpPayYear1 "

            If OtherFieldKind >= 1 Then
                strSQL += "      ,acmPayName " & vbCrLf
                strSQL += "      ,acmSubsidyCode " & vbCrLf
                ' Positions follow the first block, so the NULL named acpPayNo fills the acvSubNo
                ' slot; UNION ALL matches by position, not by name.
                strSQL += "      ,acvNo,NULL AS acpPayNo,NULL AS acmMarkDateM1,acmMarkDate AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' The parent amounts come from the outer joins to V1 and V, and this row's own
                ' amount becomes V2Money.
                strSQL += "      ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                strSQL += "      ,acvBgtYear"
                strSQL += "      ,acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += "      ,acmNo1,acvNo1,acmNo2,NULL AS acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "     ,acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate, acmProdCaseKind  " & vbCrLf
                ' Placeholders keep the column count aligned with the first block.
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If

            ' acvMoney_Prv is the V2 amount before subtraction.
            If OtherFieldKind >= 3 Then
                strSQL += "      ,acvMoney AS acvMoney_Prv,3 AS acvMoney_Kind_Prv" & vbCrLf
            End If

            strSQL += "FROM (" & vbCrLf
            ' Values are taken from V2, then V1, then V.
            strSQL += "SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(V2.acvPrePayFlag,V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag,ISNULL(ISNULL(V2.acvMemo,V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
            ' The previous number falls back from V2 to V1 and finally to V.acmNo.
            strSQL += "       ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  " & vbCrLf
            strSQL += " ,V2.acmYear,V2.acmNo,V2.acvNo2,V2.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' M2 is inner-joined whenever OtherFieldKind is 1 or more, and M1 is left-joined
                ' under the same condition, so both names resolve.
                strSQL += "      ,ISNULL(M2.acmPayName,M1.acmPayName) AS acmPayName " & vbCrLf
                strSQL += "      ,ISNULL(M2.acmSubSidyCode,M1.acmSubSidyCode) AS acmSubSidyCode " & vbCrLf
                strSQL += "      ,V2.acvNo,M2.acmMarkDate" & vbCrLf
                strSQL += "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money"
                strSQL += "      ,M1.acmMonth" & vbCrLf
                strSQL += "      ,ISNULL(ISNULL(V2.acvBgtYear,V1.acvBgtYear),V.acvBgtYear) AS acvBgtYear"
                strSQL += "      ,ISNULL(ISNULL(ISNULL(V2.acvBgtMonth,V1.acvBgtMonth),M1.acmMonth),V.acvBgtMonth) AS acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                ' The case detail columns read further on come from M2, which is joined whenever
                ' OtherFieldKind is 2 and so also 1 or more.
                strSQL += " ,V2.acmNo1,V2.acvNo1,V2.acmNo2" & vbCrLf
                'Added 2009/7/9
                strSQL += "     ,acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate, acmProdCaseKind  " & vbCrLf
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      , '' As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If

            ' These are the PV rows under this V2, matched on every key level.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                SavePassFlag_P <> Nothing Then

                strSQL += " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                If SavePassFlag_P <> Nothing Then
                    strSQL += "AND ISNULL(P.acpPassFlag,'0')='" & SavePassFlag_P & "' " & vbCrLf
                End If
                If SavePassFlag_P = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P.acpPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE  PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo" & vbCrLf
            strSQL += "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1" & vbCrLf
            strSQL += "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
            strSQL += "  ) AS acvMoney_Out" & vbCrLf

            ' V2 drives this block.
            strSQL += "FROM actVisa2 V2 " & vbCrLf

            ' The inner join drops V2 rows whose ActMain2 fails the status or date filter.
            If SDate <> Nothing OrElse _
                EDate <> Nothing OrElse _
                OtherFieldKind >= 1 OrElse _
                SavePassFlag_2 <> Nothing Then
                strSQL += " JOIN ActMain2 M2 ON "
                If acmYear > 0 Then strSQL += " V2.acmYear=@acmYear AND "
                strSQL += "M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                If SavePassFlag_2 <> Nothing Then
                    strSQL += "AND ISNULL(M2.acmPassFlag,'0')='" & SavePassFlag_2 & "' " & vbCrLf
                End If
                If SavePassFlag_2 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND M2.acmPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND M2.acmPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (M2.acmDate>=@SDate OR (M2.acmDate IS NULL AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (M2.acmDate<=@EDate OR (M2.acmDate IS NULL AND " & _
                                                " (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If

            ' V1 is outer-joined so V2 rows directly under V, with zero V1 keys, are kept.
            strSQL += "     LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
            ' M1 is needed only for the name, subsidy code and month columns, so it is joined only
            ' with OtherFieldKind of 1 or more, and as an outer join so it never removes rows.
            If OtherFieldKind >= 1 Then
                strSQL += " LEFT OUTER JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            End If
            ' V supplies the last fallback values and VMoney.
            strSQL += "     LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf

            If acmYear > 0 Then strSQL += " WHERE V2.acmYear=@acmYear "
            ' Rows are kept only when some PV children exist and they do not use up the whole V2
            ' amount.
            strSQL += ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        End If

        ' Last block: for each ActPayVisa row, its amount minus its PV1 sub-payments, with kind 11
        ' and ResFlag 12. No block follows, so UnionFlag is not updated.
        If Kind11Res12Flag = True Then
            If UnionFlag Then strSQL += "UNION ALL" & vbCrLf
            strSQL += "SELECT acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
            ' Worked example: PV amount 800 with PV1 sub-payments of 500 leaves 300.
            strSQL += "      ,acvMoney-IsNull(acvMoney_Out,0) AS acvMoney,0 AS acvAdjustMoney,11 AS acvMoney_Kind,12 AS acvMoney_ResFlag" & vbCrLf
            strSQL += "      ,acmYear,acmNo" & vbCrLf
            strSQL += "      ,acvMemo" & vbCrLf
            strSQL += "      , acmNoPrv " & vbCrLf
            ' At this level acvNo2 and acpPayYear are real values rather than placeholders.
            strSQL += "      ,acvNo2,acpPayYear" & vbCrLf
            strSQL += "    , Null As acpPayYear1 "

            If OtherFieldKind >= 1 Then
                strSQL += "      , acmPayName " & vbCrLf
                strSQL += "      ,NULL AS acmSubsidyCode " & vbCrLf
                ' The ActPay mark date fills the P slot, and the other levels' mark dates are
                ' NULL.
                strSQL += "      ,acvNo,acvSubNo,NULL AS acmMarkDateM1,NULL AS acmMarkDateM2,acpMarkDate AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                ' This PV's own amount becomes PVMoney, and the parent amounts come from the outer
                ' joins.
                strSQL += "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf
                strSQL += "      ,acvBgtYear"
                strSQL += "      ,acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += "      ,acmNo1,acvNo1,acmNo2,acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                'Added 2009/7/9
                strSQL += "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind    " & vbCrLf
                ' Only the PV exchange number is real here; the PV1 slots are empty strings.
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      ,   acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If

            If OtherFieldKind >= 3 Then
                strSQL += "      ,acvMoney AS acvMoney_Prv,11 AS acvMoney_Kind_Prv" & vbCrLf
            End If

            strSQL += "FROM (" & vbCrLf
            ' Values are taken from PV, then V2, V1 and V.
            strSQL += "SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
            strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
            strSQL += "      ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf
            ' PV drives this block, so its keys and amount are the row's own.
            strSQL += " ,PV.acmYear,PV.acmNo,PV.acvNo2,PV.acpPayYear,PV.acvMoney" & vbCrLf
            If OtherFieldKind >= 1 Then
                ' acpMarkDate needs ActPay, which is joined whenever OtherFieldKind is 1 or more.
                strSQL += " ,PV.acvNo,PV.acvSubNo,P.acpMarkDate" & vbCrLf
                strSQL += " ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money"
                ' The budget year falls back from V1's budget year to V1's acmYear and then to V's
                ' budget year.
                strSQL += " ,ISNULL(ISNULL(V1.acvBgtYear,V1.acmYear),V.acvBgtYear) As acvBgtYear"
                ' The month is looked up with TOP 1 in actMain1 for the matching V1, so several
                ' headers with the same key give one value. A PV with no V1 gets NULL from this
                ' lookup and falls back to V.
                strSQL += " ,ISNULL(ISNULL(V1.acvBgtMonth,(SELECT TOP 1 M1Z.acmMonth FROM actMain1 M1Z WHERE M1Z.acmYear=V1.acmYear And M1Z.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  " & _
                                          " And M1Z.acmNo1=V1.acmNo1)),V.acvBgtMonth) As acvBgtMonth" & vbCrLf
            End If

            If OtherFieldKind >= 2 Then
                strSQL += " ,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acpPayNo" & vbCrLf
                'Added 2009/7/9
                strSQL += "         ,Null as acmProdCaseNum, Null as acmProdCaseName,Null as acmProdCaseDate, Null as acmProdCaseVDate, Null as acmProdCaseSDate,Null as acmProdCaseEDate, Null as acmProdCaseKind   " & vbCrLf
                strSQL += "      , '' As acvRePayNo "
                'End Added
                strSQL += "      , PV.acvExchNo As acvExchNoPV , '' As acvExchNoPV1 , '' As acvExchNo1PV1  "
            End If

            ' These are the PV1 sub-payments of this PV, filtered by their ActPay1 status and
            ' dates.
            strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 " & vbCrLf
            'Updated 2002/08/16
            If SDate <> Nothing OrElse EDate <> Nothing OrElse SavePassFlag_P1 <> Nothing Then

                strSQL += "  JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
                If SavePassFlag_P1 <> Nothing Then
                    strSQL += "AND ISNULL(P1.acpPassFlag,'0')='" & SavePassFlag_P1 & "' " & vbCrLf
                End If
                If SavePassFlag_P1 = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P1.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P1.acpPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (P1.acmDate>=@SDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P1.acmDate<=@EDate OR (P1.acmDate IS NULL AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            strSQL += "  WHERE  PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
            strSQL += "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
            strSQL += "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
            ' The full key, including pay year, pay number and acvSubNo, pins each PV1 to this PV.
            strSQL += "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
            strSQL += "  ) AS acvMoney_Out" & vbCrLf

            ' P can be read only when it is joined, which these same conditions imply.
            If SDate <> Nothing OrElse _
               EDate <> Nothing OrElse _
               OtherFieldKind >= 1 Then
                strSQL += " ,  IsNull(IsNull(IsNull(P.acpPayName , M2.acmPayName), M1.acmPayName), M.acmPayName) As acmPayName  " & vbCrLf
            Else
                ' Without ActPay the name comes from ActMain2, then ActMain1, then ActMain.
                strSQL += " ,   IsNull(IsNull(M2.acmPayName, M1.acmPayName),M.acmPayName) As acmPayName  " & vbCrLf
            End If

            ' PV drives this block.
            strSQL += "FROM actPayVisa PV " & vbCrLf

            ' The inner join drops PV rows whose ActPay fails the status or date filter.
            If SDate <> Nothing OrElse _
               EDate <> Nothing OrElse _
               OtherFieldKind >= 1 OrElse _
               SavePassFlag_P <> Nothing Then
                '2002/05/31 Start modify
                strSQL += "  JOIN ActPay P ON "
                ' The year test is placed inside the ON clause of the inner join.
                If acmYear > 0 Then strSQL += " PV.acmYear=@acmYear AND "
                strSQL += "P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                '2002/05/31 End modify
                If SavePassFlag_P <> Nothing Then
                    strSQL += "AND ISNULL(P.acpPassFlag,'0')='" & SavePassFlag_P & "' " & vbCrLf
                End If
                If SavePassFlag_P = "1" Then
                    If SDate <> Nothing Then strSQL += "AND P.acpPassDate>=@SDate " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND P.acpPassDate<=@EDate " & vbCrLf
                Else
                    If SDate <> Nothing Then strSQL += "AND (P.acmDate>=@SDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate)) " & vbCrLf
                    If EDate <> Nothing Then strSQL += "AND (P.acmDate<=@EDate OR (P.acmDate IS NULL AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If

            ' The outer joins to the visa levels need PV to carry matching keys; a PV directly
            ' under V has zero V1 and V2 keys, so V2 and V1 usually come back NULL.
            strSQL += "     LEFT OUTER JOIN actVisa2 V2 ON PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
            strSQL += "     LEFT OUTER JOIN actVisa1 V1 ON PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
            strSQL += "     LEFT OUTER JOIN actVisa V ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf

            '2005/03/01 Added
            '增加關聯 依原核銷單號關聯ActVisa1/ActVisa, 因此資料會比較齊全
            strSQL += "     Left Join ActMain2 M2 On M2.acmYear=PV.acmYear And M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M2.acmNo1=IsNull(PV.acmNo1,0) And M2.acmNo2=IsNull(PV.acmNo2,0)" & vbCrLf
            ' The headers are found through PV's previous main number, with missing V1 and V2
            ' numbers mapped to 0. They are outer joins, so they supply names and never filter
            ' rows.
            strSQL += "     Left Join ActMain1 M1 On M1.acmYear=PV.acmYear And M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=IsNull(PV.acmNo1,0) " & vbCrLf
            strSQL += "     Left Join ActMain M  On   M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  " & vbCrLf

            ' This filters the block to the fiscal year of the PV rows.
            If acmYear > 0 Then strSQL += " WHERE PV.acmYear=@acmYear "
            ' Rows are kept only when some PV1 sub-payments exist and they leave part of the PV
            ' amount unpaid.
            strSQL += ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        End If

        ' Only the text is returned. The caller must bind @acmYear when acmYear is above 0, and
        ' @SDate and @EDate when the possibly cleared dates are still set.
        Return strSQL
    End Function

End Class
