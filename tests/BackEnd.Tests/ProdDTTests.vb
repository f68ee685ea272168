Imports DB.Prod.DAT

''' <summary>
''' Tests in the "Database" collection run one after another, not in parallel with each other. Each
''' test uses its own case number from 15001 to 15009, so its rows are kept apart from the other
''' tests' rows.
''' </summary>
<Collection("Database")>
Public Class ProdDTTests
    <Fact>
    Public Sub ReadsTheProcurementHeaderOfACase()
        ' Case 15001 has two header rows: acmNo1 0 for the whole case and acmNo1 1 for a sub case.
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmProdFactory, acmProdMoney) VALUES (113, 15001, 0, N'總案廠商', 900), (113, 15001, 1, N'分案廠商', 450)")

        ' With acmNo1 ordered descending, the sub case row comes back before the whole-case row.
        Dim both As DataTable = ProdDT.GetActMainProdDT(113, 15001, parOrderTxt:=" acmNo1 Desc ")
        Assert.Equal({"分案廠商", "總案廠商"}, both.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acmProdFactory"))).ToArray())
        ' The third argument selects sub case 1, so only its row, with 450, is returned.
        Dim one As DataTable = ProdDT.GetActMainProdDT(113, 15001, 1)
        Assert.Equal(1, one.Rows.Count)
        Assert.Equal(450D, CDec(one.Rows(0)("acmProdMoney")))
    End Sub

    <Fact>
    Public Sub ReadsTheProcurementLinesWithTheirHeaderAndCause()
        Db.Exec("INSERT INTO codProdCause (prcCode, prcName) VALUES ('P15A', N'獨家製造')")
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmProdFactory, acmProdMoney, acmProdChkDate) VALUES (113, 15002, 0, N'甲廠商', 1200, '2024-03-04')")
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acdNo, acdProdName, acdProdQry, acdProdPrice, acdMoney, acdProdCause) VALUES " &
                "(113, 15002, 0, 1, N'印表機', '2', 500, 1000, 'P15A'), (113, 15002, 0, 2, N'碳粉', '4', 50, 200, NULL)")

        Dim dt As DataTable = ProdDT.GetActDtlProdDT(113, 15002, 0, parOrderTxt:=" DP.acdNo ")
        Assert.Equal(2, dt.Rows.Count)
        ' Each line carries its cause name from codProdCause and its header's factory from
        ' actMainProd.
        Assert.Equal({"印表機", "獨家製造", "甲廠商"}, {dt.Rows(0)("acdProdName"), dt.Rows(0)("acdProdCauseName"), dt.Rows(0)("acmProdFactory")})
        Assert.Equal(1000D, CDec(dt.Rows(0)("acdMoney")))
        ' The header's check date also comes back on the second line.
        Assert.Equal(New Date(2024, 3, 4), CDate(dt.Rows(1)("acmProdChkDate")))
        ' A line with no cause is still returned, with its cause name as DBNull.
        Assert.Equal(DBNull.Value, dt.Rows(1)("acdProdCauseName"))
    End Sub

    ''' <summary>Code rows of this part's tests: plan, outlay, source, account kind, business, departments and cost kind.</summary>
    Private Shared Sub PutCodes()
        ' Several tests call this method, so it returns as soon as PL15 is present, and the code
        ' rows are inserted only once.
        If CInt(Db.Value("SELECT COUNT(*) FROM codPlanCode WHERE plnPlanCode = 'PL15'")) > 0 Then Return
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'PL15', N'資訊計畫')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'OC15', N'設備費')")
        Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('BS15', N'公務預算')")
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('AK15', N'資本門')")
        Db.Exec("INSERT INTO codBizName (BizCode, codCodeVer, bizName) VALUES ('BZ15', '113', N'一般行政')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D15B', N'主計室'), ('D15W', N'資訊室'), ('D15X', N'秘書室')")
        Db.Exec("INSERT INTO codCostKind (cskCode, cskName) VALUES ('CK15', N'直接成本')")
    End Sub

    <Fact>
    Public Sub ListsTheVisaLinesOfACaseWithWhatIsLeftAndThisPayment()
        PutCodes()
        ' Passed case 15003 has month 3, work unit D15W and budget unit D15B. Its 1400 equals its
        ' two visa lines, 1000 and 400.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmWordNum, acmPassFlag, acmWorkUnitNo, acmBgtUnitNo, acmMoney) VALUES (113, 15003, 3, '11315003', '1', 'D15W', 'D15B', 1400)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney, acvBgtDepCode, acvCostKind) VALUES " &
                "(113, 15003, 1, 'PL15', 113, 'OC15', 'BS15', 'AK15', 'BZ15', 1000, 'D15B', 'CK15'), (113, 15003, 2, NULL, NULL, NULL, NULL, NULL, NULL, 400, NULL, NULL)")
        ' Payment 1 takes 300 less an adjustment of 50 from line 1; payment 2 takes another 200.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney) VALUES " &
                "(113, 15003, 113, 1, 1, 0, 0, 0, 0, 1, 300, -50), (113, 15003, 113, 2, 1, 0, 0, 0, 0, 1, 200, NULL)")

        ' Payment 1 is the one counted as this time. Any other payment on the same line only
        ' lowers what is left.
        Dim dt As DataTable = ProdDT.GetAllActVisaDT(113, 15003, parAcpPayYear:=113, parAcpPayNo:=1, parAcmPassFlag:=1, parOrderTxt:=" acvNo ")

        Assert.Equal(2, dt.Rows.Count)
        Dim first As DataRow = dt.Rows(0)
        ' What is left is 1000 - (300 - 50) - 200 = 550.
        Assert.Equal(550D, CDec(first("VisaMoneyLeft")))
        ' This time is payment 1 only: 300 + (-50) = 250.
        Assert.Equal(250D, CDec(first("TotalPayThisTime")))
        ' The names come from the code rows PutCodes inserts. D15B gives both budget department
        ' names, and D15W gives the work department name.
        Assert.Equal({"資訊計畫", "PL15", "設備費", "公務預算", "資本門", "一般行政", "主計室", "資訊室", "主計室", "直接成本", "D15B"},
                     {first("PlanName"), first("plnAliasNo"), first("OulName"), first("orgName"), first("accKindName"), first("bizName"),
                      first("BgtDepName"), first("WorkDepName"), first("acvBgtDepName"), first("CostKindName"), first("acmBgtUnitNo")})
        Assert.Equal(3, CInt(dt.Rows(1)("acvBgtMonth")))
        Assert.Equal(400D, CDec(dt.Rows(1)("VisaMoneyLeft")))
        Assert.Equal(0D, CDec(dt.Rows(1)("TotalPayThisTime")))

        ' A case that is not passed is left out when passed cases are asked for.
        Assert.Equal(0, ProdDT.GetAllActVisaDT(113, 15003, parAcmPassFlag:=0, parOrderTxt:=" acvNo ").Rows.Count)
    End Sub

    <Fact>
    Public Sub TheWorkUnitOfAStageOneCaseIsTheAssignedOne()
        PutCodes()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo) VALUES (113, 15007, '11315007', 'D15W')")
        Db.Exec("INSERT INTO actMainAss (acmYear, acmNo, assWorkUnitNo, assMoney) VALUES (113, 15007, 'D15X', 700)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 15007, 1, 700)")

        ' Filtering by the assigned unit D15X finds the line, and its work department name comes
        ' from D15X.
        Dim dt As DataTable = ProdDT.GetAllActVisaDT(113, 15007, parWorkUnitNo:="D15X", parOrderTxt:=" acvNo ")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("秘書室", dt.Rows(0)("WorkDepName"))
        ' The case's own unit D15W no longer finds the line.
        Assert.Equal(0, ProdDT.GetAllActVisaDT(113, 15007, parWorkUnitNo:="D15W", parOrderTxt:=" acvNo ").Rows.Count)
    End Sub

    <Fact>
    Public Sub LaterStagesListTheSubCaseVisaLines()
        PutCodes()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo) VALUES (113, 15008, '11315008', 'D15W')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvMoney) VALUES (113, 15008, 1, NULL, 113, 1000)")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmWorkUnitNo) VALUES (113, 15008, 1, 'D15X'), (113, 15008, 2, 'D15X')")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvPlanCode, acvOutlayYear, acvMoney) VALUES " &
                "(113, 15008, 1, 1, 1, 'PL15', 113, 600), (113, 15008, 1, 2, 1, NULL, 113, 300)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES " &
                "(113, 15008, 113, 5, 1, 1, 1, 0, 0, 1, 100)")

        ' Only sub case 1's line comes back; sub case 2's 300 line is excluded.
        Dim dt As DataTable = ProdDT.GetAllActVisaDT(113, 15008, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNo:=5, parVisaStageFlag:="3")
        Assert.Equal(1, dt.Rows.Count)
        Dim row As DataRow = dt.Rows(0)
        Assert.Equal({1, 1}, {CInt(row("acmNo1")), CInt(row("acvNo1"))})
        ' The plan name comes from the sub line's PL15, because the case line's plan is NULL.
        Assert.Equal("資訊計畫", row("PlanName"))
        ' What is left is 600 - 100 = 500, where the 100 is payment 5's row for acmNo1 1 and
        ' acvNo1 1.
        Assert.Equal(500D, CDec(row("VisaMoneyLeft")))
        Assert.Equal(100D, CDec(row("TotalPayThisTime")))
        ' The work department comes from actMain1's D15X for sub case 1, not from the case's D15W.
        Assert.Equal("秘書室", row("WorkDepName"))
    End Sub

    <Fact>
    Public Sub ListsTheVisaLinesAttachedToAPayment()
        PutCodes()
        ' Both payment headers set budget unit D15B, and the visa rows give no budget department
        ' of their own.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpBgtUnitNo) VALUES (113, 15004, 113, 1, NULL, 'D15B'), (113, 15004, 113, 2, NULL, 'D15B')")
        ' Two lines of the case itself, one of case 15094 booked to it, and one on payment 2.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBizCode, acvMoney) VALUES " &
                "(113, 15004, 113, 1, 1, 0, 0, 0, 0, 1, NULL, 'PL15', 113, 'OC15', 'BZ15', 120), " &
                "(113, 15004, 113, 1, 2, 0, 0, 0, 0, 1, NULL, NULL, NULL, NULL, NULL, 80), " &
                "(113, 15094, 113, 1, 1, 0, 0, 0, 0, 1, 15004, NULL, NULL, NULL, NULL, 30), " &
                "(113, 15004, 113, 2, 1, 0, 0, 0, 0, 1, NULL, NULL, NULL, NULL, NULL, 999)")

        ' Payment 113/1 of case 15004 also takes case 15094's row, because its acmNoPrv is 15004.
        ' Payment 2's 999 row is left out.
        Dim dt As DataTable = ProdDT.GetAllPayVisaDT(113, 15004, parAcmNo1:=0, parAcpPayYear:=113, parAcpPayNo:=1)
        ' The rows are sorted here, so the check does not depend on the order the query returns
        ' them in.
        Dim rows = dt.Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("acmNo"))).ThenBy(Function(r) CInt(r("acvNo"))).ToArray()
        Assert.Equal({120D, 80D, 30D}, rows.Select(Function(r) CDec(r("acvMoney"))).ToArray())
        ' BgtDepName 主計室 comes through the payment header's D15B.
        Assert.Equal({"資訊計畫", "設備費", "一般行政", "主計室"}, {rows(0)("PlanName"), rows(0)("OulName"), rows(0)("bizName"), rows(0)("BgtDepName")})
        Assert.Equal(15004, CInt(rows(2)("acmNoPrv")))
    End Sub

    <Fact>
    Public Sub BuildsThePaymentProcurementLinesFromTheCaseLines()
        Db.Exec("INSERT INTO codProdCause (prcCode, prcName) VALUES ('P15B', N'緊急採購')")
        ' The case header and all three case lines belong to case 15005, sub case 0.
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmNo2, acmProdFactory, acmProdMoney) VALUES (113, 15005, 0, 0, N'乙廠商', 1500)")
        Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acmNo2, acdNo, acdProdName, acdMoney, acdProdCause) VALUES " &
                "(113, 15005, 0, 0, 1, N'桌子', 600, 'P15B'), (113, 15005, 0, 0, 2, N'椅子', 400, NULL), (113, 15005, 0, 0, 3, N'櫃子', 500, NULL)")
        ' Line 1 is on payment 1 with a smaller amount, line 2 on payment 2; line 3 is on no payment yet.
        Db.Exec("INSERT INTO actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acmProdFactory, acmProdMoney) VALUES (113, 15005, 0, 113, 1, 0, N'乙廠商分批', 550)")
        Db.Exec("INSERT INTO actPayDtlProd (acmYear, acmNo, acmNo1, acdNo, acpPayYear, acpPayNo, acpPayNo1, acdProdName, acdMoney) VALUES " &
                "(113, 15005, 0, 1, 113, 1, 0, N'桌子', 550), (113, 15005, 0, 2, 113, 2, 0, N'椅子', 400)")

        ' Editing payment 1: its own lines and the lines no payment has taken.
        Dim edit As DataTable = ProdDT.GetActPayDtlProdFrmVisaDT(113, 15005, 113, 1, parAcmNo1:=0, parStatus:="edit", parOrderTxt:=" 4 ")
        Assert.Equal({1, 3}, edit.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acdNo"))).ToArray())
        Assert.Equal({550D, 500D}, edit.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("acdMoney"))).ToArray())
        Assert.Equal({1, 0}, edit.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpPayNo"))).ToArray())
        ' The saved line takes its factory from payment 1's actPayProd header, and the untaken
        ' line takes it from the case header.
        Assert.Equal({"乙廠商分批", "乙廠商"}, edit.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acmProdFactory"))).ToArray())
        Assert.Equal("緊急採購", edit.Rows(0)("acdProdCauseName"))

        ' Without a status only the lines saved on payment 1 come back.
        Dim saved As DataTable = ProdDT.GetActPayDtlProdFrmVisaDT(113, 15005, 113, 1, parAcmNo1:=0)
        Assert.Equal(1, saved.Rows.Count)
        ' The header amount 550 comes from actPayProd.
        Assert.Equal(550D, CDec(saved.Rows(0)("acmProdMoney")))
    End Sub

    <Fact>
    Public Sub ReadsTheSavedProcurementOfAPayment()
        Db.Exec("INSERT INTO codProdCause (prcCode, prcName) VALUES ('P15C', N'共同供應契約')")
        ' Payment 1 of case 15006 is saved in two batches, acpPayNo1 0 and 1, each with its own
        ' header and line.
        Db.Exec("INSERT INTO actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acmProdFactory, acmProdMoney) VALUES " &
                "(113, 15006, 0, 113, 1, 0, N'丙廠商', 800), (113, 15006, 0, 113, 1, 1, N'丙廠商二批', 200)")
        Db.Exec("INSERT INTO actPayDtlProd (acmYear, acmNo, acmNo1, acdNo, acpPayYear, acpPayNo, acpPayNo1, acdProdName, acdProdQry, acdProdPrice, acdMoney, acdProdCause) VALUES " &
                "(113, 15006, 0, 1, 113, 1, 0, N'電腦', '2', 400, 800, 'P15C'), (113, 15006, 0, 1, 113, 1, 1, N'電腦', '1', 200, 200, NULL)")

        ' The fifth argument picks batch 1, so one line of 200 comes back with that batch's
        ' factory.
        Dim lines As DataTable = ProdDT.GetActPayDtlProdDT(113, 15006, 113, 1, 1)
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal({"電腦", "丙廠商二批"}, {lines.Rows(0)("acdProdName"), lines.Rows(0)("acmProdFactory")})
        Assert.Equal(200D, CDec(lines.Rows(0)("acdMoney")))
        ' Without a batch, both batches' lines come back, and the first row is batch 0 with cause
        ' P15C.
        Dim first As DataRow = ProdDT.GetActPayDtlProdDT(113, 15006, 113, 1).Rows(0)
        Assert.Equal({"共同供應契約", "丙廠商"}, {first("acdProdCauseName"), first("acmProdFactory")})

        ' The select text replaces the column list, so only two columns come back. Ordering by
        ' batch gives 800 and then 200.
        Dim heads As DataTable = ProdDT.GetActPayProdDT(113, 15006, 113, 1, parSelectTxt:="Select acpPayNo1, acmProdMoney ", parOrderTxt:=" acpPayNo1 ")
        Assert.Equal({"acpPayNo1", "acmProdMoney"}, heads.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({800D, 200D}, heads.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("acmProdMoney"))).ToArray())
        ' The batch argument gives batch 1's header only.
        Assert.Equal("丙廠商二批", ProdDT.GetActPayProdDT(113, 15006, 113, 1, 1).Rows(0)("acmProdFactory"))
    End Sub

    <Fact>
    Public Sub ReadsThePaymentInformationOfAPayment()
        ' There are four rows: sub case 1 of payment 1 has numbers 2 and 1, sub case 2 of payment
        ' 1 has number 1, and sub case 1 of payment 2 has number 1.
        Db.Exec("INSERT INTO actPayInfor (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpInforNo, acpInforFlag, acpInforData) VALUES " &
                "(113, 15009, 1, 113, 1, 2, '1', NULL), (113, 15009, 1, 113, 1, 1, '0', N'臺北市'), (113, 15009, 2, 113, 1, 1, '1', N'新竹縣'), (113, 15009, 1, 113, 2, 1, '1', NULL)")

        ' Sub case 1 of payment 1 returns its two rows sorted by number, 1 first, although number
        ' 2 was inserted first.
        Dim dt As DataTable = payInforDT.GetActPayInforDT(113, 15009, 113, 1, 1, Nothing)
        Assert.Equal({1, 2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpInforNo"))).ToArray())
        Assert.Equal({"0", "1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acpInforFlag"))).ToArray())
        Assert.Equal("臺北市", dt.Rows(0)("acpInforData"))
        ' Without a sub case, all three rows of payment 1 come back, across sub cases 1 and 2,
        ' while payment 2's row stays out.
        Assert.Equal(3, payInforDT.GetActPayInforDT(113, 15009, 113, 1).Rows.Count)
    End Sub
End Class
