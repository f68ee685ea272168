Imports DB.DbSum.DAT

''' <summary>
''' Every test in the class belongs to the xUnit "Database" collection, so they run one after
''' another against one shared database. Each test keeps to its own keys (numbers around 17000,
''' codes with 17) and to years no other test writes, so that rows from other tests never enter its
''' sums or its next free numbers.
''' </summary>
<Collection("Database")>
Public Class BudgetDTTests
    <Fact>
    Public Sub LooksUpTheAgentsStaffDataWithCardAndGrade()
        ' User 17002 names 17001 in usrAgentUsrNo. That link is what brings E17002 into the lookup
        ' for E17001 below, next to E17001's own row.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, payCode, usrName, usrAgentUsrNo) VALUES (17001, 'E17001', N'王小明', NULL), (17002, 'E17002', N'李小華', 17001)")
        ' The ID numbers join each employee to the personnel database. Only A170000001 has a card
        ' row in CPAPE05M, so only E17001 gets its card from there.
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名, 身份證號, 入職日期) VALUES ('E17001', N'王小明', 'A170000001', '2020-01-01'), ('E17002', N'李小華', 'A170000002', '2021-01-01')")
        ' BWKM places each employee in a department, a workstation and a rank. The two employees
        ' share department D17A and rank R17A but sit in different workstations.
        Db.Exec("INSERT INTO BWKM (BWENO, BWDPT, BWNUM, BWAQN, BWSDT) VALUES ('E17001', 'D17A', 'W17A', 'R17A', '2023/01/01'), ('E17002', 'D17A', 'W17B', 'R17A', '2024/01/01')")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 建立日期, 隊別代碼) VALUES ('D17A', N'主計室', '2010-01-01', 'T17A')")
        Db.Exec("INSERT INTO 工作站名稱 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17A', 'W17A', N'第一科', '2010-01-01'), ('D17A', 'W17B', N'第二科', '2010-01-01')")
        Db.Exec("INSERT INTO 職別名稱 (職別代碼, 職別名稱, 建立日期) VALUES ('R17A', N'科員', '2010-01-01')")
        ' The card number comes from the personnel database, else from the person's last case; the grade from the salary database.
        Db.Exec("INSERT INTO CPA.dbo.CPAPE05M (PEIDNO, PECARD) VALUES ('A170000001', 'M1701')")
        ' E17002 has no card row, so the card falls back to acmWorkMapNo of this case, where
        ' E17002 is the worker.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUserNo, acmWorkMapNo, acmMarkDate) VALUES (113, 17001, 'E17002', 'M1799', '2024-02-01')")
        ' The hireno values 11 and 41 are expected to come out as 職等種類 "2" and "0". classno is
        ' looked up in VZClass for 職等名稱.
        Db.Exec("INSERT INTO Salary.dbo.ZEmpCd (EmpCd, classno, hireno) VALUES ('E17001', 'P0921', '11'), ('E17002', 'P1611', '41')")
        Db.Exec("INSERT INTO Salary.dbo.VZClass (classno, classname) VALUES ('P0921', N'薦任'), ('P1611', N'委任')")

        ' The result holds one row per person: the employee asked for and whoever names that
        ' employee's user as agent.
        Dim dt As DataTable = BaseCodeDT.GetAgentInfoDT("E17001")

        ' The agent's row comes first and the employee's own row second.
        Assert.Equal({"E17002", "E17001"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("員工代碼"))).ToArray())
        Dim own As DataRow = dt.Rows(1)
        ' Department, workstation and rank names come from the name tables by the BWKM codes. 隊別代碼
        ' is taken from the department row, and the card M1701 comes from the personnel database.
        Assert.Equal({"主計室", "第一科", "科員", "T17A", "M1701", "2", "P0921", "薦任"},
                     {own("部門名稱"), own("工作站名稱"), own("職別名稱"), own("隊別代碼"), own("指形編號"), own("職等種類"), own("職等代碼"), own("職等名稱")})
        ' 登入編號 carries PK_usrNo from sysBaseUser, not the payCode.
        Assert.Equal(17001, CInt(own("登入編號")))
        Dim agent As DataRow = dt.Rows(0)
        ' The agent shares the department but has its own workstation. Its card M1799 comes from
        ' its last case, and its grade is read by its own classno P1611.
        Assert.Equal({"第二科", "M1799", "0", "委任"}, {agent("工作站名稱"), agent("指形編號"), agent("職等種類"), agent("職等名稱")})

        ' D17A gets two names in codDepartName. The lookup must return the one created in 2010,
        ' not the older one from 2000.
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptCreateDate) VALUES ('D17A', N'舊主計室', '2000-01-01'), ('D17A', N'主計室', '2010-01-01')")
        ' GetSubDepName takes department and workstation as one key joined by a colon, as
        ' "D17A:W17A" below.
        Db.Exec("INSERT INTO 工作站代碼 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17A', 'W17A', N'第一科', '2010-01-01')")
        Assert.Equal("主計室", BaseCodeDT.GetDepName("D17A"))
        Assert.Equal("第一科", BaseCodeDT.GetSubDepName("D17A:W17A"))
    End Sub

    <Fact>
    Public Sub NamesAWorkstationAfterTheDepartmentNameOfItsTime()
        ' The department was renamed in 2010 and again in 2030; the workstation dates from 2015.
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 建立日期) VALUES ('D17D', N'舊總務室', '2000-01-01'), ('D17D', N'總務室', '2010-01-01'), ('D17D', N'新總務室', '2030-01-01')")
        ' The workstation was created in 2015. Of the three department names (2000, 2010, 2030),
        ' only the 2010 one was in force then.
        Db.Exec("INSERT INTO 工作站代碼 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17D', 'W17D', N'文書科', '2015-01-01')")

        ' With FullNameFlag the workstation name is prefixed with the department name and a
        ' full-width dash.
        Dim dt As DataTable = BaseCodeDT.GetSubDepCodeDT("D17D", FullNameFlag:=True)
        ' Code is the bare workstation code. Name joins the department name of 2010 and the
        ' workstation name, which shows that neither the oldest nor the newest name is used.
        Assert.Equal({"W17D 總務室－文書科"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Code") & " " & r("Name")).ToArray())
    End Sub

    <Fact>
    Public Sub SumsTheBudgetTheVisasAndThePaymentsOfAPlan()
        ' The three budget rows of plan P17X differ in pass flag and budget kind. Only 17003 has
        ' no PassFlag, so its 700 shows what an unpassed row does to the sum.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, PassFlag, bgtKind, bgtPlanCode, bgtOutlayCode, bgtOutlayYear, bgtMoney) VALUES " &
                "(113, 17001, '1', '0', 'P17X', 'O17X', 113, 10000), (113, 17002, '1', '1', 'P17X', 'O17X', 113, 500), (113, 17003, NULL, '0', 'P17X', 'O17X', 113, 700)")
        ' 17011 was carried over (budget kind 1) with 300 paid last year; 17012 is passed with 1000 paid at its passed amount and -100 adjusted; 17013 is not passed.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtKind, acmPassFlag) VALUES (113, 17011, 'W17011', '1', '1'), (113, 17012, 'W17012', '0', '1'), (113, 17013, 'W17013', '0', NULL)")
        ' Each case has one visa line on P17X, but only 17011 and 17012 belong to passed cases.
        ' 17013's 400 is therefore counted only by the mode that takes unpassed cases.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvMoney) VALUES " &
                "(113, 17011, 1, 'P17X', 'O17X', 113, 2000), (113, 17012, 1, 'P17X', 'O17X', 113, 5000), (113, 17013, 1, 'P17X', 'O17X', 113, 400)")
        ' 17011's payment is dated pay year 112, before the work year 113. 17012's payment falls
        ' in 113.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag) VALUES (113, 17011, 112, 1, '1'), (113, 17012, 113, 1, '1')")
        ' 17012's line asks 1200 but is passed at 1000 with -100 adjusted. 17011's line of 300 has
        ' neither a passed nor an adjusted amount.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney, acvPassMoney, acvAdjustMoney) VALUES " &
                "(113, 17011, 112, 1, 1, 0, 0, 0, 0, 1, 'P17X', 113, 300, NULL, NULL), (113, 17012, 113, 1, 1, 0, 0, 0, 0, 1, 'P17X', 113, 1200, 1000, -100)")

        ' The passed budget of the plan plus what is left of the carried-over case.
        Assert.Equal(11700.0, BudgetVal.GetBudgetVal(2, 113, PlanCode:="P17X"))
        ' Passed visas net of passed adjustments and of last year's payments: 2000 - 300 and 5000 + 100.
        Assert.Equal(6800.0, BudgetVal.GetActVisaVal(2, WorkYear:=113, PlanCode:="P17X"))
        ' Mode 1 gives 400, exactly the visa of the unpassed case 17013. The passed cases' 6800 is
        ' not in it.
        Assert.Equal(400.0, BudgetVal.GetActVisaVal(1, WorkYear:=113, PlanCode:="P17X"))
        ' The sum equals the passed amount 1000 of 17012's line. Neither its asked 1200 nor the
        ' 300 paid in year 112 shows in it.
        Assert.Equal(1000.0, BudgetVal.GetActPayVisaVal(2, WorkYear:=113, PlanCode:="P17X"))
        ' No payment has number 2, so the same filter with PayNo 2 sums nothing and answers zero.
        Assert.Equal(0.0, BudgetVal.GetActPayVisaVal(2, PayNo:=2, WorkYear:=113, PlanCode:="P17X"))
    End Sub

    <Fact>
    Public Sub ListsWhatIsLeftToPayOfAVisaAndOfATrip()
        ' 17021 is an ordinary case with visa lines, and 17022 is a travel case with day lines.
        ' The same calls are checked on both kinds.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmPassFlag) VALUES (113, 17021, 'W17021', 0, 'CASE', '1'), (113, 17022, 'W17022', 0, 'TRAVEL', '1')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17021, 1, 1000), (113, 17021, 2, 500)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag) VALUES (113, 17021, 113, 1, '1')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney) VALUES " &
                "(113, 17021, 113, 1, 1, 0, 0, 0, 0, 1, 1000, NULL), (113, 17021, 113, 1, 2, 0, 0, 0, 0, 1, 200, -50)")
        ' Two travel days. The payment link below covers only day 1 (Taipei), so day 2 (Taichung)
        ' stays unpaid.
        Db.Exec("INSERT INTO actDtlTrl (acmYear, acmNo, acdNo, acdTrlDate, acdTrlAddrS) VALUES (113, 17022, 1, '2024-03-04', N'臺北'), (113, 17022, 2, '2024-03-05', N'臺中')")
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acmNo, acpPayYear, acpPayNo) VALUES (113, 17022, 17022, 1, 17022, 113, 1)")

        Dim visa As DataTable = BudgetDT.GetActVisaDT(1, "W17021", 113)
        Assert.Equal(1, visa.Rows.Count)
        ' PayVal is the paid amount net of the adjustment (200 − 50). RestVal is the line amount
        ' less that (500 − 150).
        Assert.Equal({2D, 150D, 350D}, {CDec(visa.Rows(0)("acvNo")), CDec(visa.Rows(0)("PayVal")), CDec(visa.Rows(0)("RestVal"))})
        ' Mode 1 on a travel case likewise keeps only the days without a payment link.
        Dim trip As DataTable = BudgetDT.GetActTrlDT(1, "W17022", 113)
        Assert.Equal(1, trip.Rows.Count)
        Assert.Equal("臺中", trip.Rows(0)("acdTrlAddrS"))
        ' Mode 0 does not drop paid days: day 1 is paid yet comes back. ETrlDate keeps only days
        ' up to 2024/03/04, which leaves it alone.
        Assert.Equal({"臺北"}, BudgetDT.GetActTrlDT(0, "W17022", 113, ETrlDate:="2024/03/04").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acdTrlAddrS"))).ToArray())
        ' Travel days left unpaid, or for a case without travel days its visa lines left unpaid.
        Assert.Equal(1, BudgetDT.GetNoPayCnt("W17022", 113))
        Assert.Equal(1, BudgetDT.GetNoPayCnt("W17021", 113))
    End Sub

    <Fact>
    Public Sub MarksACaseFinalOnceItIsPaidAndOpensItAgain()
        ' The case starts open (final kind '0') with one visa line of 300 and one payment of 300
        ' on that line.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmFinalKind) VALUES (113, 17025, 'W17025', 0, '0')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17025, 1, 300)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo) VALUES (113, 17025, 113, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES (113, 17025, 113, 1, 1, 0, 0, 0, 0, 1, 300)")

        ' Every visa line is paid in full, so SetPayOk answers True and marks the case final with
        ' today's date.
        Assert.True(BudgetDT.SetPayOk("W17025", 113))
        Assert.Equal("1", Db.Value("SELECT acmFinalKind FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
        Assert.Equal(Today, CDate(Db.Value("SELECT acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 17025")))

        ' A new unpaid line of 200 leaves money open on the case again.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17025, 2, 200)")
        ' The same call now answers False and reverses the mark: final kind back to '0' and the
        ' final date cleared to NULL.
        Assert.False(BudgetDT.SetPayOk("W17025", 113))
        Assert.Equal("0", Db.Value("SELECT acmFinalKind FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
        Assert.Equal(DBNull.Value, Db.Value("SELECT acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
    End Sub

    <Fact>
    Public Sub GivesANewCaseTheOpenWordNumberOfItsUserOrAFreshOne()
        ' Year 117 holds only this test's cases, so the fresh number follows 11700005.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmWorkUserNo, acmKidNum, acmMonth, acmMarkDate, acmFinalKind) VALUES " &
                "(117, 17031, '11700005', 0, 'U17', 'CASE', 3, '2028-03-01', '0')")
        ' 17032 has the same user, kind and month as the open case 17031 and can share its word
        ' number. 17033 has neither user nor kind, so it must get a fresh number.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUserNo, acmKidNum, acmMonth) VALUES (117, 17032, 'U17', 'CASE', 3), (117, 17033, NULL, NULL, 3)")

        ' ChkWordNum writes the chosen word number and sub-number back through the first two
        ' arguments. They start as Nothing and -1 so that the writes can be seen.
        Dim wordNum As String = Nothing, subNo As Integer = -1
        ' The call answers 1 and gives 17032 the open number 11700005 of user U17 with the next
        ' sub-number: 17031 holds 0, so 17032 gets 1.
        Assert.Equal(1, BudgetDT.ChkWordNum(wordNum, subNo, "U17", "CASE", 3, Nothing, "117/03/31", 117, 17032))
        Assert.Equal({"11700005", "1"}, {wordNum, CStr(subNo)})
        ' Besides the ByRef outputs, the number and sub-number are stored on the case row itself.
        Assert.Equal("11700005:1", Db.Value("SELECT acmWordNum + ':' + CAST(acmWordNumSubNo AS varchar(5)) FROM actMain WHERE acmYear = 117 AND acmNo = 17032"))

        wordNum = Nothing : subNo = -1
        ' Without user and kind, no open number can be shared. The next serial of year 117 is
        ' taken: 11700005 + 1 = 11700006, with sub-number 0.
        BudgetDT.ChkWordNum(wordNum, subNo, Nothing, Nothing, 3, Nothing, Nothing, 117, 17033)
        Assert.Equal({"11700006", "0"}, {wordNum, CStr(subNo)})
        ' As with a shared number, the fresh one is written to the case row.
        Assert.Equal("11700006", Db.Value("SELECT acmWordNum FROM actMain WHERE acmYear = 117 AND acmNo = 17033"))
        ' Taken numbers are refused: the case holding it comes back.
        Assert.Equal(17031, CInt(BudgetDT.ChkExistWordNum("11700005", 0, 0, 117)))
    End Sub

    <Fact>
    Public Sub ListsAUsersCasesByWorkKind()
        ' 17041 is open; 17042 has a payment, 17043 is final and 17044 is passed.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmWorkUserNo, acmMarkUserNo, acmBgtUnitNo, acmPassFlag, acmFinalKind) VALUES " &
                "(113, 17041, 'W17041', 0, 'CASE', 4, 'U17B', 'U17B', 'D17B', '0', '0'), (113, 17042, 'W17042', 0, 'CASE', 4, 'U17B', 'U17B', 'D17B', '0', '0'), " &
                "(113, 17043, 'W17043', 0, 'CASE', 4, 'U17B', 'U17B', 'D17B', '0', '1'), (113, 17044, 'W17044', 0, 'CASE', 4, 'U17B', 'U17B', 'D17B', '1', '0')")
        ' 17042 is the only case with a payment, which lets the cashier list tell it apart from
        ' the open case 17041.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth) VALUES (113, 17042, 113, 1, 5)")
        ' The visa line gives 17041 its plan, outlay year and outlay code, which the visa list
        ' below joins with commas into Code.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 17041, 1, 'P17X', 113, 'O17X', 100)")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱) VALUES ('D17B', N'會計室')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('U17B', N'陳大文')")

        ' The cashier kind keeps only 17041, the case that is not passed, not final and not paid.
        ' It also returns the budget unit of the case.
        Dim cashier As DataTable = BudgetDT.GetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        Assert.Equal({17041}, cashier.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())
        Assert.Equal("D17B", cashier.Rows(0)("acmBgtUnitNo"))
        Dim accounting As DataTable = BudgetDT.GetKindAutoActMainDT(BudgetDT.WorkKindType.會計作業, "U17B", WorkYear:=113)
        ' The accounting kind keeps all four of the user's cases, whatever their state, in
        ' descending case number.
        Assert.Equal({17044, 17043, 17042, 17041}, accounting.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())
        ' Up to a month, a line of last year's budget counts whatever its month; from a month on, so does a line of next year's.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmWorkUserNo, acmMarkUserNo, acmPassFlag, acmFinalKind) VALUES " &
                "(113, 17046, 'W17046', 0, 'CASE', 4, 'U17E', 'U17E', '0', '0'), (113, 17047, 'W17047', 0, 'CASE', 4, 'U17E', 'U17E', '0', '0'), (113, 17048, 'W17048', 0, 'CASE', 4, 'U17E', 'U17E', '0', '0')")
        ' The three visa lines fall in last year's budget (112, month 11), this year's (113, month
        ' 7) and next year's (114, month 2).
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvMoney) VALUES (113, 17046, 1, 112, 11, 100), (113, 17047, 1, 113, 7, 100), (113, 17048, 1, 114, 2, 100)")
        ' The first argument is EMonth and the second SMonth. A zero leaves that side open: under
        ' EMonth 0 the month-7 line still counts.
        Dim byMonth = Function(e As Integer, s As Integer) CType(BudgetDT.GetKindAutoActMainDT(BudgetDT.WorkKindType.會計作業, "U17E", WorkYear:=113, EMonth:=e, SMonth:=s), DataTable).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray()
        ' With EMonth 5, the month-7 line of 113 falls out and next year's line is not taken. Last
        ' year's month-11 line still counts.
        Assert.Equal({17046}, byMonth(5, 0))
        ' With SMonth 3, the month-7 line counts and so does next year's month-2 line. Last year's
        ' line falls out.
        Assert.Equal({17048, 17047}, byMonth(0, 3))

        Dim visa As DataTable = BudgetDT.VisaGetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        ' The visa list names the budget unit D17B from 部門名稱 and the worker U17B from 員工基本資料, next
        ' to the joined code.
        Assert.Equal({"P17X,113,O17X", "會計室", "陳大文"}, {visa.Rows(0)("Code"), visa.Rows(0)("DepName"), visa.Rows(0)("StaffName")})
        ' Not passed and never paid: status 2 of its own month.
        Dim pay As DataTable = BudgetDT.PayGetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        ' The payment list's Code is empty, and Pay joins the status and the case's own month 4
        ' with a comma.
        Assert.Equal({"", "2,4"}, {pay.Rows(0)("Code"), pay.Rows(0)("Pay")})
    End Sub

    <Fact>
    Public Sub DescribesACaseAndItsPaymentsByWordNumber()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmWorkUnitNo, acmWorkUserNo, acmPassFlag, acmFinalKind) VALUES " &
                "(113, 17045, 'W17045', 0, 'CASE', 4, 'D17C', 'U17C', '0', '1')")
        ' The case is final (kind '1') and has one passed payment of kind '0' in month 5. Both
        ' show up as bracketed marks in the text below.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind, acpPayMonth, acpMarkUnitNo, acpMarkUserNo, acpPassFlag) VALUES (113, 17045, 113, 1, '0', 5, 'D17C', 'U17C', '1')")
        ' The unit name here comes from codDepartName, unlike the 部門名稱 table used by the lists
        ' above.
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D17C', N'人事室')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('U17C', N'林小美')")

        ' A Visual Basic literal does not process escapes, so "\n" in the expected text is a
        ' backslash and an n, not a line break. The payment's line follows the case's line in the
        ' same string.
        Assert.Equal(" 動支編號:W17045-0 種類:一般動支單 年度:113 月份:4 單位:人事室 人員:林小美 日期: [已結案]" &
                     "\n 報支號:1 種類:報支 年度:113 月份:5 單位:人事室 人員:林小美 日期: [ 已核支]", BudgetDT.FindWordNum("W17045"))
        ' An unknown word number is answered with a message text, not an empty string or Nothing.
        Assert.Equal("找不到該動支資料!!", BudgetDT.FindWordNum("W17099"))
    End Sub

    <Fact>
    Public Sub PicksPlanAndOutlayCodesOfAYearAndOfAUnitsMapping()
        ' Code version 117 has a level-1 and a level-2 plan, and likewise a level-1 and a level-2
        ' outlay. The plan list keeps only the level-2 plan, while the outlay list shows both
        ' levels.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('117', 'P17', 1, N'一般行政'), ('117', 'P1701', 2, N'行政管理')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('117', 'O17', 1, N'業務費'), ('117', 'O1701', 2, N'辦公費')")
        ' Unit D17A is mapped to outlay O1701 with an empty plan code. Year 117 therefore has
        ' mappings, which decides what an unmapped unit gets below.
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) VALUES ('117', 'D17A', '', 'O1701')")
        ' The code under test reads and writes the web session, so a request context with a
        ' session is opened before any call.
        WebContext.Open()

        Dim plans As DataTable = codPlanOutlayDT.GetPlanCodeDT(oulYear:=117)
        ' Code joins year and plan code with a colon, and Name joins code and name with a space.
        Assert.Equal({"117:P1701", "P1701 行政管理"}, {plans.Rows(0)("Code"), plans.Rows(0)("Name")})
        Assert.Equal(1, plans.Rows.Count)
        Dim outlays As DataTable = codPlanOutlayDT.GetOutlayCodeDT(oulYear:=117)
        ' The level-2 outlay name is prefixed by its level-1 parent with a full-width dash.
        Assert.Equal({"業務費", "業務費－辦公費"}, outlays.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("辦公費", codPlanOutlayDT.GetOutlayName("O1701", 117))
        Assert.Equal("行政管理", codPlanOutlayDT.GetPlanName("P1701", 117))

        ' The empty plan in D17A's mapping still yields the plan P1701 of that year.
        Assert.Equal({"117:P1701"}, codPlanOutlayDT.GetAccPlanCodeDT("D17A", oulYear:=117).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
        Assert.Equal({"117:O1701"}, codPlanOutlayDT.GetAccOutlayCodeDT("D17A", oulYear:=117, GetFlag:=1).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
        ' A unit without a mapping gets nothing in a year that has mappings, and the base codes where the session says there are none.
        Assert.Equal(0, codPlanOutlayDT.GetAccOutlayCodeDT("D17Z", oulYear:=117, GetFlag:=1).Rows.Count)
        ' After the lookups the session flag holds 117.
        Assert.Equal(117, CInt(Web.HttpContext.Current.Session("_actAccCodeFlag")))
        ' With the session flag set to 0, an unmapped unit is given the base outlay codes instead
        ' of nothing.
        WebContext.Open(New Dictionary(Of String, Object) From {{"_actAccCodeFlag", 0}})
        Assert.Equal({"117:O1701"}, codPlanOutlayDT.GetAccOutlayCodeDT("D17Z", oulYear:=117, GetFlag:=1).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
    End Sub

    <Fact>
    Public Sub ListsThePlanCodesTheVisasOfAYearUse()
        ' Both plan families have a parent and a child code in year 150, so the level filter can
        ' be seen.
        Db.Exec("INSERT INTO 計畫科目 (科目年度別, 計畫代碼, 計畫名稱) VALUES (150, 'P17E', N'行政'), (150, 'P17E1', N'管理'), (150, 'P17F', N'業務'), (150, 'P17F1', N'推廣')")
        ' A visa of 150 on P17E1, and one of 149 on P17F1 charged to the codes of 150.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (150, 17081, 1, 'P17E1', 150, 100), (149, 17082, 1, 'P17F1', 150, 100)")

        ' By default the last level only, with GetFlag 2 every level, of the codes the visas of 150 use.
        Assert.Equal({"150:P17E1"}, Rows(codPlanOutlay.GetActPlanCodeSQL(150) & " ORDER BY 1"))
        ' Visas of year 149 do not count, though charged to the codes of 150: P17F1 is missing
        ' even where P17% would match it. The SQL must end without ORDER BY, since the test
        ' appends its own.
        Assert.Equal({"150:P17E", "150:P17E1"}, Rows(codPlanOutlay.GetActPlanCodeSQL(150, Code:="P17%", GetFlag:=2, oulYear:=150) & " ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub ReportsSpendingAgainstTheBudgetOfAUnitAndPerWorker()
        ' D17G is the budget unit and D17H the work unit of the case below. Each gets a name for
        ' the report's head row.
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 部門代號) VALUES ('D17G', N'總務室', 'G1'), ('D17H', N'總務一組', 'G2')")
        ' Report rows are named from the plan and outlay name tables by year and code.
        Db.Exec("INSERT INTO 計畫科目 (科目年度別, 計畫代碼, 計畫代號, 計畫名稱) VALUES (113, 'P17G', 'PG', N'行政業務')")
        Db.Exec("INSERT INTO 用途別科目 (科目年度別, 用途別代碼, 用途別代號, 用途別名稱) VALUES (113, '02', '2', N'業務費'), (113, '0201', '21', N'通訊費')")
        ' A budget of 12000 allotted by quarter and cut by 2000 in April.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtKind, PassFlag, bgtDepCode, bgtPlanCode, bgtOutlayCode, bgtOutlayYear, bgtMoney, bgtDate) VALUES " &
                "(113, 17101, '3', '1', 'D17G', 'P17G', '0201', 113, 12000, '2024-01-01'), (113, 17102, '0', '1', 'D17G', 'P17G', '0201', 113, -2000, '2024-02-01')")
        ' The first half-year allots 3000 in January and 3000 in April, less the April cut of
        ' 2000. So 累計分配數 over months 1 to 6 is 3000 + 3000 − 2000 = 4000.
        Db.Exec("INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES (113, 17101, 1, 3000), (113, 17101, 4, 3000), (113, 17101, 7, 3000), (113, 17101, 10, 3000), (113, 17102, 4, -2000)")
        ' A visa of 800 of which 750 is paid; the budget unit is D17G, the work unit D17H.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMonth, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo, acmPassFlag) VALUES (113, 17101, 'W17101', 3, 'D17G', 'D17H', 'U17G', '1')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('U17G', N'張三')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 17101, 1, 'P17G', 113, '0201', 800)")
        ' The case is passed and paid in month 3, within the report's months 1 to 6.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPassFlag) VALUES (113, 17101, 113, 1, 3, '1')")
        ' Only 750 of the 800 visa is paid.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " &
                "(113, 17101, 113, 1, 1, 0, 0, 0, 0, 1, 'P17G', 113, '0201', 750)")

        ' The report for budget unit D17G, plan P17G, months 1 to 6.
        Dim dt As DataTable = PayReport.GetPay_UnitDT(113, "D17G", "P17G", 1, 6)
        ' Rows descend from unit to plan, to outlay 02, to outlay 0201. Each level is indented by
        ' more full-width spaces.
        Assert.Equal({"總務室", "　行政業務", "　　　業務費", "　　　　通訊費"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("隊別計畫用途別"))).ToArray())
        Dim outlay As DataRow = dt.Rows(3)
        ' The yearly budget of 12000 and its −2000 cut sit apart. 累計分配數 sums the monthly
        ' allotments up to month 6 (4000). The 800 visa shows as both the period and the
        ' accumulated spending.
        Assert.Equal({12000D, -2000D, 4000D, 800D, 800D}, {CDec(outlay("預算數")), CDec(outlay("預算調整數")), CDec(outlay("累計分配數")), CDec(outlay("報支金額")), CDec(outlay("累計報支數"))})
        ' The remark gives the unpaid part of the spending: 800 − 750 = 50.
        Assert.Equal("累計支用數含未核支金額:$50", outlay("備註"))
        ' By work unit the team shows the spending, and the same amount as budget it used of another unit's.
        Dim byTeam As DataTable = PayReport.GetPay_UnitDT(113, "D17H", "P17G", 1, 6, WorkUnitFlag:=True)
        Assert.Equal({"總務一組", "　行政業務", "　　　業務費", "　　　　通訊費"}, byTeam.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("隊別計畫用途別"))).ToArray())
        ' On the work unit's report, budget equals its 800 of spending, with no adjustment.
        Assert.Equal({800D, 0D, 800D}, {CDec(byTeam.Rows(3)("預算數")), CDec(byTeam.Rows(3)("預算調整數")), CDec(byTeam.Rows(3)("報支金額"))})
        ' A budget kind keeps the cases of that kind, by budget unit and by work unit; a case without one is kind 0.
        Assert.Equal(800D, CDec(PayReport.GetPay_UnitDT(113, "D17G", "P17G", 1, 6, acmBgtKind:=0).Rows(3)("報支金額")))
        ' The case has no budget kind, yet kind 0 still keeps it on both reports.
        Assert.Equal(800D, CDec(PayReport.GetPay_UnitDT(113, "D17H", "P17G", 1, 6, WorkUnitFlag:=True, acmBgtKind:=0).Rows(3)("報支金額")))

        ' Paid amounts per worker count under the budget unit, or under the work unit when asked.
        Dim byBudgetUnit As DataTable = PayReport.GetPay_ExpensesDT(113, "D17G", "P17G", 1, 6)
        ' Only the paid 750 counts per worker, not the 800 visa. The name comes from 員工基本資料.
        Assert.Equal({"U17G", "張三", "750"}, {byBudgetUnit.Rows(0)("員工代碼"), byBudgetUnit.Rows(0)("員工姓名"), CDec(byBudgetUnit.Rows(0)("核支金額")).ToString("0")})
        ' The worker's payment counts only under the case's budget unit, so the work unit's report
        ' is empty without WorkUnitFlag.
        Assert.Equal(0, PayReport.GetPay_ExpensesDT(113, "D17H", "P17G", 1, 6).Rows.Count)
        Assert.Equal(1, PayReport.GetPay_ExpensesDT(113, "D17H", "P17G", 1, 6, WorkUnitFlag:=True).Rows.Count)
    End Sub

    <Fact>
    Public Sub KeepsThePettyCashBookListAndBalanceOfABatch()
        ' Year 117 holds only this test's petty cash; a batch of another year does not count.
        Db.Exec("INSERT INTO cashIn (cinYear, cinNo, cinDate, cinMoney, cinMemo, csmYear, csmNo) VALUES (117, 17001, '2028-01-05', 40000, N'撥補', 117, 17001), (117, 17002, '2028-03-10', 10000, N'再撥補', 117, 17002)")
        ' Batch 116/17000 belongs to another year and must not enter the balance. Batch 17001
        ' spends 25000 of the 40000 received for it.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmSDate, csmEDate, csmMoney) VALUES (116, 17000, '2027-02-01', '2027-02-28', 9999), (117, 17001, '2028-02-01', '2028-02-29', 25000), (117, 17002, '2028-03-01', '2028-03-31', 6000)")
        Db.Exec("INSERT INTO 計畫科目 (科目年度別, 計畫代碼, 計畫代號, 計畫名稱) VALUES (117, 'P17C', 'PC', N'一般行政')")
        Db.Exec("INSERT INTO 用途別科目 (科目年度別, 用途別代碼, 用途別代號, 用途別名稱) VALUES (117, '02', '2', N'業務費'), (117, '0201', '21', N'通訊費'), (117, '020101', '211', N'郵電費'), " &
                "(117, '02010100', '2111', N'電話費'), (117, '020102', '212', N'郵務費'), (117, '02010200', '2121', N'郵資')")
        ' The payee name set here does not appear in the list, where 商號名稱 carries a fixed text.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmPayName) VALUES (117, 17051, NULL, 'D17C', N'中華電信')")
        ' The payment memo is used where a visa line has no memo of its own, as the second book
        ' row shows.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMemo) VALUES (117, 17051, 117, 1, N'三月')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvMemo) VALUES " &
                "(117, 17051, 117, 1, 1, 0, 0, 0, 0, 1, 'P17C', 117, '02010100', 1000, N'電話費'), (117, 17051, 117, 1, 2, 0, 0, 0, 0, 1, 'P17C', 117, '02010200', 500, NULL)")
        ' Both payment lines are booked to batch 117/17002.
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acvSubNo) VALUES (117, 17002, 117, 17051, 117, 1, 1, 1), (117, 17002, 117, 17051, 117, 1, 2, 1)")

        ' Batch 17002's balance: last balance 40000 − 25000 = 15000. This period adds 10000 of
        ' income and takes off 6000, the batch's csmMoney. 15000 + 10000 − 6000 = 19000.
        Dim rest As DataRow = PayReport.GetCash_RestDT(117, 17002).Rows(0)
        Assert.Equal({15000D, 10000D, 6000D, 19000D}, {CDec(rest("上期結存")), CDec(rest("本期收入")), CDec(rest("本期支出")), CDec(rest("本期結存"))})

        Dim list As DataTable = PayReport.GetCash_ListDT(117, 17002)
        ' Lines are summed at each outlay level with a count. 02 and 0201 each hold both lines (2
        ' lines, 1500), the leaves one each. The six-digit codes get no row of their own.
        Assert.Equal({"02:2:1500", "0201:2:1500", "02010100:1:1000", "02010200:1:500"},
                     list.Rows.Cast(Of DataRow).Select(Function(r) r("acvOutlayCode") & ":" & r("數量") & ":" & CDec(r("金額")).ToString("0")).ToArray())
        ' 摘要 carries the line's memo, and 商號名稱 a fixed reference to the petty cash book.
        Assert.Equal({"電話費", "詳零用金備查簿"}, {list.Rows(2)("摘要"), list.Rows(2)("商號名稱")})

        ' March: the batch's two payments, the income booked to it and the batch total with what is left of the year's cash.
        Dim book As DataTable = PayReport.GetCash_BookDT(117, 3, 1, 3, 31, parTableKind:="1")
        ' Subject is the plan name followed by every outlay name down to the leaf, joined by
        ' full-width backslashes. The second line has no memo and shows the payment's memo. The
        ' income row has no expense, and the last row totals the batch: 1000 + 500 = 1500.
        Assert.Equal({"一般行政＼業務費＼通訊費＼郵電費＼電話費|電話費|1000", "一般行政＼業務費＼通訊費＼郵務費＼郵資|三月|500", "|再撥補|", "|117年3月1日至117年3月31日，第 17002 批，共付零用金合計|1500"},
                     book.Rows.Cast(Of DataRow).Select(Function(r) r("科目") & "|" & r("摘要") & "|" & If(IsDBNull(r("支出金額")), "", CDec(r("支出金額")).ToString("0"))).ToArray())
        ' The income row carries the date and amount of cashIn 17002. The closing row carries the
        ' balance of 19000 worked out above.
        Assert.Equal({"3/10", "10000", "19000"}, {book.Rows(2)("日期"), CDec(book.Rows(2)("收入金額")).ToString("0"), CDec(book.Rows(3)("餘額")).ToString("0")})
    End Sub

    ''' <summary>
    ''' A passed case of the year with word number year &amp; no: one visa line of 1000 with 300 paid, a procurement line and,
    ''' unless told otherwise, a temporary receipt of 100 paid ahead (pay kind 2). The years after 117 hold only this part's cases.
    ''' Unit codes are digits, as RestV1 writes the work unit into its budget entry unquoted.
    ''' </summary>
    Private Shared Sub PutCaseToCarryOver(ByVal year As Integer, ByVal no As Integer, Optional ByVal paidAhead As Boolean = True)
        ' The word number is year and number run together, e.g. 118 & 17061 gives "11817061",
        ' which the carry-over calls are given.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmPassFlag, acmFinalKind, acmMoney, acmBgtUnitNo, acmWorkUnitNo) VALUES (@p0, @p1, @p2, 0, 'CASE', 5, '1', '0', 1000, '1701', '1701')", year, no, CStr(year) & no)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvCostKind) VALUES (@p0, @p1, 1, @p0, 5, 'P17K', @p0, 'O17K', 1000, 'CK17')", year, no)
        ' Payment 1 of kind 0 pays 300, so 1000 − 300 = 700 is left to carry.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPassFlag, acpMoney) VALUES (@p0, @p1, 0, @p0, 1, '0', '1', 300)", year, no)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (@p0, @p1, @p0, 1, 1, 0, 0, 0, 0, 1, 'P17K', @p0, 300)", year, no)
        If paidAhead Then
            ' Payment 2 of kind 2 is paid ahead and flagged acvPrePayFlag '1'. It is not taken off
            ' the 700 carried.
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPassFlag, acpMoney) VALUES (@p0, @p1, 0, @p0, 2, '2', '1', 100)", year, no)
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney, acvPrePayFlag) VALUES (@p0, @p1, @p0, 2, 1, 0, 0, 0, 0, 1, 'P17K', @p0, 100, '1')", year, no)
        End If
        ' A procurement detail line of 1000 on the case, which the carried case keeps in
        ' acmDtlMoney.
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acdNo, acdProdName, acdMoney) VALUES (@p0, @p1, 0, 1, N'電腦', 1000)", year, no)
    End Sub

    <Fact>
    Public Sub CarriesTheUnpaidRestOfACaseIntoNextYearOnceAndTakesItBack()
        ' The case of 118 lands in year 119, which no other test uses, so the emptiness check at
        ' the end is exact.
        PutCaseToCarryOver(118, 17061)

        ' Answers the number of the new case in year 119.
        Dim n As Integer = BudgetDT.ActNoToNextYearRestV2("11817061", 118)
        Assert.True(n > 0)
        ' The new case is of budget kind 1 and points back to year 118 and case 17061. It carries
        ' 700 (1000 − 300) while acmDtlMoney keeps the detail's 1000.
        Assert.Equal("1:118:17061:700:1000", Db.Value("SELECT acmBgtKind + ':' + CAST(acmBgtYear AS varchar(5)) + ':' + CAST(acmBgtAcmNo AS varchar(9)) + ':' + CAST(CAST(acmMoney AS int) AS varchar(9)) + ':' + CAST(CAST(acmDtlMoney AS int) AS varchar(9)) FROM actMain WHERE acmYear = 119 AND acmNo = @p0", n))
        ' Its only visa line carries the 700 as well.
        Assert.Equal(700D, CDec(Db.Value("SELECT acvMoney FROM actVisa WHERE acmYear = 119 AND acmNo = @p0 AND acvNo = 1", n)))
        ' The receipt paid ahead goes along; the ordinary payment, settled, stays behind.
        Assert.Equal("2:100", Db.Value("SELECT CAST(P.acpPayNo AS varchar(5)) + ':' + CAST(CAST(PV.acvMoney AS int) AS varchar(9)) FROM actPay P JOIN actPayVisa PV ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo AND PV.acpPayNo = P.acpPayNo WHERE P.acmYear = 119 AND P.acmNo = @p0", n))
        ' The carried 700 also enters year 119's budget as a kind 3 row, flag 2, with outlay year
        ' 118.
        Assert.Equal("3:2:118:700:【保留結轉簽證數】", Db.Value("SELECT bgtKind + ':' + bgtIndepFlag + ':' + CAST(bgtOutlayYear AS varchar(5)) + ':' + CAST(CAST(bgtMoney AS int) AS varchar(9)) + ':' + bgtMemo FROM bgtBudget WHERE bgtYear = 119 AND acmNo = @p0", n))
        ' A second carry-over answers with the case already made.
        Assert.Equal(-n, BudgetDT.ActNoToNextYearRestV2("11817061", 118))

        ' A carried case paid in the new year is kept; unpaid, it goes with its budget and last year's receipt paid ahead.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo) VALUES (119, @p0, 119, 5)", n)
        ' With a payment in the new year the carried case is not removed. The answer is −5,
        ' matching the number 5 of that payment.
        Assert.Equal(-5, BudgetDT.DelActNoData("11817061", 119))
        Db.Exec("DELETE FROM actPay WHERE acmYear = 119 AND acmNo = @p0 AND acpPayYear = 119", n)
        ' Once that payment is gone, the call removes the case and answers its number.
        Assert.Equal(n, BudgetDT.DelActNoData("11817061", 119))
        ' The case, its visa, its payments and its budget row are all gone from year 119.
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM actMain WHERE acmYear = 119) + (SELECT COUNT(*) FROM actVisa WHERE acmYear = 119) + (SELECT COUNT(*) FROM actPay WHERE acmYear = 119) + (SELECT COUNT(*) FROM bgtBudget WHERE bgtYear = 119)")))
        ' Year 118 keeps only its ordinary payment. The receipt paid ahead moved on with the
        ' carried case and went with it.
        Assert.Equal("1", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) FROM actPay WHERE acmYear = 118 AND acmNo = 17061"))
    End Sub

    <Fact>
    Public Sub TheEarlierCarryOverVersionsCarryTheSameRestOrTheWholeCase()
        ' Without the payment ahead, each case has only the 300 paid, so the rest carried is 700
        ' in every version.
        PutCaseToCarryOver(122, 17063, False)
        PutCaseToCarryOver(124, 17064, False)
        ' 17065 has no payments at all, so the first version can be compared on a case copied
        ' whole.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmPassFlag, acmFinalKind, acmMoney) VALUES (126, 17065, '12617065', 0, 'CASE', 5, '1', '0', 1000)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (126, 17065, 1, 'P17K', 126, 1000)")

        ' The next year's case and its visa both carry 1000 − 300 = 700.
        Dim rest As Integer = BudgetDT.ActNoToNextYearRest("12217063", 122)
        Assert.Equal("700:700", Db.Value("SELECT CAST(CAST(M.acmMoney AS int) AS varchar(9)) + ':' + CAST(CAST(V.acvMoney AS int) AS varchar(9)) FROM actMain M JOIN actVisa V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo WHERE M.acmYear = 123 AND M.acmNo = @p0", rest))
        Dim v1 As Integer = BudgetDT.ActNoToNextYearRestV1("12417064", 124)
        Assert.Equal("700:700", Db.Value("SELECT CAST(CAST(M.acmMoney AS int) AS varchar(9)) + ':' + CAST(CAST(V.acvMoney AS int) AS varchar(9)) FROM actMain M JOIN actVisa V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo WHERE M.acmYear = 125 AND M.acmNo = @p0", v1))
        ' V1 also books the 700 into the next year's budget.
        Assert.Equal(700D, CDec(Db.Value("SELECT bgtMoney FROM bgtBudget WHERE bgtYear = 125 AND acmNo = @p0", v1)))
        ' The first version copies a case with nothing paid as it is.
        Dim whole As Integer = BudgetDT.ActNoToNextYear("12617065", 126)
        ' ActNoToNextYear copies the whole 1000 to both case and visa, marks it budget kind 1 and
        ' points it at year 126.
        Assert.Equal("1:126:1000:1000", Db.Value("SELECT M.acmBgtKind + ':' + CAST(M.acmBgtYear AS varchar(5)) + ':' + CAST(CAST(M.acmMoney AS int) AS varchar(9)) + ':' + CAST(CAST(V.acvMoney AS int) AS varchar(9)) FROM actMain M JOIN actVisa V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo WHERE M.acmYear = 127 AND M.acmNo = @p0", whole))
    End Sub

    <Fact>
    Public Sub CompletesACarriedCaseWithItsLaterLinesItsBudgetAndLastYearsDetails()
        PutCaseToCarryOver(128, 17067)
        ' Visa lines kept for later years: one falls due in 129, one in 131.
        Db.Exec("INSERT INTO actVisaMore (acmYear, acmNo, acvNo, acvBgtYear, acvPlanCode, acvMoney) VALUES (128, 17067, 2, 129, 'P17K', 50), (128, 17067, 3, 131, 'P17K', 60)")
        ' The budget number counter of year 129 starts at 100, so the rows booked below get 101
        ' and 102.
        Db.Exec("INSERT INTO bgtBudget_bgtYear_bgtNo_Inc (bgtYear, bgtNo) VALUES (129, 100)")
        Dim n As Integer = BudgetDT.ActNoToNextYearRestV2("12817067", 128)

        Using cn = Db.Connection()
            cn.Open()
            BudgetDT.ActVisaMoreToNexYear(128, 17067, 129, n, parSqlCn:=cn)
            BudgetDT.UpdateCarrayOverBgtData(129, n, "1", parSqlCn:=cn)
            BudgetDT.UpdateNexYearActData(129, n, parSqlCn:=cn)
        End Using

        ' The line due in 129 has become an ordinary visa line of the carried case.
        Assert.Equal(50D, CDec(Db.Value("SELECT acvMoney FROM actVisa WHERE acmYear = 129 AND acmNo = @p0 AND acvNo = 2", n)))
        ' The line due in 131 stays a kept line of the new case, flagged for a later year.
        Assert.Equal("3:1", Db.Value("SELECT CAST(acvNo AS varchar(5)) + ':' + acvNextYearFlag FROM actVisaMore WHERE acmYear = 129 AND acmNo = @p0", n))
        ' Both lines enter the budget under the numbers reserved after 100.
        Assert.Equal({"101:700", "102:50"}, Rows("SELECT CAST(bgtNo AS varchar(9)) + ':' + CAST(CAST(bgtMoney AS int) AS varchar(9)) FROM bgtBudget WHERE bgtYear = 129 AND CreateUser = N'系統自動(結轉)' ORDER BY bgtNo"))
        ' The counter ends at the last number used, 102.
        Assert.Equal(102, CInt(Db.Value("SELECT bgtNo FROM bgtBudget_bgtYear_bgtNo_Inc WHERE bgtYear = 129")))
        ' What the copy left empty is taken from last year's line.
        Assert.Equal("CK17", Db.Value("SELECT acvCostKind FROM actVisa WHERE acmYear = 129 AND acmNo = @p0 AND acvNo = 1", n))
    End Sub

    <Fact>
    Public Sub EveryCarryOverVersionAlsoTakesTheCaseByItsNumber()
        ' Four cases in four years, one for each version. The next years 131, 133, 135 and 137 do
        ' not overlap.
        PutCaseToCarryOver(130, 17071, False)
        PutCaseToCarryOver(132, 17072, False)
        PutCaseToCarryOver(134, 17073, False)
        PutCaseToCarryOver(136, 17074, False)

        ' "@" and the acmNo name the case instead of its word number.
        Dim carried As Integer() = {BudgetDT.ActNoToNextYearRest_Old("@17071", 130), BudgetDT.ActNoToNextYearRest("@17072", 132),
                                    BudgetDT.ActNoToNextYearRestV1("@17073", 134), BudgetDT.ActNoToNextYearRestV2("@17074", 136)}
        ' Year 131 + 2·i is the next year of case i, and each carries 700 on plan P17K.
        For i As Integer = 0 To 3
            Assert.Equal("700:700:P17K", Db.Value("SELECT CAST(CAST(M.acmMoney AS int) AS varchar(9)) + ':' + CAST(CAST(V.acvMoney AS int) AS varchar(9)) + ':' + V.acvPlanCode FROM actMain M JOIN actVisa V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo WHERE M.acmYear = @p0 AND M.acmNo = @p1 AND V.acvNo = 1", 131 + 2 * i, carried(i)))
        Next
        ' The oldest version also copies the procurement detail line.
        Assert.Equal("電腦", Db.Value("SELECT acdProdName FROM actDtlProd WHERE acmYear = 131 AND acmNo = @p0", carried(0)))
    End Sub

    ''' <summary>
    ''' A passed case of the year with word number year &amp; no whose one visa line of 1000 is split in two level-2 lines
    ''' of 600 and 400; the 400 one is paid.
    ''' </summary>
    Private Shared Sub PutSplitCaseToCarryOver(ByVal year As Integer, ByVal no As Integer)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmPassFlag, acmFinalKind, acmMoney) VALUES (@p0, @p1, @p2, 0, 'CASE', 5, '1', '0', 1000)", year, no, CStr(year) & no)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (@p0, @p1, 1, 'P17K', @p0, 1000)", year, no)
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmPassFlag, acmMoney) VALUES (@p0, @p1, 1, '1', 1000)", year, no)
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvPlanCode, acvOutlayYear, acvMoney) VALUES (@p0, @p1, 1, 1, 1, 'P17K', @p0, 1000)", year, no)
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmPassFlag, acmMoney) VALUES (@p0, @p1, 1, 1, '1', 600), (@p0, @p1, 1, 2, '1', 400)", year, no)
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (@p0, @p1, 1, 1, 1, 1, 1, 'P17K', @p0, 600), (@p0, @p1, 1, 1, 1, 2, 1, 'P17K', @p0, 400)", year, no)
        ' The payment sits on level-1 branch 1.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPassFlag, acpMoney) VALUES (@p0, @p1, 1, @p0, 1, '0', '1', 400)", year, no)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (@p0, @p1, @p0, 1, 1, 1, 1, 2, 1, 1, 'P17K', @p0, 400)", year, no)
    End Sub

    <Fact>
    Public Sub CarriesTheUnpaidLevelTwoLineOfASplitCaseWithItsOwnRest()
        PutSplitCaseToCarryOver(138, 17075)
        PutSplitCaseToCarryOver(140, 17076)

        ' Only the unpaid 600 goes on, at every level: the 400 paid on its sibling is not taken off it.
        Dim sql As String = "SELECT 'V1:' + CAST(CAST(acvMoney AS int) AS varchar(9)) FROM actVisa1 WHERE acmYear = {0} AND acmNo = {1} " &
            "UNION ALL SELECT 'V2:' + CAST(acmNo2 AS varchar(5)) + ':' + CAST(CAST(acvMoney AS int) AS varchar(9)) FROM actVisa2 WHERE acmYear = {0} AND acmNo = {1} " &
            "UNION ALL SELECT 'M2:' + CAST(acmNo2 AS varchar(5)) + ':' + CAST(CAST(acmMoney AS int) AS varchar(9)) FROM actMain2 WHERE acmYear = {0} AND acmNo = {1}"
        Assert.Equal({"V1:600", "V2:1:600", "M2:1:600"}, Rows(String.Format(sql, 139, BudgetDT.ActNoToNextYearRestV1("13817075", 138))))
        ' ActNoToNextYearRest gives the same result on the same kind of case.
        Assert.Equal({"V1:600", "V2:1:600", "M2:1:600"}, Rows(String.Format(sql, 141, BudgetDT.ActNoToNextYearRest("14017076", 140))))

        ' Here the unpaid level-2 line is the second, 100 of it offset by an advance of kind 2: that part goes to a line of its own, of kind set 2 as at the other levels.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmPassFlag, acmFinalKind, acmMoney) VALUES (142, 17077, '14217077', 0, 'CASE', 5, '1', '0', 1000)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (142, 17077, 1, 'P17K', 142, 1000)")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmPassFlag, acmMoney) VALUES (142, 17077, 1, '1', 1000)")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvPlanCode, acvOutlayYear, acvMoney) VALUES (142, 17077, 1, 1, 1, 'P17K', 142, 1000)")
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmPassFlag, acmMoney) VALUES (142, 17077, 1, 1, '1', 400), (142, 17077, 1, 2, '1', 600)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvPlanCode, acvOutlayYear, acvMoney) VALUES (142, 17077, 1, 1, 1, 1, 1, 'P17K', 142, 400), (142, 17077, 1, 1, 1, 2, 1, 'P17K', 142, 600)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPassFlag, acpMoney) VALUES (142, 17077, 1, 142, 1, '0', '1', 400), (142, 17077, 1, 142, 2, '2', '1', -100)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (142, 17077, 142, 1, 1, 1, 1, 1, 1, 1, 'P17K', 142, 400), (142, 17077, 142, 2, 1, 1, 1, 2, 1, 1, 'P17K', 142, -100)")
        ' acvBgtKindSet is shown as '-' when NULL, so a missing kind set would show up in the
        ' comparison.
        Dim v2 As String = "SELECT 'V2:' + CAST(acmNo2 AS varchar(5)) + ':' + CAST(acvNo2 AS varchar(5)) + ':' + CAST(CAST(acvMoney AS int) AS varchar(9)) + ':' + IsNull(acvBgtKindSet, '-') FROM actVisa2 WHERE acmYear = 143 AND acmNo = {0} ORDER BY acvNo2"
        Assert.Equal({"V2:2:1:600:1", "V2:2:2:100:2"}, Rows(String.Format(v2, BudgetDT.ActNoToNextYearRestV1("14217077", 142))))
    End Sub

    ''' <summary>
    ''' Runs a query on its own connection and returns the first column of each row as text, in the
    ''' order the query gives. Callers add ORDER BY where order matters.
    ''' </summary>
    Private Shared Function Rows(ByVal sql As String) As String()
        Dim dt As New DataTable
        Using cn = Db.Connection(), ad As New SqlDataAdapter(sql, cn)
            ' Fill opens the closed connection and closes it again; Using disposes both adapter
            ' and connection.
            ad.Fill(dt)
        End Using
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function
End Class
