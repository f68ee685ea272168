' Computes budget totals as single Double amounts by building SQL text and running it through
' GetDbVal. GetBudgetVal sums budget money from the SQL that Budget.GetBudgetSQL builds, and for
' allocation kinds it adds GetActVisaVal's result under status 4. GetActVisaVal chooses among
' three query shapes by the units digit of OkFlag. Two of those shapes put correlated payment
' subqueries into the select list of Budget.GetActVisaSQL's query and then total the grouped
' results. GetActPayVisaVal hands one pass-aware sum expression to Budget.GetActPayVisaSQL. The
' class holds no state, so every filter travels through the parameters.
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun

Imports BF = DB.CarryOver.DAT.Budget
Imports System.Data.SqlClient

''' <summary>
''' Only shared functions and no fields, so calls are independent apart from the connection each one
''' passes on to GetDbVal.
''' </summary>
Public Class BudgetVal
    ''' <summary>
    ''' 取預算數(相對於各類預算檔之彙總表之欄位『CAMT』之金額)
    ''' </summary>
    ''' <param name="OkFlag">兩位之設定值,第一碼為處理狀況旗號(0:不區分處理狀況/非0:區分處理狀況,1:是確定之資料,2:是未確定之資料,3:已確定未全部轉入,4:已確定未完全付清),第二碼設定為是否有檢查狀況旗號(null 且>0:檢查,其餘:不檢查)</param>
    ''' <param name="WorkYear">工作年度</param>
    ''' <param name="EDate">結束登錄日期(null值為不設定)</param>
    ''' <param name="SDate">起始登錄日期(null值為不設定)</param>
    ''' <param name="ValKind">取數值類型(參照『DbVal』之設定說明,null:為全部/0:本案/1:分攤數/2:數量/3:經費來源分配數)</param>
    ''' <param name="DepCode">科目代碼(null值表未使用)</param>
    ''' <param name="PlanCode">計劃代碼(null值表未使用)</param>
    ''' <param name="OutlayCode">支用科目(null值表未使用)</param>
    ''' <param name="oulYear">設定支用科目所屬年度(null值表之)</param>
    ''' <param name="EMonth">截至月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="SMonth">起始月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="JoinCodeFlag">合併科目代碼</param>
    ''' <param name="Conn">連結資料庫(null值表使用新連線)</param>
    ''' <param name="MapFlag">是否有使用MAP檔(true:使用/false:不使用)</param>
    Public Shared Function GetBudgetVal(Optional ByVal OkFlag As Integer = 2, _
                                        Optional ByVal WorkYear As Integer = 0, _
                                        Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
                                        Optional ByVal ValKind As String = Nothing, _
                                        Optional ByVal DepCode As String = Nothing, _
                                        Optional ByVal PlanCode As String = Nothing, _
                                        Optional ByVal OutlayCode As String = Nothing, Optional ByVal oulYear As Integer = 0, _
                                        Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal JoinCodeFlag As String = ":", _
                                        Optional ByRef Conn As SqlConnection = Nothing, _
                                        Optional ByVal MapFlag As Boolean = False) As Double
        ' Filled by exactly one of the two queries below and then possibly increased by the
        ' allocation amount.
        Dim BgtVal As Double
        ' Any nonzero month bound, including -1, switches the summed column from A.bgtMoney to
        ' B.bgtmMoney. Both queries get the same filters, so only the selected column differs.
        If EMonth <> 0 Or SMonth <> 0 Then
            Dim BgtSql As String = Budget.GetBudgetSQL("ISNULL(SUM(B.bgtmMoney),0) as Val", OkFlag, WorkYear, EDate, SDate, _
                                                       ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, JoinCodeFlag, MapFlag)
            BgtVal = GetDbVal(BgtSql, Nothing, Conn, Nothing, -1)
        Else
            Dim BgtSql As String = Budget.GetBudgetSQL("ISNULL(SUM(A.bgtMoney),0) as Val", OkFlag, WorkYear, EDate, SDate, _
                                                       ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, JoinCodeFlag, MapFlag)
            BgtVal = GetDbVal(BgtSql, Nothing, Conn, Nothing, -1)
        End If
        ' A VB String compared with Nothing is also equal when it is empty, so an empty ValKind
        ' counts as "all kinds" here. Example: "03" adds the amount below, while "01" does not.
        If ValKind = Nothing OrElse ValKind.IndexOf("3") >= 0 Then
            ' OkFlag 4 sends GetActVisaVal into its "confirmed, not fully paid" branch. ValKind
            ' and both dates are passed as Nothing, so that amount ignores the date range given to
            ' this call.
            BgtVal += GetActVisaVal(4, Nothing, WorkYear, Nothing, Nothing, Nothing, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, Nothing, -1, JoinCodeFlag, Nothing, Conn, MapFlag)
        End If
        ' The result is the budget sum, plus the allocation amount when it applies. Each query
        ' returns 0 rather than NULL because of its ISNULL wrapper.
        Return BgtVal
    End Function

    ''' <summary>
    ''' 取實付數(相對於各類預算檔之彙總表之欄位『AAMT』之金額)
    ''' </summary>
    ''' <param name="OkFlag">兩位之設定值,第一碼為處理狀況旗號(0:不區分處理狀況/非0:區分處理狀況,1:是確定之資料,2:是未確定之資料,3:已確定未全部轉入,4:已確定未完全付清),第二碼設定為是否有檢查狀況旗號(null 且>0:檢查,其餘:不檢查)</param>
    ''' <param name="WordNum">憑证號碼</param>
    ''' <param name="WorkYear">工作年度</param>
    ''' <param name="EDate">結束登錄日期(null值為不設定)</param>
    ''' <param name="SDate">起始登錄日期(null值為不設定)</param>
    ''' <param name="ValKind">取數值類型(參照『DbVal』之設定說明,null:為全部/0:本案/1:分攤數/2:數量/3:經費來源分配數)</param>
    ''' <param name="DepCode">科目代碼(null:表沒有設定科目代碼之資料)</param>
    ''' <param name="PlanCode">計劃代碼(null:表沒有設定計劃代碼之資料)</param>
    ''' <param name="OutlayCode">支用科目(null:表沒有設定支用科目之資料)</param>
    ''' <param name="oulYear">設定支用科目所屬年度(null值表之)</param>
    ''' <param name="EMonth">截至月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="SMonth">起始月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="RepayKind">繳付種類(null值表全部/0:賸餘、1:部分)</param>
    ''' <param name="WordNumSubNo">憑证號碼之項次(-1值表全部)</param>
    ''' <param name="JoinCodeFlag">合併科目代碼</param>
    ''' <param name="Conn">連結資料庫(null值表使用新連線)</param>
    ''' <param name="MapFlag">是否有使用MAP檔(true:使用/false:不使用)</param>
    Public Shared Function GetActVisaVal(Optional ByVal OkFlag As Integer = 0, _
                                         Optional ByVal WordNum As String = Nothing, _
                                         Optional ByVal WorkYear As Integer = 0, _
                                         Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
                                         Optional ByVal ValKind As String = Nothing, _
                                         Optional ByVal DepCode As String = Nothing, _
                                         Optional ByVal PlanCode As String = Nothing, _
                                         Optional ByVal OutlayCode As String = Nothing, Optional ByVal oulYear As Integer = 0, _
                                         Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal RepayKind As String = Nothing, Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal TeamCode As String = Nothing, _
                                         Optional ByRef Conn As SqlConnection = Nothing, _
                                         Optional ByVal MapFlag As Boolean = False) As Double
        ' Built in one of three ways, chosen by OkFlag Mod 10. That is the units digit: 11 → 1, 13
        ' → 3, 4 → 4, and 2 or 12 → the final branch.
        Dim sql As String
        ' Units digit 1 simply sums B.acvMoney over the rows Budget.GetActVisaSQL selects, with
        ' the same filters and the full OkFlag passed through.
        If OkFlag Mod 10 = 1 Then
            sql = Budget.GetActVisaSQL("ISNULL(SUM(B.acvMoney),0) as Val", OkFlag, WordNum, WorkYear, EDate, SDate, _
                                       ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, False, MapFlag)
            Return GetDbVal(sql, Nothing, Conn, Nothing, -1)
        ElseIf OkFlag Mod 10 = 3 Or OkFlag Mod 10 = 4 Then
            ' Gives one pass-aware paid amount per payment-visa row. It uses acvMoney when the
            ' pass flag is '0' or NULL, otherwise acvPassMoney with a fallback to acvMoney, and
            ' then adds the adjustment. Example: flag '1', pass money NULL, money 100, pass
            ' adjustment NULL, adjustment -10 → 90.
            Dim CstSql As String = "SELECT ISNULL(SUM((CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN ISNULL(PV.acvMoney,0) ELSE ISNULL(ISNULL(PV.acvPassMoney,PV.acvMoney),0) END)+ISNULL(ISNULL(PV.acvPassAdjustMoney,PV.acvAdjustMoney),0)),0) " & _
                                    "FROM actPayVisa PV " & _
                                    "JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo "
            ' The map join is added under the same condition that later adds MP filters. MP is
            ' therefore referenced only when it has been joined.
            If MapFlag AndAlso (PlanCode <> Nothing Or OutlayCode <> Nothing) Then
                CstSql &= " JOIN actMain MA ON PV.acmYear=MA.acmYear And PV.acmNo=MA.acmNo "
                CstSql &= " LEFT OUTER JOIN codMapUnit MP ON "
                ' A map row matches on the work year, on the outlay year (zero or NULL counts as
                ' WorkYear on both sides), and on plan and outlay codes used as prefixes. The work
                ' unit is acmWorkUnitNo, falling back to acmMarkUnitNo. An empty map unit becomes
                ' '%' and matches any unit.
                CstSql &= " MP.cmuYear=" & WorkYear & _
                                      " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(MP.cmuOutlayYear,0)," & WorkYear & ")"
                CstSql &= " AND ISNULL(PV.acvPlanCode,'') LIKE ISNULL(MP.cmuPlanCode,'')+'%'"
                CstSql &= " AND ISNULL(PV.acvOutlayCode,'') LIKE ISNULL(MP.cmuOutlayCode,'')+'%'"
                CstSql &= " AND ISNULL(ISNULL(MA.acmWorkUnitNo,MA.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MP.cmuWorkUnitNo,''),'%')"
            End If
            ' A and B are not defined in this text. The subquery only works once it is embedded in
            ' the select list of the outer query, where it is correlated to each A/B group.
            CstSql &= " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo AND B.acvNo=PV.acvNo "
            ' For status 4, only payments made in a year earlier than the main record's year are
            ' counted.
            If OkFlag Mod 10 = 4 Then
                CstSql &= " AND P.acpPayYear<P.acmYear "
            End If
            ' Negative months pass this test but add no filter below. Example: WorkYear 110 and
            ' EMonth 6 count every month of year 109 or earlier, months 1–6 of 110, and nothing
            ' from 111.
            If EMonth <> 0 Or SMonth <> 0 Then
                If EMonth > 0 Then
                    CstSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)<" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth<=" & EMonth & ")) "
                End If
                ' The mirror image of the EMonth bound. Later years count in full, and in the work
                ' year only months from SMonth onward count.
                If SMonth > 0 Then
                    CstSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)>" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth>=" & SMonth & ")) "
                End If
            End If
            ' Pass dates are compared as text. A NULL pass date becomes '', so it always satisfies
            ' the upper bound. Quotes are doubled so the value stays inside the literal.
            If EDate <> Nothing Then
                CstSql &= " AND ISNULL(P.acpPassDate,'') <='" & Replace(EDate, "'", "''") & "'"
            End If
            ' Payments without a pass date are kept whatever the start date is.
            If SDate <> Nothing Then
                CstSql &= " AND (P.acpPassDate IS NULL or P.acpPassDate >='" & Replace(SDate, "'", "''") & "')"
            End If

            ' Runs only when a code filter exists, which is also the only case where the MP join
            ' above was added.
            If PlanCode <> Nothing Or OutlayCode <> Nothing Then
                Dim tmpYear As Integer
                ' An empty JoinCodeFlag turns off the parsing of combined year-and-code values.
                If JoinCodeFlag <> "" Then
                    tmpYear = 0
                    ' When the plan code contains the separator and atoi returns a nonzero value
                    ' for it, that value becomes the outlay year and the code keeps only the piece
                    ' after the separator. Example, with ":" and a nonzero result: "110:A01" →
                    ' code "A01".
                    If PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                        tmpYear = atoi(PlanCode)
                        If tmpYear <> 0 Then
                            oulYear = tmpYear
                            PlanCode = PlanCode.Split(JoinCodeFlag)(1)
                        End If
                    End If
                    ' Unlike the plan code, the outlay code is cut to the piece after the
                    ' separator even when atoi returns 0. If both codes carry a year, the outlay
                    ' code's year wins because it is assigned last.
                    If OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                        tmpYear = atoi(OutlayCode)
                        OutlayCode = OutlayCode.Split(JoinCodeFlag)(1)
                        If tmpYear <> 0 Then
                            oulYear = tmpYear
                        End If
                    End If
                End If
                ' With no explicit or parsed year, the work year is used, so a year filter is
                ' added whenever WorkYear is positive.
                If oulYear = 0 Then oulYear = WorkYear

                If MapFlag Then
                    If oulYear > 0 Then
                        ' With the map, the precedence is the map's outlay year, then the
                        ' payment's, then oulYear itself. A row with neither year therefore always
                        ' matches.
                        CstSql &= " AND ISNULL(NULLIF(MP.cmuOutlayYear,0),ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & "))=" & oulYear
                    End If
                    If PlanCode <> Nothing Then CstSql &= " AND ISNULL(NULLIF(MP.cmuPlanCode,''),ISNULL(PV.acvPlanCode,'')) like '" & Replace(PlanCode, "'", "''") & "%'"
                    If OutlayCode <> Nothing Then CstSql &= " AND ISNULL(NULLIF(MP.cmuOutlayCode,''),ISNULL(PV.acvOutlayCode,'')) like '" & Replace(OutlayCode, "'", "''") & "%' "
                Else
                    ' Without the map, a zero or NULL outlay year on the payment is treated as
                    ' oulYear and matches.
                    If oulYear > 0 Then CstSql &= " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & ")=" & oulYear
                    If PlanCode <> Nothing Then CstSql &= " AND ISNULL(PV.acvPlanCode,'') like '" & Replace(PlanCode, "'", "''") & "%'"
                    If OutlayCode <> Nothing Then CstSql &= " AND ISNULL(PV.acvOutlayCode,'') like '" & Replace(OutlayCode, "'", "''") & "%' "
                End If
            End If

            ' Each group of the outer query yields ActVal (the sum of B.acvMoney) and PayVal (the
            ' correlated paid amount above). The plan and outlay codes are already split at this
            ' point, and both are passed on in that form.
            Dim PayVal As String = "ISNULL(SUM(B.acvMoney),0) as ActVal,PayVal=(" & CstSql & ")"
            ' OkFlag is passed as 0, so status restriction comes only from the subquery and from
            ' the filter appended below. Each group's unpaid rest is clamped at zero before
            ' summing. Example: ActVal 500 with PayVal 300 → 200, and with PayVal 600 → 0.
            sql = "SELECT ISNULL(SUM(CASE WHEN ActVal-PayVal<0 THEN 0 ELSE ActVal-PayVal END ),0) as Val FROM (" & _
                    Budget.GetActVisaSQL(PayVal, 0, WordNum, WorkYear, EDate, SDate, _
                                         ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, False, MapFlag)
            ' Appended straight after the returned SQL and before GROUP BY, so it relies on that
            ' text ending in a condition list.
            If OkFlag Mod 10 = 4 Then
                sql &= " AND ISNULL(A.acmBgtKind,'0')='1' "
            End If
            ' The grouping key fixes what A and B mean inside the subqueries: one main record and
            ' one visa line, each group compared separately.
            sql &= " GROUP BY A.acmYear,A.acmNo,B.acvNo ) AS E"
            Return GetDbVal(sql, Nothing, Conn, Nothing, -1)
        Else
            ' Same paid amount as the other branch but without adjustments, because AdjSql below
            ' handles them separately.
            Dim CstSql As String = "SELECT ISNULL(SUM((CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN PV.acvMoney ELSE ISNULL(PV.acvPassMoney,PV.acvMoney) END)),0) " & _
                                    "FROM actPayVisa PV " & _
                                    "JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo "
            If MapFlag AndAlso (PlanCode <> Nothing Or OutlayCode <> Nothing) Then
                CstSql &= " JOIN actMain MA ON PV.acmYear=MA.acmYear And PV.acmNo=MA.acmNo "
                CstSql &= " LEFT OUTER JOIN codMapUnit MP ON "
                CstSql &= " MP.cmuYear=" & WorkYear & _
                                      " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(MP.cmuOutlayYear,0)," & WorkYear & ")"
                CstSql &= " AND ISNULL(PV.acvPlanCode,'') LIKE ISNULL(MP.cmuPlanCode,'')+'%'"
                CstSql &= " AND ISNULL(PV.acvOutlayCode,'') LIKE ISNULL(MP.cmuOutlayCode,'')+'%'"
                CstSql &= " AND ISNULL(ISNULL(MA.acmWorkUnitNo,MA.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MP.cmuWorkUnitNo,''),'%')"
            End If

            ' B.acvNo IS NULL lets a main record with no visa line take every payment line of that
            ' record.
            CstSql &= " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo AND (B.acvNo IS NULL OR B.acvNo=PV.acvNo) "
            ' An OkFlag below 10 counts only passed payments. From 10 upward, unpassed payments
            ' are included too.
            If OkFlag < 10 Then CstSql &= " AND P.acpPassFlag='1' "
            ' Totals the adjustments. For payments whose pay year is earlier than the main year it
            ' also adds the paid amount itself, so those earlier payments are taken off the visa
            ' amount.
            Dim AdjSql As String = "SELECT ISNULL(SUM(ISNULL(ISNULL(PV.acvPassAdjustMoney,PV.acvAdjustMoney),0)+(CASE WHEN PV.acmYear>PV.acpPayYear THEN ISNULL(ISNULL(PV.acvPassMoney,PV.acvMoney),0) ELSE 0 END)),0) " & _
                                      "FROM actPayVisa PV " & _
                                      "JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo "
            If MapFlag AndAlso (PlanCode <> Nothing Or OutlayCode <> Nothing) Then
                AdjSql &= " JOIN actMain MA ON PV.acmYear=MA.acmYear And PV.acmNo=MA.acmNo "
                AdjSql &= " LEFT OUTER JOIN codMapUnit MP ON "
                AdjSql &= " MP.cmuYear=" & WorkYear & _
                                      " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(MP.cmuOutlayYear,0)," & WorkYear & ")"
                AdjSql &= " AND ISNULL(PV.acvPlanCode,'') LIKE ISNULL(MP.cmuPlanCode,'')+'%'"
                AdjSql &= " AND ISNULL(PV.acvOutlayCode,'') LIKE ISNULL(MP.cmuOutlayCode,'')+'%'"
                AdjSql &= " AND ISNULL(ISNULL(MA.acmWorkUnitNo,MA.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MP.cmuWorkUnitNo,''),'%')"
            End If
            ' Adjustments are always limited to passed payments, whatever OkFlag is.
            AdjSql &= " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo AND (B.acvNo IS NULL OR B.acvNo=PV.acvNo) AND P.acpPassFlag='1' "
            ' Both subqueries get identical month, date and code filters so that the paid and
            ' adjusted figures cover the same rows.
            If EMonth <> 0 Or SMonth <> 0 Then
                If EMonth > 0 Then
                    CstSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)<" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth<=" & EMonth & ")) "
                    AdjSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)<" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth<=" & EMonth & ")) "
                End If
                If SMonth > 0 Then
                    CstSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)>" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth>=" & SMonth & ")) "
                    AdjSql &= " AND (ISNULL(P.acpPayYear,A.acmYear)>" & WorkYear &
                                   " OR (ISNULL(P.acpPayYear,A.acmYear)=" & WorkYear & " AND P.acpPayMonth>=" & SMonth & ")) "
                End If
            End If

            ' The same text comparison of pass dates as in the other branch, applied to both
            ' subqueries.
            If EDate <> Nothing Then
                CstSql &= " AND ISNULL(P.acpPassDate,'') <='" & Replace(EDate, "'", "''") & "'"
                AdjSql &= " AND ISNULL(P.acpPassDate,'') <='" & Replace(EDate, "'", "''") & "'"
            End If
            If SDate <> Nothing Then
                CstSql &= " AND (P.acpPassDate IS NULL or P.acpPassDate >='" & Replace(SDate, "'", "''") & "')"
                AdjSql &= " AND (P.acpPassDate IS NULL or P.acpPassDate >='" & Replace(SDate, "'", "''") & "')"
            End If

            ' Code parsing repeats the rules of the status 3/4 branch. Its results also feed the
            ' GetActVisaSQL call below.
            If PlanCode <> Nothing Or OutlayCode <> Nothing Then
                Dim tmpYear As Integer
                If JoinCodeFlag <> "" Then
                    tmpYear = 0
                    If PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                        tmpYear = atoi(PlanCode)
                        If tmpYear <> 0 Then
                            oulYear = tmpYear
                            PlanCode = PlanCode.Split(JoinCodeFlag)(1)
                        End If
                    End If
                    If OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                        tmpYear = atoi(OutlayCode)
                        OutlayCode = OutlayCode.Split(JoinCodeFlag)(1)
                        If tmpYear <> 0 Then
                            oulYear = tmpYear
                        End If
                    End If
                End If
                ' Defaulting happens after parsing, so a year taken from a combined code takes
                ' precedence over WorkYear.
                If oulYear = 0 Then oulYear = WorkYear

                ' The MP filters are added only here, matching the condition under which both
                ' subqueries joined codMapUnit.
                If MapFlag Then
                    If oulYear > 0 Then
                        CstSql &= " AND ISNULL(NULLIF(MP.cmuOutlayYear,0),ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & "))=" & oulYear
                        AdjSql &= " AND ISNULL(NULLIF(MP.cmuOutlayYear,0),ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & "))=" & oulYear
                    End If
                    If PlanCode <> Nothing Then
                        CstSql &= " AND ISNULL(NULLIF(MP.cmuPlanCode,''),ISNULL(PV.acvPlanCode,'')) like '" & Replace(PlanCode, "'", "''") & "%'"
                        AdjSql &= " AND ISNULL(NULLIF(MP.cmuPlanCode,''),ISNULL(PV.acvPlanCode,'')) like '" & Replace(PlanCode, "'", "''") & "%'"
                    End If
                    If OutlayCode <> Nothing Then
                        CstSql &= " AND ISNULL(NULLIF(MP.cmuOutlayCode,''),ISNULL(PV.acvOutlayCode,'')) like '" & Replace(OutlayCode, "'", "''") & "%' "
                        AdjSql &= " AND ISNULL(NULLIF(MP.cmuOutlayCode,''),ISNULL(PV.acvOutlayCode,'')) like '" & Replace(OutlayCode, "'", "''") & "%' "
                    End If
                Else
                    If oulYear > 0 Then
                        CstSql &= " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & ")=" & oulYear
                        AdjSql &= " AND ISNULL(NULLIF(PV.acvOutlayYear,0)," & oulYear & ")=" & oulYear
                    End If
                    If PlanCode <> Nothing Then
                        CstSql &= " AND ISNULL(PV.acvPlanCode,'') like '" & Replace(PlanCode, "'", "''") & "%'"
                        AdjSql &= " AND ISNULL(PV.acvPlanCode,'') like '" & Replace(PlanCode, "'", "''") & "%'"
                    End If
                    If OutlayCode <> Nothing Then
                        CstSql &= " AND ISNULL(PV.acvOutlayCode,'') like '" & Replace(OutlayCode, "'", "''") & "%' "
                        AdjSql &= " AND ISNULL(PV.acvOutlayCode,'') like '" & Replace(OutlayCode, "'", "''") & "%' "
                    End If
                End If
            End If

            ' SUM(B.acvMoney) is not wrapped in ISNULL here, so a group with no visa line keeps
            ' ActVal NULL, and the outer CASE can see that.
            Dim PayVal As String = "SUM(B.acvMoney) as ActVal,PayVal=(" & CstSql & "),AdjVal=(" & AdjSql & ")"
            ' Groups without visa lines take the paid amount; the others take the visa amount less
            ' adjustments. Example: ActVal 1000 with AdjVal 50 → 950, and ActVal NULL with PayVal
            ' 300 → 300. Only the units digit of OkFlag is passed on.
            sql = "SELECT ISNULL(SUM(CASE WHEN ActVal IS NULL THEN PayVal ELSE ActVal-AdjVal END ),0) as Val FROM (" & _
                    Budget.GetActVisaSQL(PayVal, OkFlag Mod 10, WordNum, WorkYear, EDate, SDate, _
                                         ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, False, MapFlag) & _
                    " GROUP BY A.acmYear,A.acmNo,B.acvNo ) AS E"
            ' An empty result becomes 0 through the outer ISNULL.
            Return GetDbVal(sql, Nothing, Conn, Nothing, -1)
        End If
    End Function

    ''' <summary>
    ''' 取付款数
    ''' </summary>
    ''' <param name="OkFlag">兩位之設定值,第一碼為處理狀況旗號(0:不區分處理狀況/非0:區分處理狀況,1:是確定之資料,2:是未確定之資料,3:已確定未全部轉入,4:已確定未完全付清),第二碼設定為是否有檢查狀況旗號(null 且>0:檢查,其餘:不檢查)</param>
    ''' <param name="WordNum">傳票號碼</param>
    ''' <param name="PayNo">付款次數(null:表所有付款次數)</param>
    ''' <param name="WorkYear">工作年度</param>
    ''' <param name="EDate">結束登錄日期(null值為不設定)</param>
    ''' <param name="SDate">起始登錄日期(null值為不設定)</param>
    ''' <param name="ValKind">取數值類型(參照『DbVal』之設定說明,null:為全部/0:本案/1:分攤數/2:數量/3:經費來源分配數)</param>
    ''' <param name="DepCode">科目代碼(null值表未使用)</param>
    ''' <param name="PlanCode">計劃代碼(null值表未使用)</param>
    ''' <param name="OutlayCode">支用科目(null值表未使用)</param>
    ''' <param name="oulYear">設定支用科目所屬年度(null值表之)</param>
    ''' <param name="EMonth">截至月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="SMonth">起始月份(-1設定為工作年度會計結帳月份,null值表未使用)</param>
    ''' <param name="RepayKind">繳付種類(null值表全部/0:賸餘、1:部分)</param>
    ''' <param name="WordNumSubNo">憑证號碼之項次(-1值表全部)</param>
    ''' <param name="JoinCodeFlag">合併科目代碼</param>
    ''' <param name="Conn">連結資料庫(null值表使用新連線)</param>
    ''' <param name="MapFlag">是否有使用MAP檔(true:使用/false:不使用)</param>
    Public Shared Function GetActPayVisaVal(Optional ByVal OkFlag As Integer = 2, _
                                            Optional ByVal WordNum As String = Nothing, _
                                            Optional ByVal PayNo As Integer = 0, _
                                            Optional ByVal PayPassBatNo As Integer = 0, _
                                            Optional ByVal WorkYear As Integer = 0, _
                                            Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
                                            Optional ByVal ValKind As String = Nothing, _
                                            Optional ByVal DepCode As String = Nothing, _
                                            Optional ByVal PlanCode As String = Nothing, _
                                            Optional ByVal OutlayCode As String = Nothing, Optional ByVal oulYear As Integer = 0, _
                                            Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, _
                                            Optional ByVal RepayKind As String = Nothing, Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal TeamCode As String = Nothing, _
                                            Optional ByRef Conn As SqlConnection = Nothing, _
                                            Optional ByVal MapFlag As Boolean = False) As Double
        ' The same pass-aware amount, read from the B columns that Budget.GetActPayVisaSQL
        ' supplies. acpPassFlag is unqualified, so it must be unambiguous in that query. PayNo and
        ' PayPassBatNo are passed to that builder and are not used here.
        Dim sql As String = Budget.GetActPayVisaSQL("ISNULL(SUM((CASE WHEN ISNULL(acpPassFlag,'0')='0' THEN B.acvMoney ELSE ISNULL(B.acvPassMoney,B.acvMoney) END)),0) as Val", OkFlag, WordNum, PayNo, PayPassBatNo, WorkYear, EDate, SDate, _
                                                ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, MapFlag)
        ' A single query, without the grouping or subtraction that GetActVisaVal performs.
        Return GetDbVal(sql, Nothing, Conn, Nothing, -1)
    End Function
End Class
