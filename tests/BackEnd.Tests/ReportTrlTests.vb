Imports DB.VelbeZa.DAT

''' <summary>Part 027 (travel-expense sheet and voucher header): rows of year 114, case numbers and trip numbers 27001 to 27999.</summary>
<Collection("Database")>
Public Class ReportTrlTests
    ''' <summary>A trip of a payment (actPayTrl) as the travel pages store it.</summary>
    Private Shared Sub AddTrip(ByVal acpTrlNo As Integer, ByVal acmTrlNo As Integer, ByVal acmNo As Integer, ByVal payNo As Integer, ByVal payNoPrv As Object, ByVal empName As String)
        Db.Exec("INSERT INTO actPayTrl (acmYear, acpTrlNo, acmTrlNo, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpTrlDepName, acpTrlEmpName, acpTrlEmpCode, acpTrlEmpID, " &
                "acpTrlRankName, acpTrlRankLevelName, acpTrlMemo, acpTrlSubMemo, acpTrlMoney, acpTrlBillCnt) " &
                "VALUES (114, @p0, @p1, @p2, 114, @p3, @p4, N'會計室', @p5, 'E' + CAST(@p2 AS varchar(10)), 'A123456789', N'科員', N'委任第五職等', N'赴外縣市開會', N'自行開車', 9999, 3)",
                acpTrlNo, acmTrlNo, acmNo, payNo, payNoPrv, empName)
    End Sub

    ''' <summary>One day of a trip (actPayDtlTrl): airfare, metro, stay and foreign living allowance; the other amounts are left empty.</summary>
    Private Shared Sub AddDay(ByVal acpTrlNo As Integer, ByVal acmTrlNo As Integer, ByVal acdNo As Integer, ByVal day As Date, ByVal memo As String,
                              ByVal air As Decimal, ByVal metro As Decimal, ByVal stay As Decimal, ByVal allowanceCrn As Decimal)
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acdTrlDate, acdTrlEDate, acdTrlAddrS, acdTrlAddrE, acdMemo, acdTrlTAir, acdTrlMetro, acdTrlStay, acdTrlAllowanceCrnMoney) " &
                "VALUES (114, @p0, @p1, @p2, @p3, @p3, N'臺北', N'高雄', @p4, @p5, @p6, @p7, @p8)",
                acpTrlNo, acmTrlNo, acdNo, day, memo, air, metro, stay, allowanceCrn)
    End Sub

    ''' <summary>A payment (actPay) of case acmNo with its budget lines (actPayVisa): plan code V27A01 and the outlay code given.</summary>
    Private Shared Sub AddPay(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal payNoPrv As Object, ByVal ParamArray lines As Object())
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMemo) VALUES (114, @p0, 114, @p1, @p2, N'出差旅費')", acmNo, payNo, payNoPrv)
        For i As Integer = 0 To lines.Length - 1 Step 2
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNoPrv, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) " &
                    "VALUES (114, @p0, 114, @p1, @p2, 0, 0, 0, 0, 1, @p3, 114, 'V27A01', @p4, @p5)", acmNo, payNo, i \ 2 + 1, payNoPrv, lines(i), lines(i + 1))
        Next
    End Sub

    ''' <summary>The case, the agency's name and the plan and outlay codes of version 114 that the voucher header names.</summary>
    Private Shared Sub AddCase(ByVal acmNo As Integer)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (114, @p0, 'W' + CAST(@p0 AS varchar(10)))", acmNo)
        Db.Exec("INSERT INTO basBaseData (sysName, sysOrgName) SELECT 'BackEnd', N'測試機關' WHERE NOT EXISTS (SELECT 1 FROM basBaseData)")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) SELECT 114, c, l, n FROM (SELECT 'V27A' AS c, 1 AS l, N'一般行政' AS n UNION ALL SELECT 'V27A01', 2, N'行政管理') x " &
                "WHERE NOT EXISTS (SELECT 1 FROM codPlanCode p WHERE p.codCodeVer = 114 AND p.plnPlanCode = x.c)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) SELECT 114, c, l, n FROM (SELECT 'V27' AS c, 1 AS l, N'業務費' AS n UNION ALL SELECT 'V2701', 2, N'國內旅費' UNION ALL SELECT 'V2702', 2, N'國外旅費') x " &
                "WHERE NOT EXISTS (SELECT 1 FROM codOutlayCode o WHERE o.codCodeVer = 114 AND o.oulOutlayCode = x.c)")
    End Sub

    Private Shared Function ByCode(ByVal dt As DataTable) As Dictionary(Of String, DataRow)
        Return dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("用途別科目")))
    End Function

    <Fact>
    Public Sub TripSheetPutsFourDaysOnAPageAndTheTripTotalInTheLastSlot()
        AddTrip(27001, 1, 27001, 1, Nothing, "王小明")
        ' Entered out of date order; the sheet orders the days by date.
        AddDay(27001, 1, 1, New Date(2025, 3, 8), "回程", 1000, 0, 0, 0)
        AddDay(27001, 1, 2, New Date(2025, 3, 5), "去程", 1200, 0, 0, 0)
        AddDay(27001, 1, 3, New Date(2025, 3, 6), "開會", 0, 50, 2000, 0)
        AddDay(27001, 1, 4, New Date(2025, 3, 7), "參訪", 0, 0, 0, 100)
        Db.Exec("INSERT INTO actPayTrlExchangeRate (acmYear, acmTrlNo, acpTrlNo, aceNo, aceMoney) VALUES (114, 1, 27001, 1, 30.456)")
        ' Trip 2 under the same acpTrlNo belongs to another case: its day stays off this sheet.
        AddTrip(27001, 2, 27002, 1, Nothing, "李小華")
        AddDay(27001, 2, 1, New Date(2025, 3, 6), "他案", 0, 0, 99999, 0)

        ' 0 slots asks for the sheet's four.
        Dim pages As DataRow() = ReportTrl.GetTrlRptData(114, 27001, 114, 1, 0).Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("GroupNo"))).ToArray()

        Assert.Equal({1, 2}, pages.Select(Function(r) CInt(r("GroupNo"))))
        Dim p1 As DataRow = pages(0), p2 As DataRow = pages(1)
        Assert.Equal({2, 2}, pages.Select(Function(r) CInt(r("TotalPageNo"))))
        Assert.Equal("114/03/05~114/03/08    附單據3張", p1("出差日期"))
        Assert.Equal("科員" & vbTab & "委任第五職等", p1("職等及職稱"))
        Assert.Equal(30.456D, CDec(p1("美金匯率")))
        Assert.Equal({"5", "6", "7", "8"}, {p1("日1"), p1("日2"), p1("日3"), p1("日4")})
        Assert.Equal({"去程", "開會", "參訪", "回程"}, {p1("工作記要1"), p1("工作記要2"), p1("工作記要3"), p1("工作記要4")})
        Assert.Equal("臺北<->高雄", p1("起訖地點1"))
        Assert.Equal({1200D, 0D, 0D, 1000D}, {p1("飛機及高鐵1"), p1("飛機及高鐵2"), p1("飛機及高鐵3"), p1("飛機及高鐵4")}.Select(Function(v) CDec(v)))
        Assert.Equal(50D, CDec(p1("汽車及捷運2")))
        Assert.Equal(2000D, CDec(p1("住宿費2")))
        ' Day 3: 100 in foreign money at 30.456 is 3045.6, printed rounded.
        Assert.Equal(100D, CDec(p1("生活費外幣金額3")))
        Assert.Equal(3046D, CDec(p1("生活費3")))
        Assert.Equal({1200D, 2050D, 3046D, 1000D}, {p1("小計1"), p1("小計2"), p1("小計3"), p1("小計4")}.Select(Function(v) CDec(v)))
        ' Page 2 holds only the trip's totals row, moved to slot 4; its foreign-amount slot shows the converted amount.
        Assert.Equal({"", "", "", "總計(NT$)"}, {p2("工作記要1"), p2("工作記要2"), p2("工作記要3"), p2("工作記要4")})
        Assert.Equal({"", ""}, {p2("月4"), p2("日4")})
        Assert.Equal(2200D, CDec(p2("飛機及高鐵4")))
        Assert.Equal(2000D, CDec(p2("住宿費4")))
        Assert.Equal(3046D, CDec(p2("生活費外幣金額4")))
        Assert.Equal(7296D, CDec(p2("小計4")))
    End Sub

    <Fact>
    Public Sub VoucherHeaderSumsEachBudgetLineOfThePaymentInWordsAndDigits()
        AddCase(27011)
        AddPay(27011, 1, Nothing, "V2701", 12000D, "V2701", 305D, "V2702", 5000D)
        ' Another payment of the same case stays out of the sums.
        AddPay(27011, 2, Nothing, "V2701", 700D)

        Dim lines As Dictionary(Of String, DataRow) = ByCode(ReportTrl.GetGen01DT(114, 27011, 114, 1))

        Assert.Equal({"業務費－國內旅費", "業務費－國外旅費"}, lines.Keys.OrderBy(Function(k) k))
        Dim line As DataRow = lines("業務費－國內旅費")
        Assert.Equal(Db.Value("SELECT TOP 1 sysOrgName FROM basBaseData"), line("AgentName"))
        Assert.Equal({"W27011", "出差旅費", "0", "一般行政－行政管理"}, {line("動支編號"), line("用途摘要"), line("零用金支付"), line("計畫科目")})
        Assert.Equal("新臺幣壹萬貳仟參佰零伍元整", line("總計"))
        Assert.Equal({"5", "0", "3", "2", "1", "", "", "", "", ""}, Enumerable.Range(1, 10).Select(Function(i) CStr(line("D" & i))))
        Assert.Equal("新臺幣伍仟元整", lines("業務費－國外旅費")("總計"))
    End Sub

    <Fact>
    Public Sub MixedPaymentHeaderAddsTheOffsetLinesOfThePreviousPayNumber()
        AddCase(27021)
        ' Payments 11 and 12 were made under previous pay number 10; payment 13 under 20.
        AddPay(27021, 11, 10, "V2701", 2000D)
        AddPay(27021, 13, 20, "V2701", 400D)
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMemo) VALUES (114, 27021, 114, 12, 1, 10, N'沖轉')")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acpPayNoPrv, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) " &
                "VALUES (114, 27021, 114, 12, 1, 0, 0, 0, 0, 1, 1, 1, 10, 114, 'V27A01', 'V2701', 350)")

        Dim line As DataRow = ReportTrl.GetGen01MixDT(114, 27021, 114, 10).Rows.Cast(Of DataRow).Single()

        Assert.Equal({"W27021", "一般行政－行政管理", "業務費－國內旅費"}, {line("動支編號"), line("計畫科目"), line("用途別科目")})
        Assert.Equal("新臺幣貳仟參佰伍拾元整", line("總計"))
        Assert.Equal({"0", "5", "3", "2", ""}, Enumerable.Range(1, 5).Select(Function(i) CStr(line("D" & i))))
    End Sub

    <Fact>
    Public Sub SheetPagesCarryTheVoucherHeader()
        AddCase(27031)
        AddPay(27031, 1, Nothing, "V2701", 1500D)
        AddTrip(27031, 1, 27031, 1, Nothing, "王小明")
        AddDay(27031, 1, 1, New Date(2025, 4, 1), "開會", 1500, 0, 0, 0)
        ' The mixed payment 27032: the trip is filed under the previous pay number 10.
        AddCase(27032)
        AddPay(27032, 11, 10, "V2702", 800D)
        AddTrip(27032, 1, 27032, 11, 10, "李小華")
        AddDay(27032, 1, 1, New Date(2025, 4, 2), "參訪", 800, 0, 0, 0)

        Dim sheet As DataRow = ReportTrl.GeReportTrl01DT(114, 27031, 114, 1, 4).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"王小明", "開會", "總計(NT$)"}, {sheet("員工姓名"), sheet("工作記要1"), sheet("工作記要4")})
        Assert.Equal({"W27031", "業務費－國內旅費", "新臺幣壹仟伍佰元整", "1", ""}, {sheet("動支編號"), sheet("用途別科目"), sheet("總計"), sheet("D4"), sheet("D5")})

        Dim mixed As DataRow = ReportTrl.GeReportTrl02DT(114, 27032, 114, 10, 4).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"李小華", "參訪", "W27032", "業務費－國外旅費", "新臺幣捌佰元整"}, {mixed("員工姓名"), mixed("工作記要1"), mixed("動支編號"), mixed("用途別科目"), mixed("總計")})

        ' A payment with neither trips nor budget lines gives an empty sheet that still has the header's columns.
        Dim none As DataTable = ReportTrl.GeReportTrl01DT(114, 27039, 114, 1, 4)
        Assert.Equal(0, none.Rows.Count)
        Assert.True(none.Columns.Contains("D10") AndAlso none.Columns.Contains("工作記要4"))
    End Sub
End Class
