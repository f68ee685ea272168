Imports System.Globalization
Imports System.Threading
Imports DB.ActReports.DAT

''' <summary>
''' xUnit runs the tests of one named collection one after another, never in parallel with each
''' other, so these tests and the query tests can add rows to the shared database without running
''' into each other's inserts.
''' </summary>
<Collection("Database")>
Public Class ReportClassTests
    ''' <summary>
    ''' Code rows and the cases these tests read: 16001, a printer purchase (two items) with payment 113/1;
    ''' 16002, a collection (two prepaid lines on plan 41601) with payment 113/2 and a note.
    ''' </summary>
    Private Shared Sub PutCases()
        ' Every test calls PutCases first. Only the first call on a database inserts the seed
        ' rows; a later call finds case 113/16001 and returns, so the fixed keys below are not
        ' inserted a second time.
        If CInt(Db.Value("SELECT COUNT(*) FROM actMain WHERE acmYear = 113 AND acmNo = 16001")) > 0 Then Return
        ' D16W is the work unit of every case here, and its name 資訊科 is what the forms print as
        ' the requesting department; D16B is only the budget unit of case 16001 and of its
        ' payment.
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D16W', N'資訊科'), ('D16B', N'會計科')")
        ' Two plan branches of three levels each. The forms print the names of a line's levels
        ' joined together, for example 一般行政-行政管理-資訊業務 for P160101. The aliases A160101 and B16
        ' surface in the Excel sheet, the voucher and the collections report.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd, plnAliasNo) VALUES " &
                "(113, 'P16', N'一般行政', 1, 1, NULL), (113, 'P1601', N'行政管理', 2, 2, NULL), (113, 'P160101', N'資訊業務', 3, 3, 'A160101'), " &
                "(113, 'Q16', N'代收款', 1, 1, NULL), (113, 'Q1601', N'代收保管', 2, 2, NULL), (113, 'Q160101', N'代收押標金', 3, 3, 'B16')")
        ' A three-level outlay tree. Subject texts print these names as 業務費, 物品 and 非消耗品, and the
        ' case form prints O160101 with its own name unless level 1 is asked for.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd) VALUES " &
                "(113, 'O16', N'業務費', 1, 1), (113, 'O1601', N'物品', 2, 2), (113, 'O160101', N'非消耗品', 3, 3)")
        ' Case 16001 carries the month (3) that the summary prints as 113年度3月份 and the extension
        ' 1601 that the meeting and repair forms print. Case 16002 has no budget unit and no sub
        ' memo.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmMarkDate, acmWorkUnitNo, acmBgtUnitNo, acmMoney, acmMemo, acmSubMemo, acmPassFlag, acmExt) VALUES " &
                "(113, 16001, 'K16', 3, '11316001', '2024-03-04', 'D16W', 'D16B', 1200, N'購買印表機', N'印表機', '1', '1601'), " &
                "(113, 16002, 'K16', 5, '11316002', '2024-05-06', 'D16W', NULL, 500, N'押標金', NULL, '1', NULL)")
        ' The kind name is what the per-item form prints as AccKindName for lines whose visa kind
        ' is K16.
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('K16', N'經常門')")
        ' The single budget line of case 16001. Its 1200 equals the case money and the item total,
        ' so every form that sums this case shows 1200.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvMoney, acvMemo) VALUES (113, 16001, 1, 'P160101', 113, 'O160101', 'K16', 1200, N'印表機款')")
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmNo2, acmProdFactory, acmProdFactory1, acmProdMoney, acmProdMoney1, acmProdMethod) VALUES (113, 16001, 0, 0, N'甲廠商', N'乙廠商', 1200, '1300', N'公開取得')")
        ' Two items: 2 × 500 = 1000 and 4 × 50 = 200, total 1200. The quantities 2 + 4 give the
        ' 請購數量 of 6, and the per-item form's running vendor total reads 1000, then 1000 + 200 =
        ' 1200.
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdProdRule, acdProdQry, acdProdUnit, acdProdPrice, acdMoney, acdMemo, acdProdMoneyFac1) VALUES " &
                "(113, 16001, 0, 0, 1, N'印表機', N'A4', '2', N'台', 500, 1000, N'辦公用', 1100), (113, 16001, 0, 0, 2, N'碳粉', N'黑色', '4', N'盒', 50, 200, NULL, 200)")
        ' Payment 113/1 for case 16001 and payment 113/2 for case 16002. Their month and day
        ' columns (4/5 and 5/6) are what the vouchers print as the payment date, and the sub memos
        ' become the payment's 名稱 or 用途摘要.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate, acpMoney, acpMemo, acpSubMemo, acpBgtUnitNo, acpPassFlag) VALUES " &
                "(113, 16001, 0, 113, 1, 4, 5, '2024-04-05', 1200, N'付印表機款', N'印表機兩台', 'D16B', '1'), " &
                "(113, 16002, 0, 113, 2, 5, 6, '2024-05-06', 500, N'代收押標金', N'甲廠商押標金', NULL, '1')")
        ' Only the collection payment of case 16002 gets a return date; the collections report
        ' prints it as acpReturnDate.
        Db.Exec("UPDATE actPay SET acpReturnDate = '2024-06-30' WHERE acmYear = 113 AND acmNo = 16002")
        ' One 1200 line for the purchase, plus two prepaid lines (flag '1') on plan Q160101 for
        ' the collection: 300 + 200 = 500. The collections report expects one row worth 500, and
        ' the line report expects one row per line.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvPrePayFlag, acvMoney, acvMemo) VALUES " &
                "(113, 16001, 113, 1, 1, 0, 0, 0, 0, 1, 'P160101', 113, 'O160101', NULL, 1200, N'印表機款'), " &
                "(113, 16002, 113, 2, 1, 0, 0, 0, 0, 1, 'Q160101', 113, 'O160101', '1', 300, NULL), " &
                "(113, 16002, 113, 2, 2, 0, 0, 0, 0, 1, 'Q160101', 113, 'O160101', '1', 200, NULL)")
    End Sub

    ''' <summary>Runs the call under the culture the web program runs in (zh-TW), which decides how dates turn into text.</summary>
    Private Shared Function InTaiwan(Of T)(ByVal f As Func(Of T)) As T
        ' The current culture is saved before the switch, so it can be put back afterwards.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Dates formatted inside the call take this culture. The taxi and repair forms rely on
        ' this when they read dates back from text.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
        ' The Finally block puts the saved culture back even if the call throws, so later tests on
        ' the same thread do not inherit zh-TW.
        Try
            Return f()
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Function

    ''' <summary>
    ''' Returns one string per row, in the table's own order. Concatenating with "" turns DBNull
    ''' into an empty string, which is why blank item slots compare equal to "".
    ''' </summary>
    Private Shared Function Rows(ByVal dt As DataTable, ByVal col As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(col) & "")).ToArray()
    End Function

    ' Excel export.
    <Fact>
    Public Sub ExcelExportWritesTheReportRowsToTheResponse()
        ' The expected cell joins the plan's three level names with line feeds and prints 1200
        ' with a thousands separator as 1,200.
        PutCases()
        ' WebContext.Open() comes before every export, and the assertion that follows reads
        ' WebContext.Output.
        WebContext.Open()
        ShowReport.PrintExcel("Gen03", 113, 16001, parAcmNo1:=0, parAcpPayYear:=113, parAcpPayNo:=1, parAcmWordNum:="11316001")
        Assert.Contains("<td>一般行政" & vbLf & "行政管理" & vbLf & "資訊業務</td><td>非消耗品</td><td>印表機款</td><td>P160101</td><td>O160101</td><td>1,200</td>", WebContext.Output.ToString())

        WebContext.Open()
        ' The DALRIVIK export of the same payment prints the level-3 plan's alias A160101,
        ' followed by a ─0100 line carrying the level-2 name.
        DALRIVIK.PrintExcel("Gen03", 113, 16001, parAcpPayYear:=113, parAcpPayNo:=1)
        Assert.Contains("<td>A160101" & vbLf & "─0100行政管理</td>", WebContext.Output.ToString())

        ' A word number with no rows gets the not-found message instead of a sheet.
        Dim page As Web.HttpContext = WebContext.Open()
        ' Word number 11316099 belongs to no case, so the export has no rows.
        ShowReport.PrintExcel("Gen03", 113, 16001, parAcmNo1:=0, parAcpPayYear:=113, parAcpPayNo:=1, parAcmWordNum:="11316099")
        ' Response.Flush pushes the buffered response text out before the output is read.
        page.Response.Flush()
        Assert.Equal("<script>alert(""找不到該筆資料列印。"");</script>", WebContext.Output.ToString())
    End Sub

    ' Procurement forms built from the case's items.
    <Fact>
    Public Sub ProcurementFormsListTheItemsWithTheirTotals()
        ' The accounting form's rows come back in no fixed order, so the item names are sorted
        ' ordinally before they are compared.
        PutCases()
        ' The form is asked for by year and word number alone; the test expects DepName from work
        ' unit D16W and the mark date in ROC slash form.
        Dim accounting As DataTable = ReportClass.GetPord02DT(113, parAcmWordNum:="11316001")
        Assert.Equal({"印表機", "碳粉"}, Rows(accounting, "acdProdName").OrderBy(Function(s) s, StringComparer.Ordinal).ToArray())
        Assert.Equal({"資訊科", "113/03/04"}, {accounting.Rows(0)("DepName"), accounting.Rows(0)("acmMarkCDate")})

        ' The affairs form gives a single row. acmProdFactory2 holds just "2." because the case
        ' has no third quote.
        Dim affairs As DataTable = ReportClass.GetPord01DTV1(113, parAcmWordNum:="11316001")
        Assert.Equal(1, affairs.Rows.Count)
        Assert.Equal({"113年03月04日", "甲廠商　NT$1,200-", "1.乙廠商　NT$1,300-", "2.", "1200"},
                     {affairs.Rows(0)("acmMarkDate"), affairs.Rows(0)("acmProdFactory"), affairs.Rows(0)("acmProdFactory1"), affairs.Rows(0)("acmProdFactory2"), affairs.Rows(0)("acdProdMoneyFac")})

        ' The first page holds six item slots and closes with the total at DataNo 7.
        Dim page As DataTable = CType(ReportClass.GetProd01DT(113, parAcmWordNum:="11316001")("DT"), DataTable)
        ' DataNo 1 to 7: slots 1 and 2 hold the two items, slots 3 to 6 stay blank, and slot 7
        ' carries the total 1000 + 200 = 1200.
        Assert.Equal({"1", "2", "3", "4", "5", "6", "7"}, Rows(page, "DataNo"))
        Assert.Equal({"印表機", "碳粉", "", "", "", "", "總計"}, Rows(page, "acdProdName"))
        Assert.Equal("1200", page.Rows(6)("acdMoney"))
        Assert.Equal("中華民國113年03月04日", page.Rows(0)("acmMarkDate"))

        ' One row per item, the vendor totals running down the rows, under the plan and its outlay levels.
        Dim perItem As DataTable = ReportClass.GetPord01DTV2(113, parAcmWordNum:="11316001")
        ' acdProdMoneyFac runs down the rows: 1000 after the printer, then 1000 + 200 = 1200 after
        ' the toner.
        Assert.Equal({"1000", "1200"}, Rows(perItem, "acdProdMoneyFac"))
        ' FullSubjectName puts the level-3 plan name first and then outlay levels 1 and 2,
        ' separated by carriage returns. AccKindName comes from the K16 kind row.
        Assert.Equal({"資訊業務" & vbCr & "業務費" & vbCr & "物品", "經常門"}, {perItem.Rows(1)("FullSubjectName"), perItem.Rows(1)("AccKindName")})
        ' Variant 5 fills the same seven-slot page as the plain first form.
        Dim page5 As DataTable = CType(ReportClass.GetProd01DTV5(113, parAcmWordNum:="11316001")("DT"), DataTable)
        Assert.Equal({"印表機", "碳粉", "", "", "", "", "總計"}, Rows(page5, "acdProdName"))
        Assert.Equal("1200", page5.Rows(6)("acdMoney"))

        ' A pass flag the case does not have selects no items.
        Assert.Equal(0, CType(ReportClass.GetProd01DT(113, parAcmWordNum:="11316001", parAcmPassFlag:=0)("DT"), DataTable).Rows.Count)
    End Sub

    ' A case on two plans lists both in the subject text; six items close the first page with the total.
    <Fact>
    Public Sub AFormOnTwoPlansNamesBothAndSixItemsCloseWithTheTotal()
        PutCases()
        ' Case 16008 has no procurement header, so only its visa and item rows feed the form.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMarkDate, acmWorkUnitNo, acmMemo) VALUES (113, 16008, '11316008', '2024-03-12', 'D16W', N'雜支')")
        ' The second line uses the level-1 outlay O16, so its subject shows only 業務費 under 代收押標金,
        ' while the first line shows both outlay levels.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvMoney) VALUES " &
                "(113, 16008, 1, 'P160101', 113, 'O160101', 'K16', 400), (113, 16008, 2, 'Q160101', 113, 'O16', 'K16', 200)")
        ' Six items of 100 each exactly fill the six slots, so the total row 7 reads 600 and no
        ' second page is started.
        For i As Integer = 1 To 6
            Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdProdQry, acdProdPrice, acdMoney) VALUES (113, 16008, 0, 0, @p0, @p1, '1', 100, 100)", i, "品" & i)
        Next

        ' The first page's DataNo 7 row is the total.
        Dim page As DataTable = CType(ReportClass.GetProd01DT(113, parAcmWordNum:="11316008")("DT"), DataTable)
        Assert.Equal({"品1", "品2", "品3", "品4", "品5", "品6", "總計"}, Rows(page, "acdProdName"))
        Assert.Equal({"7", "600"}, {page.Rows(6)("DataNo"), page.Rows(6)("acdMoney")})
        ' The expected subjects hold each line's level-3 plan name followed by the outlay names
        ' that line has, with lines separated by carriage returns, as in the per-item form.
        Dim subjects As String = "資訊業務" & vbCr & "業務費" & vbCr & "物品" & vbCr & "代收押標金" & vbCr & "業務費"
        Assert.Equal(subjects, page.Rows(0)("FullSubjectName"))
        Assert.Equal(subjects, ReportClass.GetPord01DTV2(113, parAcmWordNum:="11316008").Rows(0)("FullSubjectName"))
        ' Variant 5 indents each deeper outlay level with one more full-width space (業務費 one, 物品
        ' two) and leaves the plan names flush.
        Assert.Equal("資訊業務" & vbCr & "　業務費" & vbCr & "　　物品" & vbCr & "代收押標金" & vbCr & "　業務費",
                     CType(ReportClass.GetProd01DTV5(113, parAcmWordNum:="11316008")("DT"), DataTable).Rows(0)("FullSubjectName"))
        ' Variant 6 puts 一般行政 before the subjects and otherwise matches variant 5.
        Assert.Equal("一般行政" & vbCr & "資訊業務" & vbCr & "　業務費" & vbCr & "　　物品" & vbCr & "代收押標金" & vbCr & "　業務費",
                     CType(ReportClass.GetProd01DTV6(113, parAcmWordNum:="11316008")("DT"), DataTable).Rows(0)("FullSubjectName"))
    End Sub

    ' Purchase request forms with budget subjects and item columns.
    <Fact>
    Public Sub PurchaseRequestFormsCarryTheBudgetSubjectsAndItemColumns()
        ' Every form lookup here names year 113 and case 16001 together with the word number.
        PutCases()
        ' DT1 is the form's single row. 規格 joins the items with line feeds, each with its spec,
        ' quantity and unit, price and subtotal (1,000 and 200).
        Dim form As DataRow = CType(DALRIVIK.GetPord01DT(113, 16001, parAcmWordNum:="11316001")("DT1"), DataTable).Rows(0)
        Assert.Equal("印表機　規格：A4　數量：2 台　單價：500　小計：1,000" & vbLf & "碳粉　規格：黑色　數量：4 盒　單價：50　小計：200", form("規格"))
        ' 請購數量 6 is 2 + 4, 預估金額 1,200 is the case money, 動支編號 is the word number followed by -0,
        ' and 估價情形1 is the second quote with its money.
        Assert.Equal({"資訊科", "113年3月4日", "購買印表機", "6", "1,200", "11316001-0", "乙廠商　$1,300"},
                     {form("請辦單位"), form("請辦日期"), form("名稱"), form("請購數量"), form("預估金額"), form("動支編號"), form("估價情形1")})
        ' 預算科目 lists the level-2 and level-3 plan names, then the outlay code with its name.
        Assert.Equal("行政管理" & vbCr & "資訊業務" & vbCr & "O160101 非消耗品", form("預算科目"))
        ' Item columns are numbered by slot; slot 1 is the printer at 2 × 500 = 1,000.
        Assert.Equal({"印表機", "2", "500", "1,000"}, {form("品名1"), form("數量1"), form("單價1"), form("總價1")})

        ' The meeting form prints the case's extension, and its slot-2 columns show the toner's
        ' unit and its 200.
        Dim meeting As DataRow = DALRIVIK.GetPord03DT(113, 16001, parAcmWordNum:="11316001").Rows(0)
        Assert.Equal({"1601", "盒", "200"}, {meeting("分機"), meeting("單位2"), meeting("總價2")})

        ' 業務計畫 joins all three plan level names with hyphens.
        Dim request As DataRow = DALRIVIK.GetPord01DTV1(113, 16001, parAcmWordNum:="11316001").Rows(0)
        Assert.Equal("一般行政-行政管理-資訊業務", request("業務計畫"))
        ' Named by its number alone, the request lists its own items, not those of another request of the year.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo) VALUES (113, 16010, '11316010', 'D16W')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 16010, 1, 'P160101', 113, 'O160101', 90)")
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdProdQry, acdMoney) VALUES (113, 16010, 0, 0, 1, N'紙', '3', 90)")
        ' With no word number, the expected 6 and 1200 are still 16001's own figures.
        Dim byNumber As DataRow = DALRIVIK.GetPord01DTV1(113, 16001).Rows(0)
        Assert.Equal({"6", "1200"}, {byNumber("請購數量"), byNumber("預估金額")})

        ' The payment's own procurement record (what was bought on payment 113/1).
        Db.Exec("INSERT INTO actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acmProdFactory1, acmProdMoney1, acmProdMethod) VALUES (113, 16001, 0, 113, 1, 0, N'丁廠商', '1150', N'公開取得')")
        Db.Exec("INSERT INTO actPayDtlProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acdNo, acdProdName, acdProdRule, acdProdQry, acdProdUnit, acdProdPrice, acdMoney) VALUES (113, 16001, 0, 113, 1, 0, 1, N'印表機', N'A4', '2', N'台', 575, 1150)")
        ' From the payment's records, the form takes 規格 and 預估金額, 名稱 comes from the payment's sub
        ' memo, and 動支編號 appends the payment number to get 11316001-0-1.
        Dim paid As DataRow = DALRIVIK.GetAcpPayPord01DT(113, 16001, 113, 1).Rows(0)
        Assert.Equal({"印表機　規格：A4　數量：2 台　單價：575　小計：1,150", "1150", "印表機兩台", "丁廠商　$1,150", "一般行政-行政管理-資訊業務", "業務費-物品-非消耗品", "11316001-0-1"},
                     {paid("規格"), paid("預估金額"), paid("名稱"), paid("估價情形1"), paid("業務計畫"), paid("用途別"), paid("動支編號")})

        ' A payment with no visa rows gives an empty table.
        Assert.Equal(0, DALRIVIK.GetAcpPayPord01DT(113, 16001, 113, 9).Rows.Count)
        ' A meeting form whose case has no budget rows still gives its one row.
        Assert.Equal(1, DALRIVIK.GetPord03DT(113, 16099, parAcmWordNum:="11316099").Rows.Count)

        ' The case form prints money without a separator (1200) and takes 事由 from the sub memo
        ' 印表機; 用途別 joins the level-3 outlay code and name.
        Dim caseForm As DataRow = DALRIVIK.GetCase01DT(113, 16001, parAcmWordNum:="11316001").Rows(0)
        Assert.Equal({"P160資訊業務", "O160101非消耗品", "1200", "印表機"}, {caseForm("業務計畫"), caseForm("用途別"), caseForm("金額"), caseForm("事由")})
        ' Asked for level 1, the outlay is named by its level-1 code.
        Assert.Equal("O16業務費", DALRIVIK.GetCase01DT(113, 16001, parAcmWordNum:="11316001", parOulLevel:=1).Rows(0)("用途別"))
    End Sub

    ' With more items than the form holds, they go to the attached list.
    <Fact>
    Public Sub AFormWithMoreThanFiveItemsSendsThemToTheAttachedList()
        ' Case 16005 has six items, one more than the form's five item slots.
        PutCases()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMarkDate, acmWorkUnitNo, acmMemo) VALUES (113, 16005, '11316005', '2024-03-08', 'D16W', N'文具')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 16005, 1, 'P160101', 113, 'O160101', 60)")
        For i As Integer = 1 To 6
            ' Only the sixth item is flagged as controlled, so only its 列管 column gets a tick.
            Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdProdQry, acdProdPrice, acdMoney, acdControlledItem) VALUES (113, 16005, 0, 0, @p0, @p1, '1', 10, 10, @p2)",
                    i, "筆" & i, If(i = 6, "1", "0"))
        Next

        Dim form As SortedList = DALRIVIK.GetPord01DT(113, 16005, parAcmWordNum:="11316005")
        ' When there are too many items, slot 1 of the main form points to the attached list
        ' instead of naming an item.
        Assert.Equal("(詳附表)", CType(form("DT1"), DataTable).Rows(0)("品名1"))
        ' DT2 lists all six items in order, each with the case's 動支編號.
        Dim list As DataTable = CType(form("DT2"), DataTable)
        Assert.Equal({"筆1", "筆2", "筆3", "筆4", "筆5", "筆6"}, Rows(list, "品名"))
        Assert.Equal({"", "ˇ"}, {list.Rows(0)("列管"), list.Rows(5)("列管")})
        Assert.Equal("11316005-0", list.Rows(0)("動支編號"))
    End Sub

    ' The payment voucher and the taxi-fare form printed on it.
    <Fact>
    Public Sub PaymentVoucherPrintsSubjectsDigitsAndPayeeOptions()
        PutCases()
        ' Option '2' with the full text 匯入帳戶 is what the voucher prints as 付款說明 and what the taxi
        ' form ticks as 付款方式2.
        Db.Exec("INSERT INTO actPayAttPaidFrom (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpOption, acpWho, acpFullTxt) VALUES (113, 16001, 0, 113, 1, 0, 0, '2', N'王小明', N'匯入帳戶')")
        ' Commoncode kind '1' maps the pay-way code T16 to 匯款, which the taxi form prints as 付款方式.
        Db.Exec("INSERT INTO Commoncode (codekind, code, codename) VALUES ('1', 'T16', N'匯款')")
        ' One taxi fare of 350 from 本部 to 法院. Its apply date is stored as a date and printed in
        ' ROC form.
        Db.Exec("INSERT INTO actTaxi (acmYear, acmNo, acpTaxiNo, acpTaxiDNo, Applydate, Payway, empDepName, sGrade, empName, subapplydate, destinationS, destinationE, sReason, amount, totamount) VALUES " &
                "(113, 16001, 16001, 1, '2024-04-02', 'T16', N'資訊科', N'科員', N'王小明', '2024-04-01', N'本部', N'法院', N'送件', 350, 350)")

        ' parVisaStage "P" selects the payment stage of case 16001, payment 113/1.
        Dim voucher As DataRow = DALRIVIK.GetGen01DT(113, 16001, 113, 1, parVisaStage:="P").Rows(0)
        ' 計畫科目 is the alias with ─0100, then the level-1 and level-2 plan names on a second line.
        Assert.Equal("A160101－0100" & vbLf & "一般行政－行政管理", voucher("計畫科目"))
        ' 用途別科目 is the outlay code, then its three level names, with a trailing line feed.
        Assert.Equal("O160101 業務費－物品－非消耗品" & vbLf, voucher("用途別科目"))
        ' D1 to D6 are the amount's digit boxes, read from the units up. For 1200: D1 0, D2 0, D3
        ' 2, D4 1, then "$" in D5 just above the highest digit, and D6 blank.
        Assert.Equal({"0", "0", "2", "1", "$", ""}, {voucher("D1"), voucher("D2"), voucher("D3"), voucher("D4"), voucher("D5"), voucher("D6") & ""})
        Assert.Equal({"11316001-0-1", "印表機兩台", "匯入帳戶", "113"}, {voucher("動支編號"), voucher("用途摘要"), voucher("付款說明"), voucher("所屬年度")})

        ' The dates are read from text as the web program's culture writes them.
        Dim taxi As DataRow = InTaiwan(Function() DALRIVIK.GetGen09DT(113, 16001, 113, 1, 0, parVisaStage:="P")).Tables(0).Rows(0)
        ' 地點起訖 joins start and end with " - ", and 車資 is the fare amount.
        Assert.Equal({"ˇ", "王小明", "匯款", "本部 - 法院", "350", "113 年 04 月 02 日"},
                     {taxi("付款方式2"), taxi("說明2"), taxi("付款方式"), taxi("地點起訖"), taxi("車資"), taxi("申請日期")})
        Assert.Equal("11316001-0-1", taxi("動支編號"))
    End Sub

    ' Collection notice and payment summary of the case.
    <Fact>
    Public Sub CollectionNoticeGroupsThePlanLinesWithTheirPaymentNumbers()
        PutCases()
        ' Two info rows: flag '1' with data 台北市, and flag '0' with no data.
        Db.Exec("INSERT INTO actPayInfor (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpInforNo, acpInforFlag, acpInforData) VALUES " &
                "(113, 16001, 0, 113, 1, 1, '1', N'台北市'), (113, 16001, 0, 113, 1, 2, '0', NULL)")

        ' The -1 argument and the word number together select payment 113/1 of case 16001, giving
        ' one notice row.
        Dim notice As DataTable = ReportClass.GetGen01DT(113, 16001, 0, -1, 113, 1, parAcmWordNum:="11316001")
        Assert.Equal(1, notice.Rows.Count)
        Dim row As DataRow = notice.Rows(0)
        ' The notice's acmWordNum carries a suffix after the word number. PlanName and OulName are
        ' the level-3 and level-2 names.
        Assert.Equal({"11316001-101", "資訊業務", "物品", "印表機款"}, {row("acmWordNum"), row("PlanName"), row("OulName"), row("acvMemo")})
        ' The same digit boxes as the voucher: 1200 gives 0, 0, 2, 1 and then "$".
        Assert.Equal({"0", "0", "2", "1", "$"}, {row("D1"), row("D2"), row("D3"), row("D4"), row("D5")})
        ' A flag '1' row prints ■ with its data. A flag '0' row prints □, with three full-width
        ' spaces in place of empty data.
        Assert.Equal({"■", "台北市", "□", "　　　"}, {row("CB1"), row("TB1"), row("CB2"), row("TB2")})
        ' The plan levels are indented one full-width space per level; the outlay levels 1 and 2
        ' follow without indent.
        Assert.Equal("一般行政" & vbCr & "　行政管理" & vbCr & "　　資訊業務" & vbCr & "業務費" & vbCr & "物品", row("FullSubjectName"))
        ' Another work unit selects no lines.
        Assert.Equal(0, ReportClass.GetGen01DT(113, 16001, 0, -1, 113, 1, parAcmWordNum:="11316001", parWorkUnitNo:="D16B").Rows.Count)

        ' A payment with a single info row prints that row.
        Db.Exec("INSERT INTO actPayInfor (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpInforNo, acpInforFlag, acpInforData) VALUES (113, 16002, 0, 113, 2, 1, '1', N'高雄市')")
        ' Payment 113/2 has only one info row, and it lands in CB1 and TB1.
        Dim oneInfo As DataRow = ReportClass.GetGen01DT(113, 16002, 0, -1, 113, 2, parAcmWordNum:="11316002").Rows(0)
        Assert.Equal({"■", "高雄市"}, {oneInfo("CB1"), oneInfo("TB1")})

        ' Summary of payment 113/1: one payment of 1200 against 1200 owed gives nothing paid
        ' before and 1200 − 1200 = 0 unpaid. TotalThisTime keeps four decimals.
        Dim summary As DataRow = ReportClass.GetGen02DT(113, 16001, 113, 1, parAcmWordNum:="11316001").Rows(0)
        ' acmDate is built from the case year and the case month 3, not from the payment month 4.
        Assert.Equal({"11316001", "1", "1200", "1200.0000", "0", "0", "113年度3月份"},
                     {summary("acmWordNum"), summary("PayCnt"), summary("TotalShouldPay"), summary("TotalThisTime"), summary("TotalLastTime"), summary("TotalUnPay"), summary("acmDate")})
        ' ReportGen's barcode is the word number with the payment number.
        Assert.Equal("11316001-1", ReportGen.GetGen02DT(113, 16001, 113, 1, parAcmWordNum:="11316001").Rows(0)("條碼編號"))

        ' The slip's barcode also carries acmNo1 (0). Its numeric columns are concatenated with ""
        ' to compare them as text.
        Dim slip As DataRow = DALRIVIK.GetGen02DT(113, 16001, 113, 1, 0, parAcmWordNum:="11316001").Rows(0)
        Assert.Equal({"11316001-0-1", "1", "4", "5"}, {slip("BarCode"), slip("acpPayNo") & "", slip("acpPayMonth") & "", slip("acpPayDay") & ""})
        ' Case money, total paid and this payment are all 1200, because the case has a single
        ' payment.
        Assert.Equal({1200D, 1200D, 1200D}, {CDec(slip("acmMoney")), CDec(slip("TotalPay")), CDec(slip("PayThisTime"))})
    End Sub

    ' The transfer voucher of a payment.
    <Fact>
    Public Sub TransferVoucherSpellsThePaymentTotal()
        PutCases()
        ' 1200 is spelled 壹仟貳佰元. acpPayDate is built from the payment's month and day, and the
        ' first line opens group 1 at DataNo 1.
        Dim voucher As DataRow = DALRIVIK.GetGen03DT(113, 16001, 113, 1).Rows(0)
        Assert.Equal({"壹仟貳佰元", "11316001-0-1", "0100", "113年4月5日", "行政管理", "1", "1"},
                     {voucher("CTotalMoney"), voucher("動支編號"), voucher("PrintPlanCode"), voucher("acpPayDate"), voucher("計畫名稱"), voucher("GroupNo"), voucher("DataNo")})

        ' The paid form takes its year-month line from the payment's month 4.
        Dim paid As DataRow = DALRIVIK.GetGen031DT(113, 16001, 113, 1).Rows(0)
        Assert.Equal({"113年4月5日", "所屬年度月份：113年度4月份", "1200"}, {paid("支出日期"), paid("所屬年度月份"), CDec(paid("acpMoney")).ToString("0")})

        ' ReportClass's voucher shows money with a separator and gives DataYearMonth from the case
        ' month 3, even though the payment is dated in month 4.
        Dim line As DataRow = ReportClass.GetGen03DT(113, 16001, 0, 113, 1, parAcmWordNum:="11316001", parAcmPassFlag:="1").Select("acvOutlayCode = 'O160101'")(0)
        Assert.Equal({"非消耗品", "1,200", "113年04月05日", "一般行政" & vbLf & "行政管理" & vbLf & "資訊業務", "所屬年度月份：113年度3月份"},
                     {line("OulName"), line("acvMoney"), line("acpPayDate"), line("PlanName"), line("DataYearMonth")})
        ' A pass flag the payment does not have selects nothing.
        Assert.Equal(0, ReportClass.GetGen03DT(113, 16001, 0, 113, 1, parAcmWordNum:="11316001", parAcmPassFlag:="0").Rows.Count)
        ' The cashier's print adds the case's other lines; the line keeps the payment's month and date.
        Dim printed As DataRow = ReportClass.GetGen03DT(113, 16001, 0, 113, 1, parAcmWordNum:="11316001", parAcmPassFlag:="1", parPrintFlag:=True).Select("acvOutlayCode = 'O160101'")(0)
        Assert.Equal({"非消耗品", "113年04月05日", "所屬年度月份：113年度3月份"}, {printed("OulName"), printed("acpPayDate"), printed("DataYearMonth")})

        ' Five lines to a group, each line carrying its group's subtotal.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (113, 'R161', N'甲', 1), (113, 'R162', N'乙', 1), (113, 'R163', N'丙', 1), (113, 'R164', N'丁', 1), (113, 'R165', N'戊', 1), (113, 'R166', N'己', 1)")
        ' Case 16006 has no plan or procurement rows; only the case, payment and line rows are
        ' inserted.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMonth) VALUES (113, 16006, '11316006', 6)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpPassFlag) VALUES (113, 16006, 0, 113, 1, '2024-06-03', '1')")
        ' Line n costs n × 100, giving 100 to 600.
        For n As Integer = 1 To 6
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 16006, 113, 1, @p0, 0, 0, 0, 0, 1, 'P160101', 113, @p1, @p2)",
                    n, "R16" & n, n * 100)
        Next
        Dim groups As DataTable = ReportClass.GetGen03DT(113, 16006, 0, 113, 1, parAcmWordNum:="11316006", parAcmPassFlag:="1")
        Assert.Equal({"1", "1", "1", "1", "1", "2"}, Rows(groups, "GroupNo"))
        Assert.Equal({"1", "2", "3", "4", "5", "1"}, Rows(groups, "DataNo"))
        ' Group 1 subtotals 100 + 200 + 300 + 400 + 500 = 1,500; group 2 holds only the 600.
        Assert.Equal({"1,500", "1,500", "1,500", "1,500", "1,500", "600"}, Rows(groups, "SubTotal"))
        ' The grand total 1500 + 600 = 2100 is spelled 貳仟壹佰元.
        Assert.Equal("貳仟壹佰元", groups.Rows(5)("CTotalMoney"))
        ' Without a word number the case number alone keeps other cases' lines out.
        Assert.Equal({"R161", "R162", "R163", "R164", "R165", "R166"}, Rows(ReportClass.GetGen03DT(113, 16006, 0, 113, 1, parAcmPassFlag:="1"), "acvOutlayCode"))

        ' A payment made in two sub-payments: asked for the second, only it is printed.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMonth) VALUES (113, 16009, '11316009', 6)")
        ' Payment 113/1 of case 16009 is 900, split below into sub-payments 1 (400) and 2 (500).
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMoney) VALUES (113, 16009, 0, 113, 1, 6, 10, 900)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 16009, 113, 1, 1, 0, 0, 0, 0, 1, 'P160101', 113, 'O160101', 900)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpMoney) VALUES " &
                "(113, 16009, 0, 113, 1, 1, 6, 11, 400), (113, 16009, 0, 113, 1, 2, 6, 12, 500)")
        ' Each sub-payment has its own visa line, keyed by acpPayNo1.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " &
                "(113, 16009, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 'P160101', 113, 'O160101', 400), (113, 16009, 113, 1, 1, 0, 0, 0, 0, 1, 2, 1, 'P160101', 113, 'O160101', 500)")
        ' parAcpPayNo1 2 picks the second sub-payment, so the total is 500 (伍佰元), not 900.
        Dim second As DataTable = DALRIVIK.GetGen03DT(113, 16009, 113, 1, parAcpPayNo1:=2)
        Assert.Equal({"伍佰元"}, Rows(second, "CTotalMoney"))
        ' The paid form for sub-payment 2 likewise shows only its 500.
        Dim secondPaid As DataTable = DALRIVIK.GetGen031DT(113, 16009, 113, 1, 2, 0, Nothing, "P1")
        Assert.Equal({"500"}, secondPaid.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("acpMoney")).ToString("0")).ToArray())
    End Sub

    ' The voucher form with the plan lines of a payment (GetGen03DTV1), filtered by word number and work unit.
    <Fact>
    Public Sub VoucherFormListsThePaymentLinesWithTheirPlanNamesAndTotal()
        PutCases()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (113, 'S1671', N'郵資', 1), (113, 'S1672', N'電話費', 1)")
        ' Case 16007 is filtered by kind K16, word number and work unit D16W, and all three match.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmWorkUnitNo, acmBgtUnitNo) VALUES (113, 16007, 'K16', 7, '11316007', 'D16W', 'D16B')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMarkDate, acpPassFlag) VALUES (113, 16007, 0, 113, 1, 7, 8, '2024-07-08', '1')")
        ' Two lines on the same plan: postage 150 and telephone 200.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvMemo) VALUES " &
                "(113, 16007, 113, 1, 1, 0, 0, 0, 0, 1, 'P160101', 113, 'S1671', 150, N'郵票'), (113, 16007, 113, 1, 2, 0, 0, 0, 0, 1, 'P160101', 113, 'S1672', 200, N'電話')")

        ' The caller supplies the SELECT column list. PlanName, acpPayDate, GroupNo, SubTotal and
        ' CTotalMoney are expected in the result even though this list does not name them.
        Dim sel As String = " Select PV.acmYear, M.acmMonth, M.acmWordNum, PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode, O.oulOutlayName As OulName, PV.acvMemo, PV.acvMoney, P.acpPayMonth, P.acpPayDay "
        Dim form As DataTable = ReportClass.GetGen03DTV1(113, 16007, 0, 113, 1, parAcmKidNum:="K16", parAcmWordNum:="11316007", parAcmPassFlag:=1, parWorkUnitNo:="D16W", parSelectTxt:=sel)
        Assert.Equal({"150", "200"}, Rows(form, "acvMoney").OrderBy(Function(s) s, StringComparer.Ordinal).ToArray())
        Dim line As DataRow = form.Select("acvOutlayCode = 'S1672'")(0)
        ' Both lines are in group 1, so SubTotal is 150 + 200 = 350 and the total is spelled
        ' 參佰伍拾元正. PlanName joins the three plan levels with line feeds.
        Assert.Equal({"電話費", "電話", "一般行政" & vbLf & "行政管理" & vbLf & "資訊業務", "113年7月8日", "11316007", "7", "1", "350", "參佰伍拾元正"},
                     {line("OulName"), line("acvMemo"), line("PlanName"), line("acpPayDate"), line("acmWordNum"), line("acmMonth"), line("GroupNo"), line("SubTotal"), line("CTotalMoney")})
    End Sub

    ' Collections (prepaid lines) with the payment's notes.
    <Fact>
    Public Sub CollectionsReportTotalsEachPlanGroupWithItsNotes()
        PutCases()
        ' The note's HTML has a checked box, so its content prints as ■已驗收, with the markup gone.
        Db.Exec("INSERT INTO actPayAtt (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, atkCode, atkName, atmCode, atmName, atdNo, atdNameHtml) VALUES " &
                "(113, 16002, 0, 113, 2, 0, 'AK16', N'附記事項', 'AM16', N'驗收', 1, '<input type=''checkbox'' CHECKED value=''A''>已驗收')")

        ' Collections report for payment 113/2 of case 16002. The two prepaid lines (300 + 200)
        ' give one row worth 500.
        Dim report As DataTable = DALRIVIK.GetGen06DT(113, 16002, Nothing, 113, 2)
        Assert.Equal(1, report.Rows.Count)
        Dim row As DataRow = report.Rows(0)
        Assert.Equal({"Q", "暫付款", "500", "伍佰元", "113/05/06", "113/06/30", "11316002-0-2", "甲廠商押標金"},
                     {row("GroupNo"), row("ReportTitle"), row("acpMoney"), row("CMoney"), row("acpMarkDate"), row("acpReturnDate"), row("acmWordNum"), row("acpSubMemo")})
        ' PlanName2 is the plan alias B16 with ─0101, then the level-3 name on a second line.
        Assert.Equal("B16─0101" & vbLf & "代收押標金", row("PlanName2"))
        Assert.Equal({"附記事項", "■已驗收"}, {row("附記名稱01"), row("附記內容01")})
        ' A fourth note kind gets its own columns; a payment with no lines gives no rows.
        Db.Exec("INSERT INTO actPayAtt (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, atkCode, atkName, atmCode, atmName, atdNo, atdNameHtml) VALUES " &
                "(113, 16002, 0, 113, 2, 0, 'AK17', N'附記二', 'AM17', N'乙', 1, N'乙'), (113, 16002, 0, 113, 2, 0, 'AK18', N'附記三', 'AM18', N'丙', 1, N'丙'), " &
                "(113, 16002, 0, 113, 2, 0, 'AK19', N'附記四', 'AM19', N'丁', 1, N'丁')")
        ' With four note kinds on the payment, each kind gets its own 附記名稱0n column.
        Dim four As DataRow = DALRIVIK.GetGen06DT(113, 16002, Nothing, 113, 2).Rows(0)
        ' The order of the kinds is not asserted, so the names are sorted ordinally before they
        ' are compared.
        Assert.Equal({"附記三", "附記事項", "附記二", "附記四"}, {four("附記名稱01"), four("附記名稱02"), four("附記名稱03"), four("附記名稱04")}.Select(Function(o) CStr(o)).OrderBy(Function(t) t, StringComparer.Ordinal).ToArray())
        ' Payment 113/9 has no lines and gives no rows.
        Assert.Equal(0, DALRIVIK.GetGen06DT(113, 16002, Nothing, 113, 9).Rows.Count)

        ' ReportClass's version gives one row per line, spelled 新台幣…元整.
        Dim lines As DataTable = ReportClass.GetGen06DT(113, 16002, 113, 2)
        ' The sort fixes the order of the two spelled amounts, so the check does not depend on row
        ' order.
        Assert.Equal({"新台幣參佰元整", "新台幣貳佰元整"}, Rows(lines, "CMoney").OrderByDescending(Function(s) s.Length).ThenBy(Function(s) s).ToArray())
        Assert.Equal({"113年05月06日", "代收押標金"}, {lines.Rows(0)("acpMarkDate"), lines.Rows(0)("PlanName")})
    End Sub

    ' The change request form takes one visa line of the case and lists its items.
    <Fact>
    Public Sub TheChangeRequestFormTakesOneVisaLineWithItsItems()
        PutCases()
        ' Case 16003 has two visa lines (600 and 300) on the same plan and outlay.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMarkDate, acmWorkUnitNo, acmMoney, acmMemo) VALUES (113, 16003, '11316003', '2024-03-10', 'D16W', 900, N'更換螢幕')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvMemo) VALUES (113, 16003, 1, 'P160101', 113, 'O160101', 600, N'主機'), (113, 16003, 2, 'P160101', 113, 'O160101', 300, N'螢幕')")
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmNo2, acmProdFactory) VALUES (113, 16003, 0, 0, N'丙廠商')")
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdProdQry, acdMoney) VALUES (113, 16003, 0, 0, 1, N'螢幕', '3', 900)")

        ' The change form is expected to give a single row, which names outlay and plan as
        ' 非消耗品─資訊業務.
        Dim form As DataTable = ReportClass.GetGen07DT(113, parAcmWordNum:="11316003")
        Assert.Equal(1, form.Rows.Count)
        Assert.Equal({"非消耗品─資訊業務", "螢幕", "丙廠商", "113/03/10", "P160101"},
                     {form.Rows(0)("SubjectTitle"), form.Rows(0)("acdProdName"), form.Rows(0)("acmProdFactory"), form.Rows(0)("AcmMarkCDate"), form.Rows(0)("acvPlanCode")})

        ' Past a hundred lines, one line in a hundred comes back, each with its own plan.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 16011, '11316011')")
        ' 101 lines, each on its own plan code P16n.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " &
                String.Join(", ", Enumerable.Range(1, 101).Select(Function(n) "(113, 16011, " & n & ", 'P16" & n & "', 113, 'O160101', 1)")))
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName) VALUES (113, 16011, 0, 0, 1, N'紙')")
        ' Exactly two distinct plan codes are expected back.
        Assert.Equal(2, Rows(ReportClass.GetGen07DT(113, parAcmWordNum:="11316011"), "acvPlanCode").Distinct().Count())
    End Sub

    ' The repair request form, with dates written as the web program's culture writes them.
    <Fact>
    Public Sub RepairRequestFormWritesItsDatesInTheRocCalendar()
        PutCases()
        ' With IS_RALRITOR "False" and stage "P", the repair form prints the amount with a
        ' separator inside its fixed sentence, takes the year as 公務-113 and carries the write-off
        ' lines.
        Dim form As DataRow = InTaiwan(Function() DALRIVIK.GetCase02DT(113, 16001, 16001, 0, 113, 1, parVisaStage:="P", IS_RALRITOR:="False")).Rows(0)
        Assert.Equal({"印表機", "約需新台幣 1,200 元整，請准於換修 (新購) 。", "公務-113", "113年3月4日", "11316001", "資訊科", "1601"},
                     {form("事由"), form("金額"), form("經費來源"), form("填寫日期"), form("表單編號"), form("請修單位"), form("分機號碼")})
        ' The write-off lines print the payment date, the paid 1,200 and the outlay code with its
        ' name.
        Assert.Equal({"核銷日 : 113年4月5日", "核銷金額 : 1,200", "預算科目 : O160101非消耗品"}, {form("核銷欄位2"), form("核銷欄位3"), form("核銷欄位6")})

        ' A fund case names its source as such; outside the payment stage the write-off lines stay empty.
        Dim fund As DataRow = InTaiwan(Function() DALRIVIK.GetCase02DT(113, 16001, 16001, 0, 113, 1, IS_RALRITOR:="True")).Rows(0)
        Assert.Equal({"基金-113", ""}, {fund("經費來源"), fund("核銷欄位2") & ""})
    End Sub

    ' Travel-claim forms.
    <Fact>
    Public Sub TravelClaimFormsFillTheTripLines()
        PutCases()
        ' Two trips on one claim, on consecutive days: 700 out and 500 back. No stay costs.
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acmNo, acvNo, acvSubNo, acpPayYear, acpPayNo, acdTrlDate, acdTrlAddrS, acdTrlAddrE, acdTrlTRail, acdTrlStay, acdMoney) VALUES " &
                "(113, 16001, 1, 1, 16001, 1, 1, 113, 1, '2024-04-01', N'台北', N'台中', 700, 0, 700), (113, 16001, 1, 2, 16001, 1, 1, 113, 1, '2024-04-02', N'台中', N'台北', 500, 0, 500)")

        ' The claim gives one row, holding the trips as numbered columns.
        Dim claim As DataTable = ReportClass.GetTrl01DT(113, 16001, 113, 1, parAcmWordNum:="11316001")
        Assert.Equal(1, claim.Rows.Count)
        Dim row As DataRow = claim.Rows(0)
        Assert.Equal({"台北-台中", "700", "台中-台北", "500"}, {row("trlLocation1"), row("trlTran1"), row("trlLocation2"), row("trlTran2")})
        ' CTravelDate spans the first to the last trip date, counts 2 days and 0 receipts, and
        ' ends with a space.
        Assert.Equal("中華民國 113 年 04 月 01 日起至 04 月 02 日止，共計 2 日，附單據 0 張 ", row("CTravelDate"))
        Assert.Equal({"資訊科", "資訊業務", "非消耗品"}, {row("WorkDepName"), row("PlanName"), row("OulName")})

        Dim claim2 As DataRow = ReportClass.GetTrl02DT(113, 16001, 113, 1, parAcmWordNum:="11316001").Rows(0)
        ' trlDay2 is the day of the second trip, padded to two digits.
        Assert.Equal({"台中-台北", "02"}, {claim2("trlLocation2"), claim2("trlDay2")})
    End Sub

    ' Case status, with the accounting system's voucher for the payment.
    <Fact>
    Public Sub CaseStatusListsTheRemainderAndThePaymentWithItsVoucher()
        PutCases()
        ' Case 16004: a 1000 visa line, of which the payment below uses 600.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmMemo, acmPassFlag, acmPassDate) VALUES (113, 16004, '11316004', 'D16W', N'維修', '1', '2024-02-01')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvMemo) VALUES (113, 16004, 1, 'P160101', 113, 'O160101', 1000, N'冷氣維修')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpMoney, acpPassFlag, acpPassDate) VALUES (113, 16004, 0, 113, 1, '2024-02-10', 600, '1', '2024-02-12')")
        ' FK_VisaNo and FK_DetailNo point this line at accounting entry 16004 / detail 1 inserted
        ' below.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, FK_VisaNo, FK_DetailNo) VALUES " &
                "(113, 16004, 113, 1, 1, 0, 0, 0, 0, 1, 'P160101', 113, 'O160101', 600, 16004, 1)")
        ' The accounting rows live in the AccSys database, in tables prefixed with the ROC year
        ' (Y113_). F_MakeDate is text and prints unchanged as 會計付款日.
        Db.Exec("INSERT INTO AccSys.dbo.Y113_AccMain (PK_MainNo, F_VouKind, F_MakeCode, F_MakeDate) VALUES (16004, 2, 'C16004', '1130215')")
        ' This exchange row abates main 16004, detail 1, tying the 600 payment to the voucher
        ' C16004.
        Db.Exec("INSERT INTO AccSys.dbo.Y113_AccExch (PFK_MainNo, PK_DetailNo, F_VouKind, F_DC, F_DetailSubject, F_Money, F_AbatedVouKind, F_AbatedMainNo, F_AbatedDetailNo) VALUES (16004, 1, 2, '0', '0-P160101', 600, 1, 16004, 1)")
        ' The name row with detail 0 supplies the vendor printed as 廠商.
        Db.Exec("INSERT INTO AccSys.dbo.Y113_AccName (FK_MainNo, FK_DetailNo, F_VouKind, F_Name) VALUES (16004, 0, 2, N'冷氣行')")

        ' Status rows are numbered word number-pay number-row. Row -1-0 holds the remainder and
        ' row -1-1 holds the payment.
        Dim status As DataTable = ReportAdminDT.GetActStatusDT(113, 16004)
        Assert.Equal({"11316004-1-0", "11316004-1-1"}, Rows(status, "動支編號"))
        ' The remainder is 1000 − 600 = 400, labelled with the line memo plus (簽證剩餘數).
        Assert.Equal({"冷氣維修(簽證剩餘數)", "400"}, {status.Rows(0)("摘要"), CDec(status.Rows(0)("金額")).ToString("0")})
        Assert.Equal({"1130215", "C16004", "冷氣行", "600"}, {status.Rows(1)("會計付款日"), status.Rows(1)("憑單編號"), status.Rows(1)("廠商"), CDec(status.Rows(1)("金額")).ToString("0")})
        ' 會計審核日 matches the pass date stored on the case, not the payment's.
        Assert.Equal(New Date(2024, 2, 1), CDate(status.Rows(1)("會計審核日")))

        ' Only the lines the accounting system has paid.
        Assert.Equal({"11316004-1-1"}, Rows(ReportAdminDT.GetActStatusDT(113, 16004, parFinalKindStatus:="1"), "動支編號"))

        ' The newer status query weighs the payment against the same year's accounting entries.
        Dim year As New ToolsFun.DbClass.ParameterCollection
        ' The SQL variant expects its year as the parameter @parAcmYear, which is passed
        ' separately from the SQL text.
        year.Add(New System.Data.SqlClient.SqlParameter("@parAcmYear", 113))
        Assert.Equal({"11316004-1-0", "11316004-1-1"}, Rows(ToolsFun.MsDbFun.GetDbTable(ReportAdminSQL.GetActStatusSQLV1(113, 16004), year), "動支編號"))
    End Sub

    ' Attachment notes written as HTML print as numbered plain text.
    <Fact>
    Public Sub HtmlNotesPrintAsNumberedPlainText()
        ' Items are grouped by atkCode; only kind K1's two items print, numbered 1. and 2.
        Dim items As New DataTable
        items.Columns.Add("atkCode") : items.Columns.Add("atmCode") : items.Columns.Add("atmName")
        items.Rows.Add("K1", "M1", "檢附") : items.Rows.Add("K1", "M2", "金額") : items.Rows.Add("K2", "M3", "其他")
        Dim details As New DataTable
        details.Columns.Add("atmCode") : details.Columns.Add("atdNameHtml")
        ' A checked box prints ■ and an unchecked one □; the HTML comment between them is dropped.
        details.Rows.Add("M1", "<input type='checkbox' CHECKED value='發票'>發票<!-- 分隔 --><input type='checkbox' value='收據'>收據")
        ' An empty text box prints as ____. The $簽證總金額$ placeholder takes the amount passed in:
        ' 1234567.6 rounds to 1,234,568.
        details.Rows.Add("M2", "共<input type='text' value='' size='3'>張，計$簽證總金額$元")
        ' M3 belongs to kind K2, so it is left out of the K1 text.
        details.Rows.Add("M3", "不印")

        Assert.Equal("1.檢附：■發票□收據" & vbLf & "2.金額：共____張，計1,234,568元", DALRIVIK.HtmlToTxt("K1", items, details, "0", 1234567.6))
        ' With DelNonCheck an unchecked box goes together with its label; a text box prints its value.
        Assert.Equal("發票", DALRIVIK.setPrintTextFirst("<input type='checkbox' CHECKED value='發票'>發票<!-- 分隔 --><input type='checkbox' value='收據'>收據").Trim())
        ' A text box prints its value, with a space on each side.
        Assert.Equal("付款 王小明 元", DALRIVIK.setPrintText("付款<input type='text' value='王小明'>元"))
    End Sub

    ' Plan and outlay names by code level.
    <Fact>
    Public Sub PlanAndOutlayNamesFollowTheCodeLevels()
        PutCases()
        ' Plan codes of version 116 in two branches: four levels under '3', two levels under '4'.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (116, '3', N'歲出保留', 1), (116, '316', N'以前年度', 2), (116, '31601', N'保留款', 3), (116, '3160101', N'設備保留', 4), (116, '4', N'其他', 1), (116, '416', N'代辦', 2)")
        Dim lines As New DataTable
        lines.Columns.Add("acvPlanCode") : lines.Columns.Add("PrintPlanName") : lines.Columns.Add("PrintOutlayName")
        ' The print columns hold version:code pairs, which the setters replace with names.
        lines.Rows.Add("3160101", "116:3160101", "113:O160101")
        lines.Rows.Add("416", "116:416", "113:O1601")

        ' A plan prints its last two level names: level 3 and 4 for 3160101, level 1 and 2 for
        ' 416.
        DALRIVIK.SetBookPlanCodeName(lines, 116)
        Assert.Equal({"保留款－設備保留", "其他－代辦"}, Rows(lines, "PrintPlanName"))
        ' Outlays print every level from 1 down: three names for O160101, two for O1601.
        DALRIVIK.SetBookOutlayCodeName(lines, 113)
        Assert.Equal({"業務費－物品－非消耗品", "業務費－物品"}, Rows(lines, "PrintOutlayName"))

        ' setLevel indents each later part with one more full-width space than the part before.
        Assert.Equal("一般行政－　行政管理－　　資訊業務", DALRIVIK.setLevel("一般行政－行政管理－資訊業務", "－"))
        ' {-1} asks for the code's own name only. {1, 3} picks levels 1 and 3, joined by "/".
        Assert.Equal("資訊業務", ReportProd_DALRIVIK.GetPordRptPlanName(113, "P160101", New List(Of Integer)({-1})))
        Assert.Equal("一般行政/資訊業務", ReportProd_DALRIVIK.GetPordRptPlanName(113, "P160101", New List(Of Integer)({1, 3}), "/"))
    End Sub

    ' Amounts spelled in capital numerals.
    <Fact>
    Public Sub AmountsAreSpelledInCapitalNumerals()
        ' A gap inside a group gives one 零 (1005 is 壹仟零伍元, 10500 is 壹萬零伍佰元). An empty 萬 group
        ' under 億 also gives a single 零: 100001200 is 壹億零壹仟貳佰元.
        Assert.Equal({"柒元", "壹仟貳佰元", "壹仟零伍元", "壹萬零伍佰元", "壹拾萬元", "參佰肆拾伍萬陸仟柒佰捌拾玖元", "壹億元", "壹億零壹仟貳佰元"},
                     {7, 1200, 1005, 10500, 100000, 3456789, 100000000, 100001200}.Select(Function(n) ReportFun.WNumToChtNum(n)).ToArray())
    End Sub
End Class
