Imports DB.IxreVio.DAT

''' <summary>
''' Part 044 (DB.IxreVio.DAT: CheckBudget, BudgetDAT, ReportFun, BasicData, GBAFun): budget checks and
''' reports over the visa/payment chain. Year 113, acmNo and bgtNo 44001.., codes K44x, Q44.., D44.
''' </summary>
<Collection("Database")>
Public Class CheckBudgetTests

    ' ---------- rows ----------

    ''' <summary>A case (actMain of team Team, department Dept) with one visa line (actVisa 1) on Plan/Outlay.</summary>
    Private Shared Sub Visa(ByVal acmNo As Integer, ByVal team As String, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                            Optional ByVal wordNum As String = Nothing, Optional ByVal dept As String = "D44")
        ' The arguments bind by position to @p0..@p3, so dept, given last, fills @p3 and is
        ' written twice: as both the budget unit and the work unit.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmDay, acmTeaCode, acmBgtUnitNo, acmWorkUnitNo, acmMemo, acmMarkDate, acmWordNum) " &
                "VALUES (113, @p0, 3, 5, @p1, @p3, @p3, N'文具', '2024-03-05', @p2)", acmNo, team, wordNum, dept)
        ' The case gets one visa line, number 1. Source '0', kind 'A' and biz 'B44' equal the
        ' values Budget writes, so budget lines and visa lines of the same plan and outlay share
        ' these fields.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney) " &
                "VALUES (113, @p0, 1, @p1, 113, @p2, '0', 'A', 'B44', @p3)", acmNo, plan, outlay, money)
    End Sub

    ''' <summary>A payment (actPay PayNo, paid 113/4/10) of part of visa line 1.</summary>
    Private Shared Sub Pay(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                           Optional ByVal prePay As String = "0")
        ' Each call adds one payment header numbered payNo. Callers that add several payments to a
        ' case must give distinct numbers.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate) VALUES (113, @p0, 113, @p1, 4, 10, '2024-04-10')", acmNo, payNo)
        ' The values bind by argument order, not by their place in the VALUES list: prePay is the
        ' sixth argument and so becomes @p5, while money becomes @p4.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney) " &
                "VALUES (113, @p0, 113, @p1, 1, 0, 0, 0, 0, 1, @p2, 113, @p3, '0', 'A', 'B44', @p5, @p4)", acmNo, payNo, plan, outlay, money, prePay)
    End Sub

    ''' <summary>A budget line of team Team (department D44, source Source, kind Kind) dated 113/1/1.</summary>
    Private Shared Sub Budget(ByVal bgtNo As Integer, ByVal team As String, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                              Optional ByVal source As String = "0", Optional ByVal kind As String = "0", Optional ByVal freeze As Decimal = 0)
        ' Every budget line is written for department and work unit 'D44', kind 'A' and biz 'B44',
        ' with bgtIndepFlag '0'. A freeze amount stays 0 unless given.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtDepCode, bgtWorkUnitNo, bgtTeaCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtDate, bgtMoney, bgtFreezeMoney) " &
                "VALUES (113, @p0, 113, @p1, @p2, 'D44', 'D44', @p3, @p4, 'A', 'B44', @p5, '0', '2024-01-01', @p6, @p7)",
                bgtNo, plan, outlay, team, source, kind, money, freeze)
    End Sub

    ''' <summary>
    ''' Months are numbered from 1, so money(0) is January. Months(x, 100, 100, 100) allocates 100
    ''' to each of January to March, and no amounts insert nothing.
    ''' </summary>
    Private Shared Sub Months(ByVal bgtNo As Integer, ParamArray ByVal money As Decimal())
        For m As Integer = 1 To money.Length
            Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, @p0, @p1, @p2)", bgtNo, m, money(m - 1))
        Next
    End Sub

    ''' <summary>An award (actMain2/actVisa2 1) of Money under visa line 1, and a payment of Paid against it.</summary>
    Private Shared Sub AwardAndPay(ByVal acmNo As Integer, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal, ByVal paid As Decimal)
        ' The award header is numbered acmNo2 = 1. The award line and the payment line below point
        ' back to it with acmNo2 = 1 and acvNo2 = 1.
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, @p0, 0, 1, 3, 20)", acmNo)
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, @p0, 1, 0, 0, 1, 1, @p1, 113, @p2)", acmNo, plan, money)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate) VALUES (113, @p0, 113, 1, 4, 10, '2024-04-10')", acmNo)
        ' The payment line carries acmNo2 1 and acvNo2 1, so it is paid against the award rather
        ' than straight against the visa line.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvMoney) " &
                "VALUES (113, @p0, 113, 1, 1, 0, 0, 1, 1, 1, @p1, 113, @p2, '0', 'A', @p3)", acmNo, plan, outlay, paid)
    End Sub

    ''' <summary>"kind:resFlag:money" of the rows of a pay-detail query for one case, deepest stage first.</summary>
    Private Shared Function Lines(ByVal acmNo As Integer, ByVal sql As String, Optional ByVal wordNum As String = "",
                                  Optional ByVal sDate As Object = Nothing, Optional ByVal eDate As Object = Nothing) As String()
        ' @acmYear is fixed at 113, and @parAcmWordNum defaults to an empty string. The generated
        ' SQL finds these names whether or not a word number is given.
        Dim prms As New List(Of SqlParameter) From {New SqlParameter("@acmYear", CObj(113)), New SqlParameter("@parAcmWordNum", wordNum)}
        ' The date parameters are added only when given, typed as DateTime so a Date literal binds
        ' as a date.
        If sDate IsNot Nothing Then prms.Add(New SqlParameter("@SDate", SqlDbType.DateTime) With {.Value = sDate})
        If eDate IsNot Nothing Then prms.Add(New SqlParameter("@EDate", SqlDbType.DateTime) With {.Value = eDate})
        ' The generated SQL becomes a derived table filtered to one case. acmNo is an Integer, so
        ' concatenating it needs no quoting.
        Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable("SELECT acvMoney_Kind, acvMoney_ResFlag, acvMoney FROM (" & sql & ") EV WHERE EV.acmNo=" & acmNo, prms)
        Dim rows As New List(Of String)
        ' An empty filter keeps every row. Sorting by kind descending fixes the order (11, then 3,
        ' then 1), so whole arrays can be compared.
        For Each r As DataRow In dt.Select("", "acvMoney_Kind DESC")
            ' Money is formatted with "0", so a stored 300.0000 compares as "300".
            rows.Add(r(0) & ":" & r(1) & ":" & CDec(r(2)).ToString("0"))
        Next
        Return rows.ToArray()
    End Function

    Private Shared Function Query(ByVal sql As String, ParamArray ByVal values As Object()) As DataTable
        Dim prms As New List(Of SqlParameter)
        For i As Integer = 0 To values.Length - 1
            prms.Add(New SqlParameter("@p" & i, values(i)))
        Next
        Return ToolsFun.MsDbFun.GetDbTable(sql, prms)
    End Function

    ' ---------- 1. over-budget checks ----------

    <Fact>
    Public Sub VisaCheckRefusesWhatTheBudgetLeftAfterFreezingCannotHold()
        ' Worked numbers: a budget of 1000 less a freeze of 100 leaves 900 to sign against.
        Budget(44001, "K441", "Q44PA", "Q44OA", 1000, freeze:=100)
        Visa(44001, "K441", "Q44PA", "Q44OA", 600)

        ' 900 left after freezing, 600 signed: 300 fits, 400 does not.
        Assert.Null(CheckBudget.FrieActCheckOverVisaBudget(parAcmYear:=113, parPlanCode:="113:Q44PA", parOulCode:="Q44OA", parMoney:=300))
        ' 600 signed plus 400 requested is 1000 against 900, so the message reports -100.
        Dim msg As String = CheckBudget.FrieActCheckOverVisaBudget(parAcmYear:=113, parPlanCode:="113:Q44PA", parOulCode:="Q44OA", parMoney:=400)
        ' The plan is passed with its year prefix, yet the message names the bare code Q44PA.
        Assert.StartsWith("計畫代碼：Q44PA ;用途別：Q44OA(不分經費單位)=>超出總預算 (-100) 元", msg)
        Assert.Contains("預算數：900", msg)
        Assert.Contains("會簽數：600", msg)
        ' A plan without budget refuses any amount.
        Assert.StartsWith("計畫代碼：Q44PZ ;用途別：Q44OA(不分經費單位)=>預算數為 0 元。", CheckBudget.FrieActCheckOverVisaBudget(parAcmYear:=113, parPlanCode:="Q44PZ", parOulCode:="Q44OA", parMoney:=1))
    End Sub

    ''' <summary>
    ''' Months 100, 100 and 100 make an allocation of 100 to January, 200 to February and 300 to
    ''' March.
    ''' </summary>
    <Fact>
    Public Sub PayCheckWeighsPaymentsAgainstTheMonthlyAllocation()
        ' The level-1 outlay Q44OB is registered, and the checks below pass its child code
        ' Q44OB01. The messages name Q44OB.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44OB', 1, N'用途二')")
        Budget(44011, "K442", "Q44PB", "Q44OB", 1000)
        Months(44011, 100, 100, 100)
        Visa(44011, "K442", "Q44PB", "Q44OB", 500)
        Pay(44011, 1, "Q44PB", "Q44OB", 150)

        ' Allocation to February 200, paid 150: 40 more fits it, 60 more does not.
        Assert.Equal("OK", CheckBudget.FrieActCheckOverPayBudget(parEMonth:=2, parAcmYear:=113, parPlanCode:="Q44PB", parOulCode:="Q44OB01", parMoney:=40))
        ' 150 paid plus 60 is 210 against February's 200, giving -10.
        Assert.StartsWith("計畫代碼：Q44PB ;用途別：Q44OB(不分經費單位)=>超出累計分配數 (-10) 元",
                          CheckBudget.FrieActCheckOverPayBudget(parEMonth:=2, parAcmYear:=113, parPlanCode:="Q44PB", parOulCode:="Q44OB01", parMoney:=60))
        ' The signing check to December: 500 signed of 1000, within the total and the allocation of 300 only up to 300 - 500.
        Assert.StartsWith("計畫代碼：Q44PB ;用途別：Q44OB=>超出累計分配數 (-201) 元", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44PB", parOulCode:="Q44OB", parMoney:=1))
        ' With the month rows gone, no allocation limits the check and only the total budget of
        ' 1000 applies.
        Db.Exec("DELETE FROM bgtMonth WHERE bgtYear=113 AND bgtNo=44011")
        ' 500 signed plus 500 is exactly 1000, which still passes.
        Assert.Equal("OK", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44PB", parOulCode:="Q44OB", parMoney:=500))
        ' One more than the budget allows, 1001 against 1000, gives -1.
        Assert.StartsWith("計畫代碼：Q44PB ;用途別：Q44OB=>超出總預算 (-1) 元", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44PB", parOulCode:="Q44OB", parMoney:=501))
    End Sub

    ' ---------- 2. month-budget helpers ----------

    <Fact>
    Public Sub MonthHelpersFindTheAllocatedBudgetAndTheTopOutlay()
        ' The level-1 outlay row lets GetLevel1OulCode resolve Q44OC01 to its parent.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44OC', 1, N'用途三')")
        Budget(44021, "K443", "Q44PC", "Q44OC", 1000)
        Months(44021, 100, 100)
        Budget(44022, "K443", "Q44PD", "Q44OC", 1000)

        ' The expected value equals the two month rows of plan Q44PC. Plan Q44PD, with a budget
        ' but no month rows, gives 0.
        Assert.Equal(2, CheckBudget.CheckBgtMonth(113, "K443", "Q44PC", 113, "Q44OC"))
        Assert.Equal(0, CheckBudget.CheckBgtMonth(113, "K443", "Q44PD", 113, "Q44OC"))
        ' A year-prefixed child code, "113:Q44PC01", resolves to the budgeted plan Q44PC.
        Assert.Equal("Q44PC", CheckBudget.GetMonthBudgetPlan(113, "113:Q44PC01"))
        Assert.Equal("Q44OC", CheckBudget.GetLevel1OulCode(113, "Q44OC01"))
        ' The BudgetDAT variant accepts a missing team and a year-prefixed outlay code, and still
        ' counts the two months.
        Assert.Equal(2, BudgetDAT.CheckBgtMonth(113, Nothing, "Q44PC", 113, "113:Q44OC"))
        Assert.Equal(2, BudgetDAT.CheckBgtMonth(113, "K443", "Q44PC", 113, "113:Q44OC"))
        ' The suffix A is dropped as well, resolving Q44PCA to Q44PC.
        Assert.Equal("Q44PC", BudgetDAT.GetMonthBudgetPlan(113, "Q44PCA"))
    End Sub

    ' ---------- 6. visa totals ----------

    <Fact>
    Public Sub VisaTotalsSplitPaidPrepaidAndSigned()
        ' Worked totals: case 44031 signs 1000, pays 300 and prepays 100 (prePay "1"). Case 44032
        ' signs 50 under another word number.
        Visa(44031, "K444", "Q44PE", "Q44OE", 1000, wordNum:="W44031")
        Pay(44031, 1, "Q44PE", "Q44OE", 300)
        Pay(44031, 2, "Q44PE", "Q44OE", 100, prePay:="1")
        Visa(44032, "K444", "Q44PE", "Q44OE", 50, wordNum:="W44032")

        ' The plan filter selects both cases, since they share plan Q44PE.
        Dim r As DataRow = CheckBudget.GetVisaMoneyDT(113, "K444", 113, "113:0", "A", plnPlanCode:="Q44PE").Rows(0)
        ' Paid 300 and prepaid 100 are kept apart. Signed is 1000 + 50 = 1050 over both cases, and
        ' the left-over column stays 0 without an award.
        Assert.Equal({300D, 100D, 1050D, 0D}, {CDec(r("實支數")), CDec(r("暫付數")), CDec(r("會簽數")), CDec(r("標餘款"))})
        ' Leaving out a word number drops its case.
        Assert.Equal(1000D, CDec(CheckBudget.GetVisaMoneyDT(113, "K444", plnPlanCode:="Q44PE", parNotAcmWordNum:="W44032").Rows(0)("會簽數")))
    End Sub

    ' ---------- 7. budget amounts ----------

    <Fact>
    Public Sub BudgetAmountsSumTheLinesOfAPlan()
        ' Four lines: 1200 of source 0 and kind 0, 300 of source 20, 80 of kind 4, and 999 under
        ' another plan.
        Budget(44041, "K445", "Q44PF", "Q44OF", 1200)
        Budget(44042, "K445", "Q44PF", "Q44OF", 300, source:="20")
        Budget(44043, "K445", "Q44PF", "Q44OF", 80, kind:="4")
        Budget(44044, "K445", "Q44PG", "Q44OF", 999)
        Months(44041, 100, 100, 100)

        ' The row of plan Q44PF puts the ordinary line (1200) in one column and the kind-4 line
        ' (80) in the inflow column.
        Dim dt As DataTable = CheckBudget.GetBudgetDT(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44PF")
        Assert.Equal({1200D, 80D}, {CDec(dt.Rows(0)("原預算")), CDec(dt.Rows(0)("原預算之流入"))})
        ' 1200 + 300 + 80 = 1580. The 999 of plan Q44PG is left out.
        Assert.Equal(1580.0, CheckBudget.GetBudgetVal(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44PF"))
        ' The month arguments 2 and 1 take two of the three allocated months, 100 each, giving
        ' 200.
        Assert.Equal(200.0, CheckBudget.GetBudgetVal(Nothing, Nothing, 2, 1, 113, "K445", 113, plnPlanCode:="Q44PF"))
        ' The ReportFun copy gives the same total and month sum as CheckBudget.
        Assert.Equal(1580.0, ReportFun.GetBudgetVal(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44PF"))
        Assert.Equal(200.0, ReportFun.GetBudgetVal(Nothing, Nothing, 2, 1, 113, "K445", 113, plnPlanCode:="Q44PF"))
    End Sub

    ' ---------- 3. pay-detail SQL ----------

    <Fact>
    Public Sub PayDetailSqlSplitsACaseIntoThePaymentAndWhatIsLeftAtEachStage()
        ' Visa 1000, award 800 and payment 300 give the three stages traced in the expected lines.
        Visa(44051, "K446", "Q44PH", "Q44OH", 1000, wordNum:="113044051")
        AwardAndPay(44051, "Q44PH", "Q44OH", 800, 300)
        ' The second case has its own word number, so the word-number filter below must exclude
        ' it.
        Visa(44052, "K446", "Q44PH", "Q44OH", 70, wordNum:="113044052")
        ' Worked split: 300 paid, 800 - 300 = 500 left of the award, and 1000 - 800 = 200 left of
        ' the visa. The total is 1000 again.
        Dim expected As String() = {"11:1:300", "3:11:500", "1:3:200"}

        ' The payment (11), the award less the payment (3, used by 11), the visa less the award (1, used by 3).
        Assert.Equal(expected, Lines(44051, CheckBudget.GetPayDetailSQL(, , 113, "113044051"), "113044051"))
        Assert.Equal(expected, Lines(44051, CheckBudget.GetPayDetailSQLV2(, , 113, "113044051"), "113044051"))
        ' Filtered to word number 113044051, the query yields no rows for case 44052.
        Assert.Empty(Lines(44052, CheckBudget.GetPayDetailSQLV2(, , 113, "113044051"), "113044051"))
        ' The ReportFun queries are not given a word number, yet yield the same three rows for
        ' case 44051.
        Assert.Equal(expected, Lines(44051, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 113)))
        Assert.Equal(expected, Lines(44051, ReportFun._GetPayDetailSQL(Nothing, Nothing, 0, 113)))
        ' Without the award's left-over rows.
        Assert.Equal({"11:1:300", "1:3:200"}, Lines(44051, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 113, Kind3Res11Flag:=False)))
    End Sub

    ''' <summary>
    ''' Only the award's own outlay year, 112, may appear on its left-over row, not the visa's 113.
    ''' </summary>
    <Fact>
    Public Sub PayDetailRowsOfAnAwardCarryTheAwardsOutlayYear()
        ' A visa line of outlay year 113 and an award of it, unpaid, booked to outlay year 112.
        Visa(44201, "K44Y", "Q44PY", "Q44OY", 1000)
        ' The award header has no payment, so the whole 800 is left over as a kind-3 row.
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 44201, 0, 1, 3, 20)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, 44201, 1, 0, 0, 1, 1, 'Q44PY', 112, 800)")
        ' Rows(0) throws if no kind-3 row exists, so the helper also checks that the unpaid award
        ' produces one.
        Dim awardYear = Function(sql As String) CInt(ToolsFun.MsDbFun.GetDbTable("SELECT acvOutlayYear FROM (" & sql & ") EV WHERE EV.acmNo=44201 AND EV.acvMoney_Kind=3",
                                                                                 {New SqlParameter("@acmYear", CObj(113))}).Rows(0)(0))

        ' All three query builders are expected to agree on 112.
        Assert.Equal({112, 112, 112}, {awardYear(CheckBudget.GetPayDetailSQL(, , 113)), awardYear(CheckBudget.GetPayDetailSQLV2(, , 113)), awardYear(ReportFun._GetPayDetailSQL(Nothing, Nothing, 0, 113))})
    End Sub

    ''' <summary>
    ''' Month 7 lies outside the March–April range, while acmDate lies inside it.
    ''' </summary>
    <Fact>
    Public Sub InlinePayDetailFiltersTheLeftOversAsItFiltersTheirRows()
        ' A case dated 113/3/5 though booked in month 7, paid 300 on 113/4/10.
        Visa(44211, "K44Z", "Q44PZ", "Q44OZ", 1000)
        ' Because the case is still expected in the range, the range is applied by acmDate and not
        ' by acmMonth.
        Db.Exec("UPDATE actMain SET acmDate='2024-03-05', acmMonth=7 WHERE acmYear=113 AND acmNo=44211")
        Pay(44211, 1, "Q44PZ", "Q44OZ", 300)
        ' Within March and April by its date, the case keeps what its payment left of it.
        Assert.Equal({"11:1:300", "1:11:700"}, Lines(44211, ReportFun._GetPayDetailSQL("113/04/30", "113/03/01", 0, 113), sDate:=#3/1/2024#, eDate:=#4/30/2024#))

        ' A transfer of 100 that is not passed: with passed transfers only, the payment keeps all of its 300.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpPassFlag) VALUES (113, 44211, 113, 1, 1, 5, 20, '0')")
        ' The transfer line moves 100 of payment 1, but its header carries pass flag '0'.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvMoney) " &
                "VALUES (113, 44211, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'Q44PZ', 100)")
        ' With PassMode "7" the unpassed transfer changes nothing: the payment stays 300 and the
        ' left-over 700.
        Assert.Equal({"11:1:300", "1:11:700"}, Lines(44211, ReportFun._GetPayDetailSQL(Nothing, Nothing, 0, 113, PassMode:="7")))
    End Sub

    ''' <summary>
    ''' No actPay1 header is written for the transfer, so any filter on the transfer's own state
    ''' would find nothing to match.
    ''' </summary>
    <Fact>
    Public Sub FilteringOnThePaymentsStateKeepsItsTransfersWithoutTheirOwnFilter()
        ' A passed payment of 300 and a transfer of 100 from it whose own record is not written.
        Visa(44221, "K44W", "Q44PW", "Q44OW", 1000)
        ' Only the payment is marked passed.
        Pay(44221, 1, "Q44PW", "Q44OW", 300)
        Db.Exec("UPDATE actPay SET acpPassFlag='1' WHERE acmYear=113 AND acmNo=44221")
        ' The transfer line has no header row of its own.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvMoney) " &
                "VALUES (113, 44221, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'Q44PW', 100)")

        ' Asking for passed payments only changes nothing for a passed one.
        Assert.Equal(Lines(44221, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 113)), Lines(44221, ReportFun.GetPayDetailSQL(Nothing, Nothing, 0, 113, PassMode:="6")))
        ' A budget-line join with no budget kind leaves the kind open.
        Assert.DoesNotContain("bgtKind", ReportFun.GetBgtDtlBaseSQL())
    End Sub

    ' ---------- 4. temp / cache tables ----------

    <Fact>
    Public Sub PayDetailAndBudgetTablesAreWrittenForTheYear()
        ' Visa 600 with 250 paid, so each table's rows for the case sum to 250 paid plus 350 left
        ' over, that is 600.
        Visa(44061, "K447", "Q44PI", "Q44OI", 600)
        Pay(44061, 1, "Q44PI", "Q44OI", 250)
        Budget(44061, "K447", "Q44PI", "Q44OI", 2000)
        ' Months 11 and 12 only, so December's allocation (40) can be told apart from a running
        ' sum (140).
        Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, 44061, 11, 100), (113, 44061, 12, 40)")

        ' The ## tables are read on this same open connection before it is disposed. A global
        ' temporary table is dropped once the session that created it ends.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            ' The returned name starts with "##", which in SQL Server marks a global temporary
            ' table.
            Dim sessionTable As String = CheckBudget.SaveToTmpTable(Nothing, Nothing, 113, cn)
            ' The given name is extended with a suffix, so the caller must use the returned name
            ' rather than the one it passed.
            Dim local As String = CheckBudget.CreatePayDetailTmpDT(acmYear:=113, TmpTableName:="##PD44", Conn:=cn)
            Assert.StartsWith("##_TC", sessionTable)
            Assert.StartsWith("##PD44_", local)
            For Each t As String In {sessionTable, local}
                Using cm As New SqlCommand("SELECT SUM(acvMoney) FROM " & t & " WHERE acmNo=44061", cn)
                    Assert.Equal(600D, CDec(cm.ExecuteScalar()))
                End Using
            Next
        End Using

        ' A second call with the same arguments returns the same name. The table is reused, not
        ' rebuilt.
        Dim cached As String = ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD44")
        Assert.Equal(cached, ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD44"))
        Dim cachedV1 As String = ReportFun.CreatePayDetailTmpDTV1("113/12/31", Nothing, 2, 113, TmpTableName:="PV44")
        Assert.Equal(cachedV1, ReportFun.CreatePayDetailTmpDTV1("113/12/31", Nothing, 2, 113, TmpTableName:="PV44"))
        ' PassMode 6 gets tables of their own, where the unpassed payment is no payment.
        Dim passed As String = ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD44", PassMode:="6")
        Assert.Equal(passed, ReportFun.CreatePayDetailTmpDT("113/12/31", Nothing, 2, 113, TmpTableName:="PD44", PassMode:="6"))
        Dim passedV1 As String = ReportFun.CreatePayDetailTmpDTV1("113/12/31", Nothing, 2, 113, TmpTableName:="PV44", PassMode:="6")
        Assert.Equal(passedV1, ReportFun.CreatePayDetailTmpDTV1("113/12/31", Nothing, 2, 113, TmpTableName:="PV44", PassMode:="6"))
        Assert.NotEqual(cached, passed)
        Assert.NotEqual(cachedV1, passedV1)
        Dim budgetTable As String = ReportFun.CreateBudgetTmpDT(113, "113/12/31", Nothing, -1, -1, 1, False, "BT44")
        ' The name is bracketed because it is returned by the code under test, not chosen by the
        ' test.
        Assert.Equal(600D, CDec(Db.Value("SELECT SUM(acvMoney) FROM [" & cached & "] WHERE acmNo=44061")))
        Assert.Equal(600D, CDec(Db.Value("SELECT SUM(acvMoney) FROM [" & cachedV1 & "] WHERE acmNo=44061")))
        ' The payment was never marked passed, so the passed-only tables hold no kind-11 row for
        ' it.
        For Each t As String In {passed, passedV1}
            Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM [" & t & "] WHERE acmNo=44061 AND acvMoney_Kind=11")))
        Next
        ' Only the one 2000 budget line belongs to team K447.
        Assert.Equal(2000D, CDec(Db.Value("SELECT SUM(預算金額) FROM [" & budgetTable & "] WHERE bgtTeaCode='K447'")))
        ' An end date in December: the month column holds December alone, in the old copy too.
        Assert.Equal(40D, CDec(Db.Value("SELECT SUM(月分配數) FROM [" & budgetTable & "] WHERE bgtTeaCode='K447'")))
        ' This builder is given the end date with a four-digit year, where the others take a
        ' three-digit year.
        Assert.Equal(40D, CDec(Db.Value("SELECT SUM(月分配數) FROM (" & ReportFun._GetBudgetTmpSQL(113, "2024/12/31", "", -1, -1) & ") EV WHERE bgtTeaCode='K447'")))

        For Each t As String In {cached, cachedV1, passed, passedV1, budgetTable}
            ' Assert.Null(t) after the call expects the method to clear the variable it was given,
            ' which works only through a ByRef parameter.
            Assert.True(ReportFun.DelPayDetailTmpDT(t))
            Assert.Null(t)
        Next
        ' In LIKE, '_' matches any single character, so 'P_44%' covers both the PD44 and the PV44
        ' cache entries.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM Cache_PayDetail WHERE tmpTableName LIKE 'P_44%'")))
    End Sub

    ' ---------- 5. pay-detail snapshot ----------

    <Fact>
    Public Sub SnapshotOfAWordNumberIsWrittenReadAndDeleted()
        ' Worked snapshot: 1000 signed, 400 paid, so 600 is left. Case 44072 has another word
        ' number and must stay out.
        Visa(44071, "K448", "Q44PJ", "Q44OJ", 1000, wordNum:="113044071")
        Pay(44071, 1, "Q44PJ", "Q44OJ", 400)
        Visa(44072, "K448", "Q44PJ", "Q44OJ", 90, wordNum:="113044072")
        Dim snapshot = Function() Query("SELECT acvMoney_Kind, acvMoney FROM ActPayAllDetail WHERE acmYear=113 AND acmWordNum=@p0 ORDER BY acvMoney_Kind DESC", "113044071").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0")).ToArray()

        ' The update runs twice on purpose. The expected two rows show that a repeat replaces the
        ' snapshot rather than adding to it.
        CheckBudget.UpdateActPayAllDetail(Nothing, Nothing, 113, "113044071")
        CheckBudget.UpdateActPayAllDetail(Nothing, Nothing, 113, "113044071")
        Assert.Equal({"11:400", "1:600"}, snapshot())
        ' The visa totals read from the snapshot.
        Dim totals As DataRow = CheckBudget.GetVisaMoneyDT(113, "K448", acmWordNum:="113044071", parTableFlag:=True).Rows(0)
        Assert.Equal({400D, 1000D}, {CDec(totals("實支數")), CDec(totals("會簽數"))})
        ' The base rows of the word number are the paid and the left-over row.
        Assert.Equal(2, CheckBudget.GetBaseDT(Nothing, Nothing, 113, "113044071").Rows.Count)

        CheckBudget.DeleteActPayAllDetail(Nothing, Nothing, 113, "113044071")
        ' After the delete, the word number has no snapshot rows at all.
        Assert.Empty(snapshot())
    End Sub

    <Fact>
    Public Sub OlderChecksReadTheTotalsOfTheGroupedReport()
        ' Budget 1000, 700 signed: 300 remains.
        Budget(44091, "K449", "Q44PK", "Q44OK", 1000)
        Visa(44091, "K449", "Q44PK", "Q44OK", 700)

        ' Budget 1000 less 700 signed leaves 300: the request is added to what is left.
        Assert.Equal("OK", BudgetDAT.CheckOverBudget(parEDate:="113/12/31", parAcmYear:=113, parPlanCode:="Q44PK", parOulYear:=113, parOulCode:="Q44OK", parMoney:=100))
        ' The self check is given no amount and still finds the plan within budget.
        Assert.Equal("OK", BudgetDAT.CheckOverBudgetSelf(parEDate:="113/12/31", parAcmYear:=113, parTeamCode:="K449", parPlanCode:="Q44PK", parOulYear:=113, parOulCode:="Q44OK"))
        ' Another 500 brings the signing to 1200.
        Visa(44092, "K449", "Q44PK", "Q44OK", 500)
        ' 1000 - 1200 = -200. This variant prefixes its message with "0;".
        Assert.Equal("0;超出總預算 (-200) 元", BudgetDAT.CheckOverBudgetV1(parEDate:="113/12/31", parAcmYear:=113, parPlanCode:="Q44PK", parOulYear:=113, parOulCode:="Q44OK"))
    End Sub

    <Fact>
    Public Sub OlderChecksPassAnAllocatedBudgetAndNeedNoPlan()
        ' Registering the level-1 outlay lets the checks that take no plan resolve the outlay.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44OV', 1, N'用途五')")
        Budget(44241, "K44V", "Q44PV", "Q44OV", 1000)
        ' January alone is allocated 500.
        Months(44241, 500)
        Visa(44241, "K44V", "Q44PV", "Q44OV", 300)

        ' Within the budget, with an allocation made.
        Assert.Equal("OK", BudgetDAT.CheckOverBudget(parEDate:="113/12/31", parAcmYear:=113, parPlanCode:="Q44PV", parOulYear:=113, parOulCode:="Q44OV", parMoney:=100))
        Assert.Equal("OK", BudgetDAT.CheckOverBudgetV1(parEDate:="113/12/31", parAcmYear:=113, parPlanCode:="Q44PV", parOulYear:=113, parOulCode:="Q44OV", parMoney:=100))
        ' By the outlay alone, without a plan code.
        Assert.Equal("OK", BudgetDAT.CheckOverBudget(parEDate:="113/12/31", parAcmYear:=113, parOulYear:=113, parOulCode:="Q44OV", parMoney:=100))
        Assert.Equal("OK", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parOulCode:="Q44OV", parMoney:=100))
    End Sub

    ' ---------- 7. budget lookups ----------

    <Fact>
    Public Sub BudgetLookupsClimbToTheNearestPlanLevelWithBudget()
        ' Q44L is level 1 with 6000. Q44LA and Q44LB are level 2, and only Q44LB has a budget
        ' (1000).
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('K44L', N'第四十四組')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', 'Q44L', 1, N'計畫'), ('113', 'Q44LA', 2, N'計畫甲'), ('113', 'Q44LB', 2, N'計畫乙')")
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtTeaCode, bgtIndepFlag, bgtDate, bgtMoney) VALUES (113, 44101, 113, 'Q44L', 'K44L', '0', '2024-01-01', 6000), (113, 44102, 113, 'Q44LB', 'K44L', '0', '2024-01-01', 1000)")

        ' plan is passed by reference: the lookup writes the code it settles on back into it.
        Dim plan As String = "Q44LA"
        Dim found As Double = ReportFun.GetHaveBgtVal("113/12/31", Nothing, -1, -1, 113, "K44L", 0, Nothing, Nothing, Nothing, Nothing, Nothing, plan)
        Dim planV1 As String = "Q44LA"
        Dim foundV1 As Double = ReportFun.GetHaveBgtValV1("113/12/31", Nothing, -1, -1, 113, "K44L", 0, Nothing, Nothing, Nothing, Nothing, Nothing, planV1)
        Dim parentVal, childVal As Double, childCnt As Integer
        ' Worked split: parent total 7000, children's share 1000, leaving 7000 - 1000 = 6000 for
        ' the parent's own line.
        Dim leftOver As Double = ReportFun.ChkParentSumVal("K44L", 0, Nothing, Nothing, Nothing, Nothing, Nothing, "Q44L", Nothing, 113, "113/12/31",
                                                           ParentVal:=parentVal, ChildVal:=childVal, ChildCnt:=childCnt)

        ' Q44LA has no budget of its own: its parent Q44L holds 6000, and Q44LB 1000 below it.
        Assert.Equal({7000.0, 7000.0}, {found, foundV1})
        ' The first lookup hands back the asked-for code with its year prefix. The V1 lookup hands
        ' back the parent code instead.
        Assert.Equal({"113:Q44LA", "113:Q44L"}, {plan, planV1})
        Assert.Equal({7000.0, 1000.0, 6000.0}, {parentVal, childVal, leftOver})
        ' Only Q44LB among the children has a budget, so the count is 1.
        Assert.Equal(1, childCnt)
        ' The code as the lookup hands it back, year and all, keeps one year.
        Assert.Equal(7000.0, ReportFun.GetHaveBgtVal("113/12/31", Nothing, -1, -1, 113, "K44L", 0, Nothing, Nothing, Nothing, Nothing, Nothing, plan))
        Assert.Equal("113:Q44LA", plan)
    End Sub

    <Fact>
    Public Sub LookupsWithoutCodesFindTheBudgetOfTheYear()
        ' Year 144 holds this line alone.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtIndepFlag, bgtMoney) VALUES (144, 44231, '0', 900)")

        ' Called with no codes at all, both lookups sum the year's lines.
        Assert.Equal(900.0, ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, 144))
        Assert.Equal(900.0, ReportFun.GetHaveBgtValV1(Nothing, Nothing, -1, -1, 144))
    End Sub

    <Fact>
    Public Sub AdjustmentsOfEveryStageAddUpAndAwardedSigningIsSummed()
        ' Adjustments of the transfer (passed: its approved amount), the payment, the award and the settlement.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpPassFlag) VALUES (113, 44111, 113, 1, 1, 5, 20, '1')")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvAdjustMoney, acvPassAdjustMoney) " &
                "VALUES (113, 44111, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'Q44PM', -20, -15)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay) VALUES (113, 44111, 113, 1, 4, 10)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvAdjustMoney) VALUES (113, 44111, 113, 1, 1, 0, 0, 0, 0, 1, 'Q44PM', -30)")
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay) VALUES (113, 44111, 0, 1, 3, 1)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvAdjustMoney) VALUES (113, 44111, 1, 0, 0, 1, 1, -40)")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMonth, acmDay) VALUES (113, 44111, 1, 2, 1)")
        ' Worked sum: -15 - 30 - 40 - 50 = -135.
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvAdjustMoney) VALUES (113, 44111, 1, 1, 1, -50)")

        ' The end date 113/5/1 stands for the whole of May, so the transfer of 113/5/20 counts.
        Assert.Equal(-135.0, ReportFun.GetSumAdjustMoney("113/05/01", "113/01/01", 113, 44111))
        ' Without dates, every stage counts: -135.
        Assert.Equal(-135.0, ReportFun.GetSumAdjustMoney(Nothing, Nothing, 113, 44111))
        ' An end of April drops the May transfer: -135 + 15 = -120.
        Assert.Equal(-120.0, ReportFun.GetSumAdjustMoney("113/04/30", Nothing, 113, 44111))

        ' The signing of the year's cases of budget kind 1.
        Visa(44112, "K44U", "Q44PU", "Q44OU", 250)
        Visa(44113, "K44U", "Q44PU", "Q44OU", 90)
        ' Only case 44112 is marked kind 1. Case 44113 (90) is not.
        Db.Exec("UPDATE actMain SET acmBgtKind='1' WHERE acmYear=113 AND acmNo=44112")
        ' Only case 44112 counts, giving 250.
        Assert.Equal(250.0, ReportFun.GetUpYearVal(113, "K44U"))
    End Sub

    ' ---------- 8. grouped report ----------

    <Fact>
    Public Sub GroupedReportSetsBudgetBesideSpendingPerPlanAndOutlay()
        ' One plan with two level-1 outlays yields three rows: the plan, then each outlay.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', 'Q44R', 1, N'計畫一')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44RA', 1, N'用途一'), ('113', 'Q44RZ', 1, N'用途二')")
        Visa(44121, "K44R", "Q44R", "Q44RA", 1000, wordNum:="113044121")
        Db.Exec("UPDATE actMain SET acmBgtKind='1' WHERE acmYear=113 AND acmNo=44121")
        Pay(44121, 1, "Q44R", "Q44RA", 300)
        ' Outlay RA gets 5000 of source 0. Source 5 adds 200 below, and RZ gets 1000.
        Budget(44121, "K44R", "Q44R", "Q44RA", 5000)
        Budget(44122, "K44R", "Q44R", "Q44RA", 200, source:="5")
        Budget(44123, "K44R", "Q44R", "Q44RZ", 1000)

        ' Each row carries the amounts of one plan or outlay, with the budget column packed as
        ' three ";"-separated parts.
        Dim dt As DataTable = ReportFun.GetPayGroupDT("計用決", "113/12/31", Nothing, 113, "K44R")

        ' Labels carry the codes' last two characters. Full-width spaces indent the outlay rows
        ' under their plan.
        Assert.Equal({"4R計畫一", "　　　　　RA用途一", "　　　　　RZ用途二"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("項目"))).ToArray())
        ' Each packed part is parsed with the invariant culture and written without decimals, so
        ' "6000.0000" compares as "6000". The plan row sums 5000 + 1000, and the source-5 line
        ' fills only the second part.
        Assert.Equal({"6000;200;0", "5000;200;0", "1000;0;0"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", CStr(r("預算金額")).Split(";"c).Select(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture).ToString("0")))).ToArray())
        ' The only payment is under RA, so RZ shows 0 and the plan row equals RA.
        Assert.Equal({300D, 300D, 0D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("實支數"))).ToArray())
        Assert.Equal({1000D, 1000D, 0D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("會簽數"))).ToArray())
        ' The case is of budget kind 1, so its signing is an award too.
        Assert.Equal({1000D, 1000D, 0D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("決標數"))).ToArray())

        ' The expense register lists the payment against what is left of its visa.
        Dim book As DataRow = ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K44R").Rows(0)
        Assert.Equal({"113044121", "1000", "300", "700"}, {book("動支編號"), CDec(book("簽證金額")).ToString("0"), CDec(book("實支金額")).ToString("0"), CDec(book("動支餘額")).ToString("0")})
    End Sub

    <Fact>
    Public Sub MonthRangesCountACaseOfAnEarlierBudgetYearAsJanuary()
        ' A case of 113 of budget kind 1, booked to the budget of 112/12.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', 'Q44T', 1, N'計畫丁')")
        ' The outlay Q44TA has no code row. Only the plan is registered.
        Visa(44261, "K44T", "Q44T", "Q44TA", 400, wordNum:="113044261")
        ' The visa line is booked to an earlier budget year and its last month.
        Db.Exec("UPDATE actVisa SET acvBgtYear=112, acvBgtMonth=12 WHERE acmYear=113 AND acmNo=44261")
        Db.Exec("UPDATE actMain SET acmBgtKind='1' WHERE acmYear=113 AND acmNo=44261")

        ' January to June holds it; March to June does not.
        Assert.Equal(1, ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K44T", EMonth:=6, SMonth:=1).Rows.Count)
        ' Starting at March, the case falls outside.
        Assert.Equal(0, ReportFun.GetPayBookDT("", "113/12/31", Nothing, 113, "K44T", EMonth:=6, SMonth:=3).Rows.Count)
        Assert.Equal(400.0, ReportFun.GetUpYearVal(113, "K44T", EMonth:=6, SMonth:=1))
        Assert.Equal(0.0, ReportFun.GetUpYearVal(113, "K44T", EMonth:=6, SMonth:=3))
        ' The grouped report is expected to apply the same January rule to the signing column.
        Assert.Equal(400D, CDec(ReportFun.GetPayGroupDT("計", "113/12/31", Nothing, 113, "K44T", OtherFieldKind:=1, EMonth:=6, SMonth:=1).Rows(0)("會簽數")))
    End Sub

    <Fact>
    Public Sub LevelSumMovesTheFollowingBudgetIntoAnEmptySubtotalRow()
        ' The table is built by hand with only the columns the level sum reads.
        Dim dt As New DataTable
        For Each c As String In {"計畫", "項目", "預算金額", "預備金或追加減預算金額", "流入流出金額", "累計分配數"}
            ' The amount columns are Object, so each can hold a packed "a;b;c" string before the
            ' call and a number after it.
            dt.Columns.Add(c, If(c = "計畫" OrElse c = "項目", GetType(String), GetType(Object)))
        Next
        ' A row with a packed budget is split across the three amount columns.
        dt.Rows.Add("X", "x", "1;1;1", 0, 0, 1)
        ' Row "A" has an empty budget and stands as a subtotal over the "A" row after it.
        dt.Rows.Add("A", "a", "", 0, 0, 5)
        dt.Rows.Add("A", "a1", "100;20;5", 0, 0, 40)

        ReportFun.LevelSumPayGroupDT(dt)

        Assert.Equal({"1", "1", "1"}, {CStr(dt.Rows(0)("預算金額")), CStr(dt.Rows(0)("預備金或追加減預算金額")), CStr(dt.Rows(0)("流入流出金額"))})
        ' The empty row takes 100, 20 and 5 from the row below it. Its own 5 of allocation is
        ' replaced by that row's 40, not added to it.
        Assert.Equal({100.0, 20.0, 5.0, 40.0}, {CDbl(dt.Rows(1)("預算金額")), CDbl(dt.Rows(1)("預備金或追加減預算金額")), CDbl(dt.Rows(1)("流入流出金額")), CDbl(dt.Rows(1)("累計分配數"))})
    End Sub

    ' ---------- 9. code lists ----------

    <Fact>
    Public Sub CodeListsNameTheOutlaysDepartmentsAndBudgetsOfAPlan()
        ' Q44XO is the parent outlay and Q44XO1 its child. The plan's code row links only the
        ' child.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44XO', 1, N'設備'), ('113', 'Q44XO1', 2, N'電腦')")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) VALUES ('113', 'D44X', 'Q44X', 'Q44XO1')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', 'Q44X', 1, N'計畫叉')")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 建立日期) VALUES ('D44X', N'總務處', '2020-01-01')")
        Budget(44131, "K44X", "Q44X", "Q44XO1", 800)

        ' The outlays set for the plan, first without and then with their parent's name.
        Assert.Equal({"113-Q44XO1"}, BasicData.GetOutlayDT(parYear:=113, parPlanCode:="Q44X", parJoinFlag:="-", parFullName:=False).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OulCode"))).ToArray())
        ' The full name puts the parent's name before the child's.
        Assert.Equal("設備─電腦", BasicData.GetOutlayDT(parYear:=113, parPlanCode:="Q44X", parJoinFlag:="-").Rows(0)("oulName"))
        Dim acc As DataRow = BasicData.GetactAccCodeDT(parDepCode:="D44X", parOulYear:=113).Rows.Cast(Of DataRow).Single()
        ' This list joins parent and child names with "---".
        Assert.Equal({"計畫叉", "設備---電腦"}, {acc("plnPlanName"), acc("oulOutlayName")})
        Dim dep As DataRow = BasicData.GetDepDataDT("1", "113", Nothing, Nothing, "D44X").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"D44X", "總務處"}, {dep("Code"), dep("Name")})
        ' The year-prefixed plan code finds the one budget line of the plan, with the plan's name
        ' and the outlay's own name.
        Dim bgt As DataRow = BudgetDAT.GetBudgetDT("1", Nothing, "113", "113:Q44X").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"44131", "計畫叉", "電腦", "800"}, {CStr(bgt("bgtNo")), bgt("PlanName"), bgt("OulName"), CDec(bgt("bgtMoney")).ToString("0")})

        ' The department and the agency that plan Q44X, and the purchasing department of a payment of April.
        Db.Exec("INSERT INTO codPlanDep (pdpOutlayYear, pdpPlanCode, pdpTeaCode) VALUES (113, 'Q44X', 'D44X')")
        Db.Exec("INSERT INTO codPlanBiz (pbOutlayYear, pbPlanCode, pbBizCode) VALUES (113, 'Q44X', 'B44X')")
        Db.Exec("INSERT INTO codBizName (codCodeVer, BizCode, bizName) VALUES ('113', 'B44X', N'業務叉')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth) VALUES (113, 44161, 113, 1, 4)")
        ' The purchasing unit of the April payment is recorded in the extra-detail row.
        Db.Exec("INSERT INTO actDtlExtra (acmYear, acmNo, acpPayYear, acpPayNo, acdExtUserUnitNo) VALUES (113, 44161, 113, 1, 'D44X')")
        Dim planDep As DataRow = BasicData.GetPlanDepDT("Select A.pdpTeaCode, P.plnPlanName", "113", "Q44X").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"D44X", "計畫叉"}, {planDep("pdpTeaCode"), planDep("plnPlanName")})
        Dim planBiz As DataRow = BasicData.GetPlanBizDT("Select A.pbBizCode, B.bizName", "113", "Q44X").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"B44X", "業務叉"}, {planBiz("pbBizCode"), planBiz("bizName")})
        ' "4" selects the payment month, matching the April payment.
        Dim extra As DataRow = BasicData.GetExtraDepDataDT(Nothing, "D44X", "4").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"D44X", "總務處"}, {extra("acdExtUserUnitNo"), extra("部門名稱")})
    End Sub

    ' ---------- 10. misc utilities ----------

    Public Class FakeResponse
        Public Property RedirectedTo As String
        Public Sub Redirect(ByVal url As String)
            RedirectedTo = url
        End Sub
    End Class

    ''' <summary>What CheckSession reaches of the page: its Response.</summary>
    Public Class FakePage
        Public ReadOnly Property Response As New FakeResponse
    End Class

    <Fact>
    Public Sub UtilitiesWriteAmountsInWordsNameADepartmentAndClearAReportLine()
        ' 123456 is written digit by digit, with 元 at the end.
        Assert.Equal("壹拾貳萬參仟肆佰伍拾陸元", BasicData.CChtNum(123456))
        Assert.Equal("壹拾萬元", BasicData.CChtNum(100000))
        Assert.Equal("壹億元", BasicData.CChtNum(100000000))
        ' A zero digit is written as ○.
        Assert.Equal("三百○五", BasicData.NumberToBigNum("305"))

        ' The two rows differ only in acvNo1.
        Db.Exec("INSERT INTO RptDtl08 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1) VALUES " &
                "(113, 44141, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0), (113, 44141, 1, 0, 1, 0, 0, 0, 0, 0, 0, 0)")
        ' The method receives a command bound to this connection, with empty text.
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand("", cn)
            cn.Open()
            BasicData.UpdateDelRptDtl08(cm, 113, 44141, 1)
        End Using
        ' The row with acvNo1 = 1 is the one expected to be read back after the call.
        Assert.Equal(1, CInt(Db.Value("SELECT acvNo1 FROM RptDtl08 WHERE acmYear=113 AND acmNo=44141")))

        ' Without a user the page is sent to the sign-in page, of its own folder or the one above.
        Dim page As New FakePage
        ' With no user, the page is redirected to the sign-in page of its own folder.
        BasicData.CheckSession(page, Nothing)
        Assert.Equal("Default.aspx", page.Response.RedirectedTo)
        ' An empty user counts as none. The extra "1" sends the redirect one folder up.
        BasicData.CheckSession(page, "", "1")
        Assert.Equal("../Default.aspx", page.Response.RedirectedTo)
        ' A new page is used because the first page's Response still holds a redirect.
        Dim signedIn As New FakePage
        BasicData.CheckSession(signedIn, "U44")
        Assert.Null(signedIn.Response.RedirectedTo)

        ' The department name comes back through an output parameter.
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱) VALUES ('D44T', N'會計室')")
        ' A department code with no row gives an empty string rather than Nothing.
        Assert.Equal("會計室", BasicData.GetTableName("D44T"))
        Assert.Equal("", BasicData.GetTableName("D44?"))
    End Sub

    ' ---------- 11. GBA transfer file ----------

    <Fact>
    Public Sub TransferFileCarriesTheStagedVoucherOfABatch()
        ' Two plan levels share the alias number. The child carries the sub-number "01".
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnAliasNo1, plnLevel) VALUES ('113', 'Q44G', N'一般行政', '4404401', NULL, 3), ('113', 'Q44G01', N'基本行政', '4404401', '01', 4)")
        ' The case's payee, acmPayName, is set but does not appear in any of the expected lines
        ' below.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmWorkUserNo, acmBgtKind, acmPayName) VALUES (113, 44151, '113044151', 'D44', 'U44', '0', N'丙廠商')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMemo, acpPayCnt, acpProdVisaKind) VALUES (113, 44151, 113, 1, N'文具費', 2, '0')")
        ' acvTranBNo is the batch number that both the parameters below and GetTranData select by.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvPrePayFlag, acvMoney, acvMemo, acvTranBNo) " &
                "VALUES (113, 44151, 113, 1, 1, 0, 0, 0, 0, 1, 'Q44G01', 113, 'Q44GO1', '0', '2', '0', 1000, N'購置文具', '113033101')")
        ' The rule for plan Q44G names entry 44001 of account type E, on the debit side.
        Db.Exec("INSERT INTO GBA_ActTran (trnYear, trnPlanCode, trnBgtKind, trnProdVisaKind, trnExchKind, trnAccountType, trnEntryNo, trnDcId, trnTranKind) VALUES (113, 'Q44G', '', '', '', 'E', 44001, '1', '0')")
        ' The entry's two sides: side 1 is account 510000 and side 2 is account 211400.
        Db.Exec("INSERT INTO agtcglmasteracc (gb_accounttype, gb_entryno, gb_dcid, gb_accountno, gb_autodetailid) VALUES ('E', 44001, '1', '510000', '1'), ('E', 44001, '2', '211400', '1')")

        ' As the export page does: the batch's SQL with its parameters, on its connection.
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand(CStr(GBAFun.getSQL("1130331", "01", , "U44")), cn)
            cm.Parameters.AddWithValue("@acmYear", 113)
            cm.Parameters.AddWithValue("@AcvTranBNo", "113033101")
            cm.Parameters.AddWithValue("@Processdate", "1130331")
            cm.Parameters.AddWithValue("@ProcessNo", "01")
            cn.Open()
            cm.ExecuteNonQuery()
        End Using

        ' Both sides of the entry were staged under import record 1; the budget fields only on the rule's (debit) side.
        Dim file As SortedList = GBAFun.GetTranData("113033101")
        Dim t As String = vbTab
        ' The header line carries the payment's memo, while the detail lines below carry the visa
        ' line's memo. Amounts have four decimals.
        Assert.Equal("113" & t & "E" & t & "1" & t & "1130331" & t & "44001" & t & "1000.0000" & t & "文具費" & t & vbCrLf, file("GE"))
        ' The two detail lines are sorted ordinally, so the check does not depend on the order the
        ' rows come back in.
        Assert.Equal({"113" & t & "E" & t & "1" & t & "211400" & t & "2" & t & "113" & t & "10" & t & "00000000000" & t & "1" & t & t & "0000" & t & t & t & t & "購置文具" & t & "1000.0000",
                      "113" & t & "E" & t & "1" & t & "510000" & t & "1" & t & "113" & t & "0" & t & "44044010000" & t & "2" & t & "01" & t & "Q44GO1" & t & t & t & t & "購置文具" & t & "1000.0000"},
                     CStr(file("GF")).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        Assert.Equal("113" & t & "E" & t & "1" & t & "1" & t & t & t & t & t & vbCrLf, file("GJ"))
        Assert.Equal("113" & t & "E" & t & "1" & t & "1" & t & t & "?" & t & t & t & t & t & "1000.0000" & t & t & "0" & t & t & vbCrLf, file("GK"))
        ' Neither of these record kinds gets an entry for this batch.
        Assert.Null(file("GG"))
        Assert.Null(file("GH"))
    End Sub
End Class
