Imports DB.ActDataSearch.DAT

''' <summary>
''' Part 014 (DB.ActDataSearch.DAT.ReportFun, MDLSQL): budget-against-spending reports built from the
''' visa/payment chain. Every case is year 113 with its own team code (K14x), acmNo 14001.. and codes Q14..
''' </summary>
<Collection("Database")>
Public Class ActDataSearchTests

    ' ---------- rows ----------

    ''' <summary>A case (actMain) of team Team with one visa line (actVisa 1) on Plan/Outlay.</summary>
    Private Shared Sub Visa(ByVal acmNo As Integer, ByVal team As String, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                            Optional ByVal wordNum As String = Nothing, Optional ByVal bgtKind As String = Nothing)
        ' The case is dated 3/5 of year 113 (mark date 2024-03-05), with budget unit and work unit
        ' both D14; wordNum and bgtKind go in as @p2 and @p3, after acmNo and team, in the order
        ' the values follow the SQL.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmDay, acmTeaCode, acmBgtUnitNo, acmWorkUnitNo, acmMemo, acmMarkDate, acmWordNum, acmBgtKind) " &
                "VALUES (113, @p0, 3, 5, @p1, 'D14', 'D14', N'文具', '2024-03-05', @p2, @p3)", acmNo, team, wordNum, bgtKind)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney) " &
                "VALUES (113, @p0, 1, @p1, 113, @p2, '0', 'A', 'B14', @p3)", acmNo, plan, outlay, money)
    End Sub

    ''' <summary>A payment (actPay PayNo, paid 113/4/10) of part of visa line 1, or of award line 1 when under the award.</summary>
    Private Shared Sub Pay(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                           Optional ByVal exchNo As String = Nothing, Optional ByVal underAward As Boolean = False, Optional ByVal passFlag As String = Nothing)
        ' The payment is dated 4/10 (2024-04-10), after the visa's 3/5; passFlag is left for the
        ' caller, and only PassMode 6 tests set it to '1'.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate, acpPassFlag) VALUES (113, @p0, 113, @p1, 4, 10, '2024-04-10', @p2)", acmNo, payNo, passFlag)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney, acvExchNo) " &
                "VALUES (113, @p0, 113, @p1, 1, 0, 0, @p2, @p2, 1, @p3, 113, @p4, '0', 'A', 'B14', @p5, @p6)", acmNo, payNo, If(underAward, 1, 0), plan, outlay, money, exchNo)
    End Sub

    ''' <summary>A budget line of team Team (department D14, source Source, kind Kind) dated 113/1/1.</summary>
    Private Shared Sub Budget(ByVal bgtNo As Integer, ByVal team As String, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                              Optional ByVal source As String = "0", Optional ByVal kind As String = "0", Optional ByVal dept As String = "D14")
        ' The department fills both bgtDepCode and bgtWorkUnitNo; when dept is Nothing the
        ' accounting kind and business code are Nothing too, so the line carries only year, plan,
        ' team, kind and money, as the budget-level lookups use it.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtDepCode, bgtWorkUnitNo, bgtTeaCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtDate, bgtMoney) " &
                "VALUES (113, @p0, 113, @p1, @p2, @p3, @p3, @p4, @p5, @p6, @p7, @p8, '0', '2024-01-01', @p9)",
                bgtNo, plan, outlay, dept, team, source, If(dept Is Nothing, Nothing, "A"), If(dept Is Nothing, Nothing, "B14"), kind, money)
    End Sub

    ''' <summary>
    ''' A plan code of code version '113' at the given level; the lookup tests put a level-1 parent
    ''' over level-2 children.
    ''' </summary>
    Private Shared Sub PlanCode(ByVal code As String, ByVal level As Integer, ByVal name As String)
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', @p0, @p1, @p2)", code, level, name)
    End Sub

    ''' <summary>
    ''' Outlay codes are written at level 1 only.
    ''' </summary>
    Private Shared Sub OutlayCode(ByVal code As String, ByVal name As String)
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', @p0, 1, @p1)", code, name)
    End Sub

    ''' <summary>The packed "budget;reserve;transfer" text of the report as numbers.</summary>
    Private Shared Function Amounts(ByVal packed As Object) As Decimal()
        ' "6000;200;50" gives {6000, 200, 50}; parsing is culture-free, and a part that is no
        ' number throws a FormatException, failing the test.
        Return CStr(packed).Split(";"c).Select(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    Private Shared Function Query(ByVal sql As String, ParamArray ByVal values As Object()) As DataTable
        Dim prms As New List(Of SqlParameter)
        For i As Integer = 0 To values.Length - 1
            prms.Add(New SqlParameter("@p" & i, values(i)))
        Next
        Return ToolsFun.MsDbFun.GetDbTable(sql, prms)
    End Function

    ' ---------- 1. grouped budget report ----------

    <Fact>
    Public Sub GroupedReportSetsBudgetBesideSpendingPerPlanAndOutlay()
        ' Budget of plan Q14PA: 5000 on outlay OA and 1000 on OZ (source 0, kind 0), 200 of source
        ' 5 and 50 of kind 4 on OA; one visa of 1000 on OA, 300 of it paid.
        PlanCode("Q14PA", 1, "計畫一") : OutlayCode("Q14OA", "用途一") : OutlayCode("Q14OZ", "用途二")
        Visa(14001, "K141", "Q14PA", "Q14OA", 1000)
        Pay(14001, 1, "Q14PA", "Q14OA", 300)
        Budget(14001, "K141", "Q14PA", "Q14OA", 5000)
        Budget(14002, "K141", "Q14PA", "Q14OA", 200, source:="5")
        Budget(14003, "K141", "Q14PA", "Q14OA", 50, kind:="4")
        Budget(14004, "K141", "Q14PA", "Q14OZ", 1000)

        ' "計用" groups by plan, then by outlay within the plan; the end date takes in the whole
        ' year.
        Dim dt As DataTable = ReportFun.GetPayGroupDT("計用", "113/12/31", Nothing, 113, "K141")

        ' The labels show each code without its first three characters ("Q14PA" as "PA") before
        ' its name, the outlay rows under the plan indented by five full-width spaces.
        Assert.Equal({"PA計畫一", "　　　　　OA用途一", "　　　　　OZ用途二"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("項目"))).ToArray())
        ' The plan row packs 5000 + 1000 = 6000 as budget, the 200 of source 5 as reserve and the
        ' 50 of kind 4 as transfer.
        Assert.Equal({6000D, 200D, 50D}, Amounts(dt.Rows(0)("預算金額")))
        Assert.Equal({5000D, 200D, 50D}, Amounts(dt.Rows(1)("預算金額")))
        ' OZ has only its 1000 of plain budget.
        Assert.Equal({1000D, 0D, 0D}, Amounts(dt.Rows(2)("預算金額")))
        ' The 300 paid on OA shows on OA and on its plan; OZ, with no visa, has 0.
        Assert.Equal({300D, 300D, 0D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("實支數"))).ToArray())
        ' The visa of 1000 on OA counts on OA and on the plan row.
        Assert.Equal({1000D, 1000D, 0D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("會簽數"))).ToArray())
    End Sub

    <Fact>
    Public Sub AwardColumnFollowsTheBudgetKindOfTheCaseWhenPlanComesFirst()
        PlanCode("Q14PB", 1, "計畫十一") : OutlayCode("Q14OB", "用途十一")
        ' Only the 700 case is of budget kind 1; the 400 case has none.
        Visa(14011, "K14B", "Q14PB", "Q14OB", 700, bgtKind:="1")
        Visa(14012, "K14B", "Q14PB", "Q14OB", 400)

        ' 決 asks for the award column; with 計 before 用 it sums the cases of budget kind 1.
        Dim dt As DataTable = ReportFun.GetPayGroupDT("計用決", "113/12/31", Nothing, 113, "K14B")

        ' Both rows, plan and outlay, hold 700 as award, while the visa column below holds 700 +
        ' 400 = 1100.
        Assert.Equal({700D, 700D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("決標數"))).ToArray())
        Assert.Equal({1100D, 1100D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("會簽數"))).ToArray())
    End Sub

    <Fact>
    Public Sub QuestionMarkBudgetTableIsMadeOnTheReportsOwnConnection()
        Visa(14021, "K14C", "Q14P21", "Q14O21", 100)
        Budget(14021, "K14C", "Q14P21", "Q14O21", 900)

        ' "?" makes the report build its budget table (##_TGTmp_...) first and read it on the same connection.
        Dim cn As SqlConnection = Nothing
        ' cn goes in as Nothing and must come back holding the report's connection, since the next
        ' step closes it; if it stayed Nothing, Close would throw.
        Dim dt As DataTable = ReportFun.GetPayGroupDT("門", "113/12/31", Nothing, 113, "K14C", Budget_TmpTableName:="?", Conn:=cn)
        cn.Close()

        ' With grouping "門" the single row holds the 900 budget line as budget, nothing as reserve
        ' or transfer.
        Assert.Equal({900D, 0D, 0D}, Amounts(dt.Rows(0)("預算金額")))
        Assert.Equal(100D, CDec(dt.Rows(0)("會簽數")))
    End Sub

    ' ---------- 2. expense register ----------

    <Fact>
    Public Sub ExpenseRegisterListsEachPaymentWithWhatIsLeftOfItsVisa()
        Visa(14031, "K142", "Q14P31", "Q14O31", 1000, wordNum:="W14031")
        Pay(14031, 1, "Q14P31", "Q14O31", 300)

        ' An empty grouping text lists the payments one by one.
        Dim dt As DataTable = ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K142")

        Assert.Equal(1, dt.Rows.Count)
        Dim r As DataRow = dt.Rows(0)
        Assert.Equal("W14031", r("動支編號"))
        ' The visa date comes from the case's mark date 2024-03-05, the pay date below from the
        ' payment's 2024-04-10.
        Assert.Equal(New Date(2024, 3, 5), r("簽證日期"))
        Assert.Equal(1000D, CDec(r("簽證金額")))
        Assert.Equal(300D, CDec(r("實支金額")))
        Assert.Equal(New Date(2024, 4, 10), r("實支日期"))
        ' What is left of the visa: 1000 - 300 = 700.
        Assert.Equal(700D, CDec(r("動支餘額")))
    End Sub

    <Fact>
    Public Sub AccountNumberFlagSplitsPaymentsWithAndWithoutExchangeNumber()
        Visa(14041, "K14D", "Q14P41", "Q14O41", 1000, wordNum:="W14041")
        ' Only this payment has an exchange number (X1); the payment of case 14042 has none.
        Pay(14041, 1, "Q14P41", "Q14O41", 300, exchNo:="X1")
        Visa(14042, "K14D", "Q14P41", "Q14O41", 1000, wordNum:="W14042")
        Pay(14042, 1, "Q14P41", "Q14O41", 200)

        ' Flag "1" is expected to keep only payments with an exchange number, flag "2" only those
        ' without.
        Dim withNo As DataTable = ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K14D", parAccNoFlag:="1")
        Dim withoutNo As DataTable = ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K14D", parAccNoFlag:="2")

        Assert.Equal({"W14041"}, withNo.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("動支編號"))).ToArray())
        Assert.Equal({"W14042"}, withoutNo.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("動支編號"))).ToArray())
    End Sub

    <Fact>
    Public Sub NotFinalFlagWithoutEndDateKeepsOnlyCasesNotFullyPaid()
        ' Case 14161 pays 300 of 1000 and keeps 700 open; case 14162 pays all its 500.
        Visa(14161, "K14R", "Q14P161", "Q14O161", 1000, wordNum:="W14161")
        Pay(14161, 1, "Q14P161", "Q14O161", 300)
        Visa(14162, "K14R", "Q14P161", "Q14O161", 500, wordNum:="W14162")
        Pay(14162, 1, "Q14P161", "Q14O161", 500)
        ' Both pay lines get prepay flag '0' before the report runs.
        Db.Exec("UPDATE actPayVisa SET acvPrePayFlag = '0' WHERE acmYear = 113 AND acmNo IN (14161, 14162)")

        ' No end date is given; the flag alone picks the cases.
        Dim dt As DataTable = ReportFun.GetPayBookDT("", Nothing, Nothing, 113, "K14R", ChkNoFinalFlag:=True)

        Assert.Equal({"W14161"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("動支編號"))).ToArray())
    End Sub

    ' ---------- 3. budget totals ----------

    <Fact>
    Public Sub BudgetTotalsOfAPlanAndItsMonthlyAllocation()
        ' Plan Q14P51 holds 1200 of kind 0 and 80 of kind 4; the 999 of plan Q14P52 is another
        ' plan and must stay out.
        Budget(14051, "K143", "Q14P51", "Q14O51", 1200)
        Budget(14052, "K143", "Q14P51", "Q14O51", 80, kind:="4")
        Budget(14053, "K143", "Q14P52", "Q14O51", 999)
        Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, 14051, 1, 100), (113, 14051, 2, 100), (113, 14051, 3, 100), (113, 14053, 1, 9)")

        ' -1 in both month arguments puts no month limit on the totals.
        Dim dt As DataTable = ReportFun.GetBudgetDT("113/12/31", Nothing, -1, -1, 113, "K143", plnPlanCode:="Q14P51")
        Dim toFebruary As Double = ReportFun.GetBudgetVal("113/12/31", Nothing, 2, 1, 113, "K143", 113, plnPlanCode:="Q14P51")

        ' The 80 of kind 4 shows in the inflow column, apart from the 1200.
        Assert.Equal(1200D, CDec(dt.Rows(0)("原預算")))
        Assert.Equal(80D, CDec(dt.Rows(0)("原預算之流入")))
        Assert.Equal(200.0, toFebruary)
    End Sub

    <Fact>
    Public Sub TeamLevelKeepsOnlyTheBudgetOfTeamsOfThatLevel()
        ' Team K14H is of level 2 in the team table.
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName, teaLevel) VALUES ('K14H', N'第八組', 2)")
        Budget(14055, "K14H", "Q14PH", Nothing, 700, source:=Nothing, dept:=Nothing)

        ' OwnDataKind 1: only the budget set at exactly the given codes.
        Assert.Equal(700.0, ReportFun.GetBudgetVal("113/12/31", Nothing, -1, -1, 113, "K14H", 113, plnPlanCode:="Q14PH", OwnDataKind:=1, teaLevel:=2))
        ' Asking for level 1 finds no team of that level, so nothing of the 700 counts.
        Assert.Equal(0.0, ReportFun.GetBudgetVal("113/12/31", Nothing, -1, -1, 113, "K14H", 113, plnPlanCode:="Q14PH", OwnDataKind:=1, teaLevel:=1))
    End Sub

    ' ---------- 4. budget-level lookups ----------

    <Fact>
    Public Sub BudgetLookupsClimbToTheNearestPlanLevelWithBudget()
        ' K144 gets a team row with no level.
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('K144', N'第四組')")
        ' Plan Q14P6 at level 1 with Q14P6A and Q14P6B below it at level 2.
        PlanCode("Q14P6", 1, "計畫六") : PlanCode("Q14P6A", 2, "計畫六甲") : PlanCode("Q14P6B", 2, "計畫六乙")
        ' Budget sits on the parent (6000) and on Q14P6B (1000); Q14P6A has none.
        Budget(14061, "K144", "Q14P6", Nothing, 6000, source:=Nothing, dept:=Nothing)
        Budget(14062, "K144", "Q14P6B", Nothing, 1000, source:=Nothing, dept:=Nothing)
        ' A visa of 250, budget kind 1, spent on the plan without budget.
        Visa(14061, "K144", "Q14P6A", "Q14O61", 250, bgtKind:="1")

        Dim plan As String = "Q14P6A"
        ' The plan code is passed by reference and comes back changed, as the assertions after the
        ' calls show.
        Dim found As Double = ReportFun.GetHaveBgtVal("113/12/31", Nothing, -1, -1, 113, "K144", 0, Nothing, Nothing, Nothing, Nothing, Nothing, plan)
        Dim planV1 As String = "Q14P6A"
        ' The V1 lookup hands back in planV1 the level where the budget was found, the parent,
        ' where the other lookup leaves the asked plan with its year.
        Dim foundV1 As Double = ReportFun.GetHaveBgtValV1("113/12/31", Nothing, -1, -1, 113, "K144", 0, Nothing, Nothing, Nothing, Nothing, Nothing, planV1)
        Dim parentVal, childVal As Double, childCnt As Integer
        ' Asked about the parent, the check returns in its reference arguments the parent total
        ' and the total of its children that hold budget.
        Dim leftOver As Double = ReportFun.ChkParentSumVal("K144", 0, Nothing, Nothing, Nothing, Nothing, Nothing, "Q14P6", Nothing, 113, "113/12/31",
                                                           ParentVal:=parentVal, ChildVal:=childVal, ChildCnt:=childCnt)

        ' Q14P6A has no budget of its own: its parent Q14P6 holds 6000 and Q14P6B 1000 below it.
        Assert.Equal(7000.0, found)
        Assert.Equal("113:Q14P6A", plan)
        Assert.Equal(7000.0, foundV1)
        Assert.Equal("113:Q14P6", planV1)
        ' 7000 is the 6000 of the parent plus the 1000 of Q14P6B; 1000 is that child alone; 7000 -
        ' 1000 = 6000 is what is left for the parent itself.
        Assert.Equal({7000.0, 1000.0, 6000.0}, {parentVal, childVal, leftOver})
        ' Only Q14P6B counts as a child: Q14P6A has no budget line.
        Assert.Equal(1, childCnt)
        ' 250 is the one visa of team K144, which is of budget kind 1.
        Assert.Equal(250.0, ReportFun.GetUpYearVal(113, "K144"))
        ' The code as the lookup hands it back, year and all, keeps one year.
        Assert.Equal(7000.0, ReportFun.GetHaveBgtVal("113/12/31", Nothing, -1, -1, 113, "K144", 0, Nothing, Nothing, Nothing, Nothing, Nothing, plan))
        ' Passing "113:Q14P6A" back in gives the same total and the same code, not one with a
        ' second year.
        Assert.Equal("113:Q14P6A", plan)
    End Sub

    <Fact>
    Public Sub LookupsWithoutCodesFindTheBudgetOfTheYear()
        ' Year 140 holds this line alone.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtIndepFlag, bgtMoney) VALUES (140, 14131, '0', 900)")

        ' No dates and -1 months: the whole year 140 is summed.
        Assert.Equal(900.0, ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, 140))
        Assert.Equal(900.0, ReportFun.GetHaveBgtValV1(Nothing, Nothing, -1, -1, 140))
    End Sub

    ' ---------- 5. adjustment sums ----------

    <Fact>
    Public Sub AdjustmentSumAddsEveryStageOfTheCase()
        ' Transfer (PV1) of pay 1, passed: its approved adjustment counts; the pay line itself; award and settlement lines.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpPassFlag) VALUES (113, 14071, 113, 1, 1, 5, 20, '1')")
        ' The transfer line of pay 1, part 1, carries -20 as adjustment and -15 as passed
        ' adjustment.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvAdjustMoney, acvPassAdjustMoney) " &
                "VALUES (113, 14071, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'Q14P71', -20, -15)")
        ' Pay 1 of 4/10 with its pay line below, adjusted by -30.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay) VALUES (113, 14071, 113, 1, 4, 10)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvAdjustMoney) VALUES (113, 14071, 113, 1, 1, 0, 0, 0, 0, 1, 'Q14P71', -30)")
        ' Award 1 (actMain2) dated 3/1, its line adjusted by -40.
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 14071, 0, 1, 3, 1)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvAdjustMoney) VALUES (113, 14071, 1, 0, 0, 1, 1, -40)")
        ' Settlement 1 (actMain1) dated 2/1, its line adjusted by -50.
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMonth, acmDay) VALUES (113, 14071, 1, 2, 1)")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvAdjustMoney) VALUES (113, 14071, 1, 1, 1, -50)")

        ' The end date 113/5/1 stands for the whole of May, so the transfer of 113/5/20 counts.
        Assert.Equal(-135.0, ReportFun.GetSumAdjustMoney("113/05/01", "113/01/01", 113, 14071))
        ' With no dates every stage counts: -15 of the passed transfer, -30, -40 and -50 make
        ' -135.
        Assert.Equal(-135.0, ReportFun.GetSumAdjustMoney(Nothing, Nothing, 113, 14071))
        ' An end of 113/4/30 leaves out the transfer of 113/5/20: -30 - 40 - 50 = -120.
        Assert.Equal(-120.0, ReportFun.GetSumAdjustMoney("113/04/30", Nothing, 113, 14071))
    End Sub

    ' ---------- 6. pay-detail SQL ----------

    ''' <summary>The rows of GetPayDetailSQL's query for one case, deepest stage first, as the callers run it.</summary>
    Private Shared Function PayDetail(ByVal acmNo As Integer, ByVal sql As String) As DataTable
        ' The query is wrapped as a subquery named EV and filtered to one case; ordering by kind
        ' and then by money, both descending, gives the expected rows in the order kind 11, then
        ' 3, then 1.
        Return Query("SELECT acvMoney_Kind, acvMoney_ResFlag, acvMoney FROM (" & sql & ") EV WHERE EV.acmNo=@p0 ORDER BY acvMoney_Kind DESC, acvMoney DESC", acmNo)
    End Function

    <Fact>
    Public Sub PayDetailSplitsTheCaseIntoPaymentsAndWhatIsLeftAtEachStage()
        Visa(14081, "K146", "Q14P81", "Q14O81", 1000)
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 14081, 0, 1, 3, 20)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, 14081, 1, 0, 0, 1, 1, 'Q14P81', 113, 800)")
        ' The payment of 300 is tied to the award, not straight to the visa.
        Pay(14081, 1, "Q14P81", "Q14O81", 300, underAward:=True)

        ' Both empty dates and both zero arguments leave the query without limits.
        Dim dt As DataTable = PayDetail(14081, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0))

        ' The payment (11), the award less the payment (3, used by 11) and the visa less the award (1, used by 3).
        Assert.Equal({"11:1:300", "3:11:500", "1:3:200"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & CDec(r(2)).ToString("0")).ToArray())
    End Sub

    <Fact>
    Public Sub PayDetailRowOfAnAwardCarriesTheAwardsOutlayYear()
        ' A visa line of outlay year 113 and an award of it, unpaid, booked to outlay year 112.
        Visa(14171, "K14S", "Q14P171", "Q14O171", 1000)
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 14171, 0, 1, 3, 20)")
        ' The award line is booked to outlay year 112, while the visa line has 113.
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, 14171, 1, 0, 0, 1, 1, 'Q14P171', 112, 800)")

        ' The underscored builder is called straight, and only the award-stage row (kind 3) is
        ' read.
        Dim dt As DataTable = Query("SELECT acvOutlayYear FROM (" & ReportFun._GetPayDetailSQL(Nothing, Nothing, 0, 0) & ") EV WHERE EV.acmNo=@p0 AND EV.acvMoney_Kind=3", 14171)

        ' The kind-3 row takes the award's 112, not the 113 of the visa line.
        Assert.Equal(112, CInt(dt.Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub KindFlagsDropTheLeftOverRowsOfTheirStage()
        Visa(14091, "K14F", "Q14P91", "Q14O91", 1000)
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 14091, 0, 1, 3, 20)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, 14091, 1, 0, 0, 1, 1, 'Q14P91', 113, 800)")
        ' Same chain as before: visa 1000, award 800, 300 paid under the award.
        Pay(14091, 1, "Q14P91", "Q14O91", 300, underAward:=True)

        ' With Kind3Res11Flag off the award's 500 left over drops out, leaving the payment and the
        ' visa's rest.
        Dim noAwardRest As DataTable = PayDetail(14091, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0, Kind3Res11Flag:=False))
        ' With Kind1Res2_3_11Flag off the visa's 200 left over drops out instead.
        Dim noVisaRest As DataTable = PayDetail(14091, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0, Kind1Res2_3_11Flag:=False))

        Assert.Equal({"11", "1"}, noAwardRest.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"11", "3"}, noVisaRest.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub PassModeSixCountsOnlyPassedPayments()
        Visa(14095, "K14G", "Q14P95", "Q14O95", 1000)
        ' Payment 1 of 300 is passed; payment 2 of 200 has no pass flag.
        Pay(14095, 1, "Q14P95", "Q14O95", 300, passFlag:="1")
        Pay(14095, 2, "Q14P95", "Q14O95", 200)

        Dim all As DataTable = PayDetail(14095, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0))
        Dim passed As DataTable = PayDetail(14095, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0, PassMode:="6"))

        ' Without a pass mode both payments count and the visa keeps 1000 - 300 - 200 = 500.
        Assert.Equal({300D, 200D, 500D}, all.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(2))).ToArray())
        ' PassMode "6" drops the unpassed 200 as a payment, so the visa keeps 1000 - 300 = 700.
        Assert.Equal({300D, 700D}, passed.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(2))).ToArray())
    End Sub

    <Fact>
    Public Sub TransferLineOfAMixedPayJoinsItsPartPay()
        Visa(14121, "K14N", "Q14P121", "Q14O121", 1000)
        Pay(14121, 1, "Q14P121", "Q14O121", 300)
        ' Part pay 1 of pay 1, booked under the mixed (prior) pay number 3.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpPayNoPrv) VALUES (113, 14121, 113, 1, 1, 5, 20, 3)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvMoney, acpPayNoPrv) " &
                "VALUES (113, 14121, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'Q14P121', 100, 3)")

        ' The part pay is booked under prior pay number 3, yet its line is expected to join pay 1.
        Dim dt As DataTable = PayDetail(14121, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 0))

        ' The transfer (12), the pay less the transfer (11, used by 12) and the visa less the pay.
        Assert.Equal({"12:1:100", "11:12:200", "1:11:700"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & CDec(r(2)).ToString("0")).ToArray())
    End Sub

    <Fact>
    Public Sub FifthFieldGroupAddsThePassedAdjustmentBesideThePlainOne()
        Visa(14151, "K14P", "Q14P151", "Q14O151", 1000)
        Pay(14151, 1, "Q14P151", "Q14O151", 300, passFlag:="1")
        ' The pay line gets -30 as adjustment and -10 as passed adjustment.
        Db.Exec("UPDATE actPayVisa SET acvAdjustMoney = -30, acvPassAdjustMoney = -10 WHERE acmYear = 113 AND acmNo = 14151")

        ' A third argument of 5 makes the query carry both adjustment columns; only the payment
        ' row (kind 11) is read.
        Dim dt As DataTable = Query("SELECT acvAdjustMoney, acvPassAdjustMoney FROM (" & ReportFun.GetPayDetailSQL(Nothing, Nothing, 5, 0) & ") EV WHERE EV.acmNo=@p0 AND acvMoney_Kind=11", 14151)

        Assert.Equal({-30D, -10D}, {CDec(dt.Rows(0)(0)), CDec(dt.Rows(0)(1))})
    End Sub

    ' ---------- 7. temp / cache tables ----------

    <Fact>
    Public Sub CachedPayDetailAndBudgetTablesFeedTheReport()
        Visa(14101, "K147", "Q14P101", "Q14O101", 600)
        Pay(14101, 1, "Q14P101", "Q14O101", 250)
        Budget(14101, "K147", "Q14P101", "Q14O101", 2000)
        ' The 300 of source 5 is reserve, apart from the 2000 of plain budget.
        Budget(14102, "K147", "Q14P101", "Q14O101", 300, source:="5")
        Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, 14101, 11, 100), (113, 14101, 12, 40)")

        ' TmpTableName is a prefix: the table made is named from it, as the StartsWith check
        ' shows.
        Dim payTable As String = ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD14")
        ' The same arguments must give back the same table, not a new one.
        Dim again As String = ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD14")
        Dim passed As String = ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD14", PassMode:="6")
        ' The budget table is named from the prefix "BT14" in the same way.
        Dim budgetTable As String = ReportFun.CreateBudgetTmpDT(113, "113/12/31", Nothing, -1, -1, 1, False, "BT14")

        Assert.StartsWith("PD14_", payTable)
        Assert.Equal(payTable, again)
        ' PassMode 6 gets a table of its own, where the unpassed payment is no payment.
        Assert.NotEqual(payTable, passed)
        ' The payment of case 14101 has no pass flag, so under PassMode 6 no kind-11 row is left
        ' for it.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM [" & passed & "] WHERE acmNo=14101 AND acvMoney_Kind=11")))
        ' The payment of 250 and the 350 left of the visa.
        Assert.Equal(600D, CDec(Db.Value("SELECT SUM(acvMoney) FROM [" & payTable & "] WHERE acmNo=14101")))
        ' 預算金額 sums only the plain budget, without the 300 of source 5.
        Assert.Equal(2000D, CDec(Db.Value("SELECT SUM(預算金額) FROM [" & budgetTable & "] WHERE bgtTeaCode='K147'")))
        ' An end date in December: the month column holds December alone.
        Assert.Equal(40D, CDec(Db.Value("SELECT SUM(月分配數) FROM [" & budgetTable & "] WHERE bgtTeaCode='K147'")))
        ' The report is handed both tables by name and reads from them.
        Dim dt As DataTable = ReportFun.GetPayGroupDT("門", "113/12/31", Nothing, 113, "K147", PayDetail_TmpTableName:=payTable, Budget_TmpTableName:=budgetTable)
        ' The budget text packs 2000 as budget and the 300 of source 5 as reserve.
        Assert.Equal({2000D, 300D, 0D}, Amounts(dt.Rows(0)("預算金額")))
        Assert.Equal(250D, CDec(dt.Rows(0)("實支數")))

        ' The name goes in by reference and comes back Nothing once the table is dropped; again
        ' still holds it.
        Assert.True(ReportFun.DelPayDetailTmpDT(payTable))
        Assert.Null(payTable)
        ' The cache table keeps no row for the dropped table.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM Cache_PayDetail WHERE tmpTableName=@p0", again)))
        ' The budget table is dropped through the same call.
        Assert.True(ReportFun.DelPayDetailTmpDT(budgetTable))
        Assert.True(ReportFun.DelPayDetailTmpDT(passed))
    End Sub

    <Fact>
    Public Sub DroppingATableThatIsNotThereAnswersFalseAndKeepsTheName()
        Dim name As String = "PD14_none"
        ' For a table that does not exist the call answers False and leaves the name as it was.
        Assert.False(ReportFun.DelPayDetailTmpDT(name))
        Assert.Equal("PD14_none", name)
    End Sub

    ' ---------- 8. budget-string rollup ----------

    <Fact>
    Public Sub LevelSumUnpacksTheBudgetTextIntoItsColumns()
        Visa(14111, "K148", "Q14P111", "Q14O111", 100)
        Budget(14111, "K148", "Q14P111", "Q14O111", 3000)
        Budget(14112, "K148", "Q14P111", "Q14O111", 400, source:="5")
        ' Kind 4 with -60 is an outflow, kept negative in the transfer column.
        Budget(14113, "K148", "Q14P111", "Q14O111", -60, kind:="4")

        Dim dt As DataTable = ReportFun.GetPayGroupDT("門", "113/12/31", Nothing, 113, "K148")
        ' The packed budget text of each row is spread into the three amount columns.
        ReportFun.LevelSumPayGroupDT(dt)

        Dim r As DataRow = dt.Rows(0)
        ' 3000 plain budget, 400 of source 5 as reserve, -60 of kind 4 as transfer.
        Assert.Equal({3000D, 400D, -60D}, {CDec(r("預算金額")), CDec(r("預備金或追加減預算金額")), CDec(r("流入流出金額"))})
    End Sub

    <Fact>
    Public Sub LevelSumRollsEachGroupIntoItsOwnSumRow()
        ' Key column 帳 before 項目; a budget cell without ";" marks the group's sum row, above its lines.
        Dim dt As New DataTable
        ' Only the key and label columns are typed as text; the amount columns take any value.
        For Each c As String In {"帳", "項目", "預算金額", "預備金或追加減預算金額", "流入流出金額", "累計分配數"}
            dt.Columns.Add(c, If(c = "帳" OrElse c = "項目", GetType(String), GetType(Object)))
        Next
        ' Empty budget text: this row is the K14J group's sum row.
        dt.Rows.Add("K14J", "J合計", "", 0, 0, 0)
        dt.Rows.Add("K14J", "j1", "100;1;0", 0, 0, 0)
        dt.Rows.Add("K14J", "j2", "200;2;0", 0, 0, 0)
        dt.Rows.Add("K14K", "K合計", "", 0, 0, 0)
        dt.Rows.Add("K14K", "k1", "50;5;0", 0, 0, 0)

        ' The sum rows take the totals of the rows below them, up to the next sum row.
        ReportFun.LevelSumPayGroupDT(dt)

        ' 100 + 200 = 300 and 1 + 2 = 3 for group K14J.
        Assert.Equal({300.0, 3.0}, {CDbl(dt.Rows(0)("預算金額")), CDbl(dt.Rows(0)("預備金或追加減預算金額"))})
        ' The K14K group has one line, so its sum row holds that line's 50 and 5.
        Assert.Equal({50.0, 5.0}, {CDbl(dt.Rows(3)("預算金額")), CDbl(dt.Rows(3)("預備金或追加減預算金額"))})
    End Sub

    ' ---------- 9. item labels ----------

    <Fact>
    Public Sub GroupLabelsNameTheCodeIndentedByLevel()
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('K149', N'第九組')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptAliasName) VALUES ('D149', N'總務處', N'總務')")

        ' The fragment returned is placed between CASE and ELSE, so it must be WHEN branches.
        Dim team As String = ReportFun.GetGroupOrder_SQL("帳", 2)
        ' A level of 0, False and 9 are passed, and the fragment is used as a whole column
        ' expression.
        Dim dept As String = ReportFun.GetGroupOrder_SQL("申", 0, False, 9)
        ' WITH ROLLUP adds a grand-total row where the team code is NULL, matched by no branch and
        ' so falling to ELSE; ordering by GROUPING puts it last.
        Dim dt As DataTable = Query("SELECT (CASE " & team & " ELSE '總計' END) AS 項目 FROM (SELECT 'K149' AS acmTeaCode) X " &
                                    "GROUP BY acmTeaCode WITH ROLLUP ORDER BY GROUPING(acmTeaCode)")

        ' The team name is indented by two full-width spaces for level 2.
        Assert.Equal({"　　第九組", "總計"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The department is shown by its short name from dptAliasName, not by dptName.
        Assert.Equal("總務", Db.Value("SELECT " & dept & " FROM (SELECT 'D149' AS acmWorkUnitNo) X"))
    End Sub

    ' ---------- 10. search-field DDL ----------

    <Fact>
    Public Sub SearchFieldTablesAreCreatedWithTheirDefaults()
        ' The tables exist already: set their rows aside, let the DDL make them anew, then put the rows back.
        Db.Exec("SELECT * INTO seaBaseFieldData_14 FROM seaBaseFieldData")
        ' Rows are copied aside before the drop, so the Finally block can restore them whatever
        ' happens.
        Db.Exec("SELECT * INTO seaUseFieldData_14 FROM seaUseFieldData")
        Try
            Db.Exec("DROP TABLE seaBaseFieldData")
            Db.Exec("DROP TABLE seaUseFieldData")
            ' The create methods must build the tables anew once they are gone.
            MDLSQL.CreateSeaBaseFieldDataTable()
            MDLSQL.CreateSeaUseFieldDataTable()

            Db.Exec("INSERT INTO seaBaseFieldData (seaFieldNo, seaFieldName) VALUES (14001, 'acmMemo')")
            Db.Exec("INSERT INTO seaUseFieldData (seaFieldNo) VALUES (14001)")
            ' Inserting only the number must leave '1' as default in all four flags.
            Assert.Equal("1111", Db.Value("SELECT seaSelectFlag + seaWhereFlag + seaGroupFlag + seaOrderFlag FROM seaBaseFieldData WHERE seaFieldNo=14001"))
            ' The three codes default to empty text, so the joined text is the two separators
            ' alone.
            Assert.Equal("||", Db.Value("SELECT seaDepCode + '|' + seaTeamCode + '|' + seaSubDepCode FROM seaUseFieldData WHERE seaFieldNo=14001"))
            ' A second row with the same field number must be refused by the database.
            Assert.ThrowsAny(Of SqlException)(Sub() Db.Exec("INSERT INTO seaUseFieldData (seaFieldNo) VALUES (14001)"))
            Db.Exec("DELETE FROM seaBaseFieldData WHERE seaFieldNo=14001")
            Db.Exec("DELETE FROM seaUseFieldData WHERE seaFieldNo=14001")
        Finally
            ' If creation failed the table is rebuilt from the copy; otherwise the saved rows go
            ' into the new table, naming only the columns listed.
            Db.Exec("IF OBJECT_ID('seaBaseFieldData') IS NULL SELECT * INTO seaBaseFieldData FROM seaBaseFieldData_14 ELSE " &
                    "INSERT INTO seaBaseFieldData (seaFieldNo, seaGroupFlag, seaLevel, seaOrderFlag, seaSelectFlag, seaStopFlag, seaWhereFlag) " &
                    "SELECT seaFieldNo, seaGroupFlag, seaLevel, seaOrderFlag, seaSelectFlag, seaStopFlag, seaWhereFlag FROM seaBaseFieldData_14")
            ' Codes that were NULL come back as empty text.
            Db.Exec("IF OBJECT_ID('seaUseFieldData') IS NULL SELECT * INTO seaUseFieldData FROM seaUseFieldData_14 ELSE " &
                    "INSERT INTO seaUseFieldData (seaFieldNo, seaDepCode, seaTeamCode, seaSubDepCode) " &
                    "SELECT seaFieldNo, ISNULL(seaDepCode,''), ISNULL(seaTeamCode,''), ISNULL(seaSubDepCode,'') FROM seaUseFieldData_14")
            ' The copies are dropped only after the rows are back.
            Db.Exec("DROP TABLE seaBaseFieldData_14")
            Db.Exec("DROP TABLE seaUseFieldData_14")
        End Try
    End Sub
End Class
