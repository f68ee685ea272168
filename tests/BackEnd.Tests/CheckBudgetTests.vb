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
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmDay, acmTeaCode, acmBgtUnitNo, acmWorkUnitNo, acmMemo, acmMarkDate, acmWordNum) " &
                "VALUES (113, @p0, 3, 5, @p1, @p3, @p3, N'文具', '2024-03-05', @p2)", acmNo, team, wordNum, dept)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney) " &
                "VALUES (113, @p0, 1, @p1, 113, @p2, '0', 'A', 'B44', @p3)", acmNo, plan, outlay, money)
    End Sub

    ''' <summary>A payment (actPay PayNo, paid 113/4/10) of part of visa line 1.</summary>
    Private Shared Sub Pay(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                           Optional ByVal prePay As String = "0")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate) VALUES (113, @p0, 113, @p1, 4, 10, '2024-04-10')", acmNo, payNo)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney) " &
                "VALUES (113, @p0, 113, @p1, 1, 0, 0, 0, 0, 1, @p2, 113, @p3, '0', 'A', 'B44', @p5, @p4)", acmNo, payNo, plan, outlay, money, prePay)
    End Sub

    ''' <summary>A budget line of team Team (department D44, source Source, kind Kind) dated 113/1/1.</summary>
    Private Shared Sub Budget(ByVal bgtNo As Integer, ByVal team As String, ByVal plan As String, ByVal outlay As String, ByVal money As Decimal,
                              Optional ByVal source As String = "0", Optional ByVal kind As String = "0", Optional ByVal freeze As Decimal = 0)
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtDepCode, bgtWorkUnitNo, bgtTeaCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtDate, bgtMoney, bgtFreezeMoney) " &
                "VALUES (113, @p0, 113, @p1, @p2, 'D44', 'D44', @p3, @p4, 'A', 'B44', @p5, '0', '2024-01-01', @p6, @p7)",
                bgtNo, plan, outlay, team, source, kind, money, freeze)
    End Sub

    Private Shared Sub Months(ByVal bgtNo As Integer, ParamArray ByVal money As Decimal())
        For m As Integer = 1 To money.Length
            Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, @p0, @p1, @p2)", bgtNo, m, money(m - 1))
        Next
    End Sub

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
        Budget(44001, "K441", "Q44P1", "Q44O1", 1000, freeze:=100)
        Visa(44001, "K441", "Q44P1", "Q44O1", 600)

        ' 900 left after freezing, 600 signed: 300 fits, 400 does not.
        Assert.Null(CheckBudget.FrieActCheckOverVisaBudget(parAcmYear:=113, parPlanCode:="113:Q44P1", parOulCode:="Q44O1", parMoney:=300))
        Dim msg As String = CheckBudget.FrieActCheckOverVisaBudget(parAcmYear:=113, parPlanCode:="113:Q44P1", parOulCode:="Q44O1", parMoney:=400)
        Assert.StartsWith("計畫代碼：Q44P1 ;用途別：Q44O1(不分經費單位)=>超出總預算 (-100) 元", msg)
        Assert.Contains("預算數：900", msg)
        Assert.Contains("會簽數：600", msg)
    End Sub

    <Fact>
    Public Sub PayCheckWeighsPaymentsAgainstTheMonthlyAllocation()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44O2', 1, N'用途二')")
        Budget(44011, "K442", "Q44P2", "Q44O2", 1000)
        Months(44011, 100, 100, 100)
        Visa(44011, "K442", "Q44P2", "Q44O2", 500)
        Pay(44011, 1, "Q44P2", "Q44O2", 150)

        ' Allocation to February 200, paid 150: 40 more fits it, 60 more does not.
        Assert.Equal("OK", CheckBudget.FrieActCheckOverPayBudget(parEMonth:=2, parAcmYear:=113, parPlanCode:="Q44P2", parOulCode:="Q44O201", parMoney:=40))
        Assert.StartsWith("計畫代碼：Q44P2 ;用途別：Q44O2(不分經費單位)=>超出累計分配數 (-10) 元",
                          CheckBudget.FrieActCheckOverPayBudget(parEMonth:=2, parAcmYear:=113, parPlanCode:="Q44P2", parOulCode:="Q44O201", parMoney:=60))
        ' The signing check to December: 500 signed of 1000, within the total and the allocation of 300 only up to 300 - 500.
        Assert.StartsWith("計畫代碼：Q44P2 ;用途別：Q44O2=>超出累計分配數 (-201) 元", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44P2", parOulCode:="Q44O2", parMoney:=1))
        Db.Exec("DELETE FROM bgtMonth WHERE bgtYear=113 AND bgtNo=44011")
        Assert.Equal("OK", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44P2", parOulCode:="Q44O2", parMoney:=500))
        Assert.StartsWith("計畫代碼：Q44P2 ;用途別：Q44O2=>超出總預算 (-1) 元", CheckBudget.CheckOverBudget(parEMonth:=12, parAcmYear:=113, parPlanCode:="Q44P2", parOulCode:="Q44O2", parMoney:=501))
    End Sub

    ' ---------- 2. month-budget helpers ----------

    <Fact>
    Public Sub MonthHelpersFindTheAllocatedBudgetAndTheTopOutlay()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', 'Q44O3', 1, N'用途三')")
        Budget(44021, "K443", "Q44P3", "Q44O3", 1000)
        Months(44021, 100, 100)
        Budget(44022, "K443", "Q44P4", "Q44O3", 1000)

        Assert.Equal(2, CheckBudget.CheckBgtMonth(113, "K443", "Q44P3", 113, "Q44O3"))
        Assert.Equal(0, CheckBudget.CheckBgtMonth(113, "K443", "Q44P4", 113, "Q44O3"))
        Assert.Equal("Q44P3", CheckBudget.GetMonthBudgetPlan(113, "113:Q44P301"))
        Assert.Equal("Q44O3", CheckBudget.GetLevel1OulCode(113, "Q44O301"))
        Assert.Equal(2, BudgetDAT.CheckBgtMonth(113, Nothing, "Q44P3", 113, "113:Q44O3"))
        Assert.Equal("Q44P3", BudgetDAT.GetMonthBudgetPlan(113, "Q44P3A"))
    End Sub

    ' ---------- 6. visa totals ----------

    <Fact>
    Public Sub VisaTotalsSplitPaidPrepaidAndSigned()
        Visa(44031, "K444", "Q44P5", "Q44O5", 1000, wordNum:="W44031")
        Pay(44031, 1, "Q44P5", "Q44O5", 300)
        Pay(44031, 2, "Q44P5", "Q44O5", 100, prePay:="1")
        Visa(44032, "K444", "Q44P5", "Q44O5", 50, wordNum:="W44032")

        Dim r As DataRow = CheckBudget.GetVisaMoneyDT(113, "K444", 113, "113:0", "A", plnPlanCode:="Q44P5").Rows(0)
        Assert.Equal({300D, 100D, 1050D, 0D}, {CDec(r("實支數")), CDec(r("暫付數")), CDec(r("會簽數")), CDec(r("標餘款"))})
        ' Leaving out a word number drops its case.
        Assert.Equal(1000D, CDec(CheckBudget.GetVisaMoneyDT(113, "K444", plnPlanCode:="Q44P5", parNotAcmWordNum:="W44032").Rows(0)("會簽數")))
    End Sub

    ' ---------- 7. budget amounts ----------

    <Fact>
    Public Sub BudgetAmountsSumTheLinesOfAPlan()
        Budget(44041, "K445", "Q44P6", "Q44O6", 1200)
        Budget(44042, "K445", "Q44P6", "Q44O6", 300, source:="20")
        Budget(44043, "K445", "Q44P6", "Q44O6", 80, kind:="4")
        Budget(44044, "K445", "Q44P7", "Q44O6", 999)
        Months(44041, 100, 100, 100)

        Dim dt As DataTable = CheckBudget.GetBudgetDT(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44P6")
        Assert.Equal({1200D, 80D}, {CDec(dt.Rows(0)("原預算")), CDec(dt.Rows(0)("原預算之流入"))})
        Assert.Equal(1580.0, CheckBudget.GetBudgetVal(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44P6"))
        Assert.Equal(200.0, CheckBudget.GetBudgetVal(Nothing, Nothing, 2, 1, 113, "K445", 113, plnPlanCode:="Q44P6"))
        Assert.Equal(1580.0, ReportFun.GetBudgetVal(Nothing, Nothing, -1, -1, 113, "K445", 0, plnPlanCode:="Q44P6"))
        Assert.Equal(200.0, ReportFun.GetBudgetVal(Nothing, Nothing, 2, 1, 113, "K445", 113, plnPlanCode:="Q44P6"))
    End Sub
End Class
