Imports DB.DbSum.DAT

<Collection("Database")>
Public Class BudgetDTTests
    <Fact>
    Public Sub LooksUpTheAgentsStaffDataWithCardAndGrade()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, payCode, usrName, usrAgentUsrNo) VALUES (17001, 'E17001', N'王小明', NULL), (17002, 'E17002', N'李小華', 17001)")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名, 身份證號, 入職日期) VALUES ('E17001', N'王小明', 'A170000001', '2020-01-01'), ('E17002', N'李小華', 'A170000002', '2021-01-01')")
        Db.Exec("INSERT INTO BWKM (BWENO, BWDPT, BWNUM, BWAQN, BWSDT) VALUES ('E17001', 'D17A', 'W17A', 'R17A', '2023/01/01'), ('E17002', 'D17A', 'W17B', 'R17A', '2024/01/01')")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 建立日期, 隊別代碼) VALUES ('D17A', N'主計室', '2010-01-01', 'T17A')")
        Db.Exec("INSERT INTO 工作站名稱 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17A', 'W17A', N'第一科', '2010-01-01'), ('D17A', 'W17B', N'第二科', '2010-01-01')")
        Db.Exec("INSERT INTO 職別名稱 (職別代碼, 職別名稱, 建立日期) VALUES ('R17A', N'科員', '2010-01-01')")
        ' The card number comes from the personnel database, else from the person's last case; the grade from the salary database.
        Db.Exec("INSERT INTO CPA.dbo.CPAPE05M (PEIDNO, PECARD) VALUES ('A170000001', 'M1701')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUserNo, acmWorkMapNo, acmMarkDate) VALUES (113, 17001, 'E17002', 'M1799', '2024-02-01')")
        Db.Exec("INSERT INTO Salary.dbo.ZEmpCd (EmpCd, classno, hireno) VALUES ('E17001', 'P0921', '11'), ('E17002', 'P1611', '41')")
        Db.Exec("INSERT INTO Salary.dbo.VZClass (classno, classname) VALUES ('P0921', N'薦任'), ('P1611', N'委任')")

        Dim dt As DataTable = BaseCodeDT.GetAgentInfoDT("E17001")

        Assert.Equal({"E17002", "E17001"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("員工代碼"))).ToArray())
        Dim own As DataRow = dt.Rows(1)
        Assert.Equal({"主計室", "第一科", "科員", "T17A", "M1701", "2", "P0921", "薦任"},
                     {own("部門名稱"), own("工作站名稱"), own("職別名稱"), own("隊別代碼"), own("指形編號"), own("職等種類"), own("職等代碼"), own("職等名稱")})
        Assert.Equal(17001, CInt(own("登入編號")))
        Dim agent As DataRow = dt.Rows(0)
        Assert.Equal({"第二科", "M1799", "0", "委任"}, {agent("工作站名稱"), agent("指形編號"), agent("職等種類"), agent("職等名稱")})

        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptCreateDate) VALUES ('D17A', N'舊主計室', '2000-01-01'), ('D17A', N'主計室', '2010-01-01')")
        Db.Exec("INSERT INTO 工作站代碼 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17A', 'W17A', N'第一科', '2010-01-01')")
        Assert.Equal("主計室", BaseCodeDT.GetDepName("D17A"))
        Assert.Equal("第一科", BaseCodeDT.GetSubDepName("D17A:W17A"))
    End Sub

    <Fact>
    Public Sub SumsTheBudgetTheVisasAndThePaymentsOfAPlan()
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, PassFlag, bgtKind, bgtPlanCode, bgtOutlayCode, bgtOutlayYear, bgtMoney) VALUES " &
                "(113, 17001, '1', '0', 'P17X', 'O17X', 113, 10000), (113, 17002, '1', '1', 'P17X', 'O17X', 113, 500), (113, 17003, NULL, '0', 'P17X', 'O17X', 113, 700)")
        ' 17011 was carried over (budget kind 1) with 300 paid last year; 17012 is passed with 1000 paid at its passed amount and -100 adjusted; 17013 is not passed.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtKind, acmPassFlag) VALUES (113, 17011, 'W17011', '1', '1'), (113, 17012, 'W17012', '0', '1'), (113, 17013, 'W17013', '0', NULL)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvMoney) VALUES " &
                "(113, 17011, 1, 'P17X', 'O17X', 113, 2000), (113, 17012, 1, 'P17X', 'O17X', 113, 5000), (113, 17013, 1, 'P17X', 'O17X', 113, 400)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag) VALUES (113, 17011, 112, 1, '1'), (113, 17012, 113, 1, '1')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvMoney, acvPassMoney, acvAdjustMoney) VALUES " &
                "(113, 17011, 112, 1, 1, 0, 0, 0, 0, 1, 'P17X', 113, 300, NULL, NULL), (113, 17012, 113, 1, 1, 0, 0, 0, 0, 1, 'P17X', 113, 1200, 1000, -100)")

        ' The passed budget of the plan plus what is left of the carried-over case.
        Assert.Equal(11700.0, BudgetVal.GetBudgetVal(2, 113, PlanCode:="P17X"))
        ' Passed visas net of passed adjustments and of last year's payments: 2000 - 300 and 5000 + 100.
        Assert.Equal(6800.0, BudgetVal.GetActVisaVal(2, WorkYear:=113, PlanCode:="P17X"))
        Assert.Equal(400.0, BudgetVal.GetActVisaVal(1, WorkYear:=113, PlanCode:="P17X"))
        Assert.Equal(1000.0, BudgetVal.GetActPayVisaVal(2, WorkYear:=113, PlanCode:="P17X"))
    End Sub

    <Fact>
    Public Sub ListsWhatIsLeftToPayOfAVisaAndOfATrip()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmPassFlag) VALUES (113, 17021, 'W17021', 0, 'CASE', '1'), (113, 17022, 'W17022', 0, 'TRAVEL', '1')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17021, 1, 1000), (113, 17021, 2, 500)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag) VALUES (113, 17021, 113, 1, '1')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney) VALUES " &
                "(113, 17021, 113, 1, 1, 0, 0, 0, 0, 1, 1000, NULL), (113, 17021, 113, 1, 2, 0, 0, 0, 0, 1, 200, -50)")
        Db.Exec("INSERT INTO actDtlTrl (acmYear, acmNo, acdNo, acdTrlDate, acdTrlAddrS) VALUES (113, 17022, 1, '2024-03-04', N'臺北'), (113, 17022, 2, '2024-03-05', N'臺中')")
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acmNo, acpPayYear, acpPayNo) VALUES (113, 17022, 17022, 1, 17022, 113, 1)")

        Dim visa As DataTable = BudgetDT.GetActVisaDT(1, "W17021", 113)
        Assert.Equal(1, visa.Rows.Count)
        Assert.Equal({2D, 150D, 350D}, {CDec(visa.Rows(0)("acvNo")), CDec(visa.Rows(0)("PayVal")), CDec(visa.Rows(0)("RestVal"))})
        Dim trip As DataTable = BudgetDT.GetActTrlDT(1, "W17022", 113)
        Assert.Equal(1, trip.Rows.Count)
        Assert.Equal("臺中", trip.Rows(0)("acdTrlAddrS"))
        ' Travel days left unpaid, or for a case without travel days its visa lines left unpaid.
        Assert.Equal(1, BudgetDT.GetNoPayCnt("W17022", 113))
        Assert.Equal(1, BudgetDT.GetNoPayCnt("W17021", 113))
    End Sub

    <Fact>
    Public Sub MarksACaseFinalOnceItIsPaidAndOpensItAgain()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmFinalKind) VALUES (113, 17025, 'W17025', 0, '0')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17025, 1, 300)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo) VALUES (113, 17025, 113, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES (113, 17025, 113, 1, 1, 0, 0, 0, 0, 1, 300)")

        Assert.True(BudgetDT.SetPayOk("W17025", 113))
        Assert.Equal("1", Db.Value("SELECT acmFinalKind FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
        Assert.Equal(Today, CDate(Db.Value("SELECT acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 17025")))

        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 17025, 2, 200)")
        Assert.False(BudgetDT.SetPayOk("W17025", 113))
        Assert.Equal("0", Db.Value("SELECT acmFinalKind FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
        Assert.Equal(DBNull.Value, Db.Value("SELECT acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 17025"))
    End Sub

    <Fact>
    Public Sub GivesANewCaseTheOpenWordNumberOfItsUserOrAFreshOne()
        ' Year 117 holds only this test's cases, so the fresh number follows 11700005.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmWorkUserNo, acmKidNum, acmMonth, acmMarkDate, acmFinalKind) VALUES " &
                "(117, 17031, '11700005', 0, 'U17', 'CASE', 3, '2028-03-01', '0')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUserNo, acmKidNum, acmMonth) VALUES (117, 17032, 'U17', 'CASE', 3), (117, 17033, NULL, NULL, 3)")

        Dim wordNum As String = Nothing, subNo As Integer = -1
        Assert.Equal(1, BudgetDT.ChkWordNum(wordNum, subNo, "U17", "CASE", 3, Nothing, "117/03/31", 117, 17032))
        Assert.Equal({"11700005", "1"}, {wordNum, CStr(subNo)})
        Assert.Equal("11700005:1", Db.Value("SELECT acmWordNum + ':' + CAST(acmWordNumSubNo AS varchar(5)) FROM actMain WHERE acmYear = 117 AND acmNo = 17032"))

        wordNum = Nothing : subNo = -1
        BudgetDT.ChkWordNum(wordNum, subNo, Nothing, Nothing, 3, Nothing, Nothing, 117, 17033)
        Assert.Equal({"11700006", "0"}, {wordNum, CStr(subNo)})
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
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth) VALUES (113, 17042, 113, 1, 5)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 17041, 1, 'P17X', 113, 'O17X', 100)")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱) VALUES ('D17B', N'會計室')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('U17B', N'陳大文')")

        Dim cashier As DataTable = BudgetDT.GetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        Assert.Equal({17041}, cashier.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())
        Assert.Equal("D17B", cashier.Rows(0)("acmBgtUnitNo"))
        Dim accounting As DataTable = BudgetDT.GetKindAutoActMainDT(BudgetDT.WorkKindType.會計作業, "U17B", WorkYear:=113)
        Assert.Equal({17044, 17043, 17042, 17041}, accounting.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())

        Dim visa As DataTable = BudgetDT.VisaGetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        Assert.Equal({"P17X,113,O17X", "會計室", "陳大文"}, {visa.Rows(0)("Code"), visa.Rows(0)("DepName"), visa.Rows(0)("StaffName")})
        ' Not passed and never paid: status 2 of its own month.
        Dim pay As DataTable = BudgetDT.PayGetKindAutoActMainDT(BudgetDT.WorkKindType.出納, "U17B", WorkYear:=113)
        Assert.Equal({"", "2,4"}, {pay.Rows(0)("Code"), pay.Rows(0)("Pay")})
    End Sub

    <Fact>
    Public Sub DescribesACaseAndItsPaymentsByWordNumber()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWordNumSubNo, acmKidNum, acmMonth, acmWorkUnitNo, acmWorkUserNo, acmPassFlag, acmFinalKind) VALUES " &
                "(113, 17045, 'W17045', 0, 'CASE', 4, 'D17C', 'U17C', '0', '1')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind, acpPayMonth, acpMarkUnitNo, acpMarkUserNo, acpPassFlag) VALUES (113, 17045, 113, 1, '0', 5, 'D17C', 'U17C', '1')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D17C', N'人事室')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('U17C', N'林小美')")

        Assert.Equal(" 動支編號:W17045-0 種類:一般動支單 年度:113 月份:4 單位:人事室 人員:林小美 日期: [已結案]" &
                     "\n 報支號:1 種類:報支 年度:113 月份:5 單位:人事室 人員:林小美 日期: [ 已核支]", BudgetDT.FindWordNum("W17045"))
        Assert.Equal("找不到該動支資料!!", BudgetDT.FindWordNum("W17099"))
    End Sub

    <Fact>
    Public Sub PicksPlanAndOutlayCodesOfAYearAndOfAUnitsMapping()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('117', 'P17', 1, N'一般行政'), ('117', 'P1701', 2, N'行政管理')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('117', 'O17', 1, N'業務費'), ('117', 'O1701', 2, N'辦公費')")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) VALUES ('117', 'D17A', '', 'O1701')")
        WebContext.Open()

        Dim plans As DataTable = codPlanOutlayDT.GetPlanCodeDT(oulYear:=117)
        Assert.Equal({"117:P1701", "P1701 行政管理"}, {plans.Rows(0)("Code"), plans.Rows(0)("Name")})
        Assert.Equal(1, plans.Rows.Count)
        Dim outlays As DataTable = codPlanOutlayDT.GetOutlayCodeDT(oulYear:=117)
        Assert.Equal({"業務費", "業務費－辦公費"}, outlays.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("辦公費", codPlanOutlayDT.GetOutlayName("O1701", 117))
        Assert.Equal("行政管理", codPlanOutlayDT.GetPlanName("P1701", 117))

        Assert.Equal({"117:P1701"}, codPlanOutlayDT.GetAccPlanCodeDT("D17A", oulYear:=117).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
        Assert.Equal({"117:O1701"}, codPlanOutlayDT.GetAccOutlayCodeDT("D17A", oulYear:=117, GetFlag:=1).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
        ' A unit without a mapping gets nothing in a year that has mappings, and the base codes where the session says there are none.
        Assert.Equal(0, codPlanOutlayDT.GetAccOutlayCodeDT("D17Z", oulYear:=117, GetFlag:=1).Rows.Count)
        Assert.Equal(117, CInt(Web.HttpContext.Current.Session("_actAccCodeFlag")))
        WebContext.Open(New Dictionary(Of String, Object) From {{"_actAccCodeFlag", 0}})
        Assert.Equal({"117:O1701"}, codPlanOutlayDT.GetAccOutlayCodeDT("D17Z", oulYear:=117, GetFlag:=1).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
    End Sub
End Class
