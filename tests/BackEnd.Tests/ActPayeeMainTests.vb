Imports DB.ActPayee.DAT
Imports DB.ActPayee.DAT.DAL

''' <summary>
''' Part 051 (payee batches: header, lines, payee kinds, import from a travel batch, batch numbers,
''' approval, editing work tables, payment notices). Batches 51001 to 51099; a year of its own for each
''' test (151 to 157) where a job reads a whole year; payee kinds 15A, 51A to 51D, 5109 and 51010; cash batches 5101 to 5199.
''' </summary>
<Collection("Database")>
Public Class ActPayeeMainTests
    ''' <summary>
    ''' Base name of the work tables; the reads below use it with the suffixes Select and UnSelect.
    ''' </summary>
    Private Const WorkTable As String = "ZTempActPayeeDtl"

    <Fact>
    Public Sub BatchHeaderInsertReadUpdateDelete()
        ' Arguments in order: year 151, batch 51001, batch number "151001", kind "1", start and
        ' end dates as slash strings, line count 2, amount 1500, transfer amount 1480, then the
        ' memo; the creating user is passed by name.
        Assert.Equal("Y", ActPayeeMain.InsertData(151, 51001, "151001", "1", "2024/03/01", "2024/03/31", 2, 1500, 1480, "三月差旅", parAceCreateUser:="王小明"))

        Dim dt As DataTable = ActPayeeMain.GetSelectDT(151, 51001)
        Assert.Equal("actPayeeMain", dt.TableName)
        Dim r As DataRow = dt.Rows(0)
        Assert.Equal({"151001", "1", "三月差旅", "王小明"}, {r("aceWordNum"), r("aceKind"), r("aceMemo"), r("aceCreateUser")})
        ' The dates were passed as text and are compared after CDate, so they must convert to the
        ' same calendar days.
        Assert.Equal({New Date(2024, 3, 1), New Date(2024, 3, 31)}, {CDate(r("aceSDate")), CDate(r("aceEDate"))})
        Assert.Equal({2D, 1500D, 1480D}, {CDec(r("aceDataCnt")), CDec(r("aceMoney")), CDec(r("aceTransferMoney"))})
        ' The next batch number is the highest aceNo of year 151 plus one: only 51001 exists, so
        ' "51002".
        Assert.Equal("51002", ActPayeeMain.GetMaxPKCode(151))

        ' The Old key names the row, so the update may give the batch a new number.
        Assert.Equal("Y", ActPayeeMain.UpdateData(151, 51003, "151001", "1", "2024/03/01", "2024/03/31", 3, 1800, 1780, "改列三筆", parOldAceNo:=51001))
        Assert.Equal(0, ActPayeeMain.GetPrimaryKeyDataDT(151, 51001).Rows.Count)
        r = ActPayeeMain.GetSelectDT(151, 51003).Rows(0)
        Assert.Equal("改列三筆", r("aceMemo"))
        Assert.Equal(1800D, CDec(r("aceMoney")))
        ' After the renumbering the highest number is 51003, so the next is "51004"; the gap at
        ' 51002 is not reused.
        Assert.Equal("51004", ActPayeeMain.GetMaxPKCode(151))

        ' A table of string columns with the Old key columns saves rows through the automatic writer.
        Dim edit As DataTable = ActPayeeMain.GetEmptyDTByStringType()
        edit.Rows.Add(edit.NewRow())
        edit.Rows(0)("aceYear") = "151" : edit.Rows(0)("aceNo") = "51005" : edit.Rows(0)("aceWordNum") = "151002" : edit.Rows(0)("aceMemo") = "整批存檔"
        Dim ds As New DataSet
        ds.Tables.Add(edit)
        ActPayeeMain.AutoUpdateDataToDBSrv(ds, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)
        Assert.Equal("整批存檔", ActPayeeMain.GetSelectDT(151, 51005).Rows(0)("aceMemo"))

        ' DeleteData takes two further arguments after the key; here the call with them and the
        ' call without them both return "Y".
        Assert.Equal("Y", ActPayeeMain.DeleteData(151, 51003, "李小華", "2024/04/02"))
        Assert.Equal("Y", ActPayeeMain.DeleteData(151, 51005))
        ' A read by year alone proves that 51003 and 51005 are both gone, which leaves year 151
        ' empty.
        Assert.Equal(0, ActPayeeMain.GetSelectDT(151).Rows.Count)
    End Sub

    <Fact>
    Public Sub PayeeLineInsertReadUpdateDelete()
        ' Reference names for the plan and outlay codes the line will carry; the line read
        ' resolves the codes to these names.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'Z51P01', N'一般行政五一')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'Z51O01', N'國內旅費五一')")
        ' Amounts in order: 1200 paid, 1190 transferred and a fee of 10, read back as acnMoney,
        ' acnTransferMoney and acnPayFeeMoney.
        Assert.Equal("Y", ActPayeeDtl.InsertData(151, 51006, 1, "王小明", "0123456789", "臺灣銀行", "004", "0040", "王小明", 1200, 1190, "Y", 10,
                                                 parAcnEmpCode:="E51001", parAcnEmpName:="王小明", parAcvPlanCode:="Z51P01", parAcvOutlayCode:="Z51O01", parAcvOutlayYear:=113))

        Dim dt As DataTable = ActPayeeDtl.GetSelectDT(151, 51006)
        Assert.Equal("actPayeeDtl", dt.TableName)
        Dim r As DataRow = dt.Rows(0)
        Assert.Equal({"0123456789", "臺灣銀行", "0040", "E51001", "一般行政五一", "國內旅費五一"},
                     {r("acnDepositorNo"), r("acnBankName"), r("acnBranchCode"), r("acnEmpCode"), r("acvPlanName"), r("acvOutlayName")})
        Assert.Equal({1200D, 1190D, 10D}, {CDec(r("acnMoney")), CDec(r("acnTransferMoney")), CDec(r("acnPayFeeMoney"))})
        ' The next line number within the batch is the highest acdNo plus one: "2".
        Assert.Equal("2", ActPayeeDtl.GetMaxPKCode(151, 51006))

        ' Renumbered through the Old line number, with a new amount.
        Assert.Equal("Y", ActPayeeDtl.UpdateData(151, 51006, 2, "王小明", "0123456789", "臺灣銀行", "004", "0040", "王小明", 1300, 1290, "Y", 10,
                                                 parAcnEmpCode:="E51001", parAcvOutlayYear:=113, parOldAcdNo:=1))
        Assert.Equal(0, ActPayeeDtl.GetPrimaryKeyDataDT(151, 51006, 1).Rows.Count)
        r = ActPayeeDtl.GetSelectDT(151, 51006, 2).Rows(0)
        Assert.Equal(1300D, CDec(r("acnMoney")))
        ' The update passed no plan code, so the plan name read back is null: the name follows the
        ' code stored on the line.
        Assert.True(IsDBNull(r("acvPlanName")))
        Assert.Equal("3", ActPayeeDtl.GetMaxPKCode(151, 51006))

        ' Given only year and batch, the delete removes every line of the batch.
        Assert.Equal("Y", ActPayeeDtl.DeleteData(151, 51006))
        Assert.Equal(0, ActPayeeDtl.GetSelectDT(151, 51006).Rows.Count)
    End Sub

    <Fact>
    Public Sub PayeeKindInsertReadUpdateDelete()
        ' Two kinds are added, 51A at level 1 and 51A1 at level 2; the level decides the list
        ' indent checked below.
        Assert.Equal("Y", CodActPayeeKind.InsertData("51A", "差旅五一", 1, parPekCreateUser:="王小明"))
        Assert.Equal("Y", CodActPayeeKind.InsertData("51A1", "國內出差五一", 2))
        Dim r As DataRow = CodActPayeeKind.GetSelectDT("51A").Rows(0)
        Assert.Equal({"差旅五一", "王小明"}, {r("pekName"), r("pekCreateUser")})
        Assert.Equal(1, CInt(r("pekLevel")))

        ' The list text is indented by one full-width space a level below the first.
        Dim ddl As DataTable = CodActPayeeKind.GetSelectDataForDDL(parWhereTxt:=" And pekCode Like '51A%' ")
        ' Column 1 holds the code and the name joined by a space; the level-2 kind carries one
        ' full-width space in front.
        Assert.Equal({"51A 差旅五一", "　51A1 國內出差五一"}, ddl.Rows.Cast(Of DataRow).Select(Function(x) CStr(x(1))).ToArray())

        ' The Old code selects row 51A, and the row is renamed to 51C with stop flag "1" and a
        ' stop date.
        Assert.Equal("Y", CodActPayeeKind.UpdateData("51C", "加班五一", 1, parPekStopFlag:="1", parPekStopDate:="2024/06/30", parOldPekCode:="51A"))
        Assert.Equal(0, CodActPayeeKind.GetPrimaryKeyDataDT("51A").Rows.Count)
        r = CodActPayeeKind.GetSelectDT("51C").Rows(0)
        Assert.Equal({"加班五一", "1"}, {r("pekName"), r("pekStopFlag")})
        Assert.Equal(New Date(2024, 6, 30), CDate(r("pekStopDate")))

        Assert.Equal("Y", CodActPayeeKind.DeleteData("51C", "李小華"))
        Assert.Equal("Y", CodActPayeeKind.DeleteData("51A1"))
        ' One In-list read checks that both deleted codes are gone.
        Assert.Equal(0, CodActPayeeKind.GetSelectDT(parWhereTxt:=" And pekCode In ('51C', '51A1') ").Rows.Count)
    End Sub

    <Fact>
    Public Sub ATravelCashBatchIsImportedAsAPayeeBatch()
        ' The import copies this batch's count 2, amount 3500, start date and memo into the new
        ' header and uses '1130051' as its batch number.
        Db.Exec("INSERT INTO cashMain2 (csmYear, csmNo, csmSDate, csmEDate, csmCnt, csmMoney, csmMemo, csmBatchNo) VALUES (113, 5101, '2024-03-01', '2024-03-31', 2, 3500, N'三月國內差旅', '1130051')")
        ' Line 1 pays a trip with its own department; line 2 a trip without one, so the unit of its
        ' earlier voucher (acmNoPrv 51013) is taken.
        Db.Exec("INSERT INTO cashDtl2 (csmYear, csmNo, csdNo, csmSourKeys) VALUES (113, 5101, 1, '113:51011:1:0:0:0:0:113:1:1:0:0:51011'), (113, 5101, 2, '113:51012:1:0:0:0:0:113:1:1:0:0:51013')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvMoney, acvOutlayYear, acvPlanCode, acvOutlayCode) VALUES " &
                "(113, 51011, 113, 1, 1, 0, 0, 0, 0, 1, 51011, 2000, 113, 'Z51P01', 'Z51O01'), (113, 51012, 113, 1, 1, 0, 0, 0, 0, 1, 51013, 1500, 113, 'Z51P01', 'Z51O02')")
        ' The trip of voucher 51011 carries employee E51001 and department D51A; the trip of 51012
        ' has no department.
        Db.Exec("INSERT INTO actPayTrl (acmYear, acpTrlNo, acmTrlNo, acmNo, acmNo1, acpTrlEmpCode, acpTrlEmpName, acpTrlDepCode, acpTrlDepName) VALUES " &
                "(113, 5101, 1, 51011, 0, 'E51001', N'王小明', 'D51A', N'總務室五一'), (113, 5102, 1, 51012, 0, 'E51002', N'李小華', NULL, NULL)")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUnitNo) VALUES (113, 51013, 'D51B')")
        ' Keyed by employee code, these rows supply the bank, account, depositor and the ID copied
        ' into acnPayID.
        Db.Exec("INSERT INTO basPayBank (payCode, paydBankName, paydBankNo, paydBankSubNo, paydDepositor, paydDepositorNo, paydDepOfID) VALUES " &
                "('E51001', N'臺灣銀行', '004', '0040', N'王小明', '0123456789', 'A123456789'), ('E51002', N'郵局', '700', '0021', N'李小華', '9876543210', 'B223456789')")

        ' Both calls name the target batch (year 153, number 51010) and the source cash batch
        ' (year 113, number 5101); the header is written first, then the lines.
        ActPayeeTrl.AutoSaveActPayeeMain(153, 51010, 113, 5101)
        ActPayeeTrl.AutoSaveActPayeeDtl(153, 51010, 113, 5101)

        Dim m As DataRow = ActPayeeMain.GetSelectDT(153, 51010).Rows(0)
        ' aceDataSourCode is the cash batch's year and number joined by a colon, "113:5101", and
        ' the creating user is the fixed text the import writes.
        Assert.Equal({"1130051", "113:5101", "1", "三月國內差旅", "國內差旅自動存檔"}, {m("aceWordNum"), m("aceDataSourCode"), m("aceKind"), m("aceMemo"), m("aceCreateUser")})
        Assert.Equal({2D, 3500D}, {CDec(m("aceDataCnt")), CDec(m("aceMoney"))})
        Assert.Equal(New Date(2024, 3, 1), CDate(m("aceSDate")))

        Dim d As DataTable = ActPayeeDtl.GetSelectDT(153, 51010, parOrderTxt:="acdNo")
        Assert.Equal(2, d.Rows.Count)
        Assert.Equal({"E51001", "王小明", "臺灣銀行", "0123456789", "A123456789", "D51A", "總務室五一", "Z51O01", "11"},
                     {"acnEmpCode", "acnDepositor", "acnBankName", "acnDepositorNo", "acnPayID", "acnDepCode", "acnDepName", "acvOutlayCode", "acnSubKind"}.Select(Function(c) d.Rows(0)(c)).ToArray())
        Assert.Equal({"E51002", "700", "D51B", "113:51012:1:0:0:0:0:113:1:1:0:0:51013"}, {"acnPayCode", "acnBankCode", "acnDepCode", "acnSourKeys"}.Select(Function(c) d.Rows(1)(c)).ToArray())
        Assert.True(IsDBNull(d.Rows(1)("acnDepName")))
        ' The line amounts come from the pay visa rows, and together they match the cash batch
        ' total: 2000 + 1500 = 3500.
        Assert.Equal({2000D, 1500D}, {CDec(d.Rows(0)("acnMoney")), CDec(d.Rows(1)("acnMoney"))})
    End Sub

    <Fact>
    Public Sub BatchNumbersFollowTheHighestOfTheYearAndAClashIsRenumbered()
        ' Year 152 has no batch yet, so the short form gives "001" and the long form puts the year
        ' in front: "152001".
        Assert.Equal({"001", "152001"}, {actPayeeFun.GetNewCsmBatchNo(152), actPayeeFun.GetNewCsmBatchNo(152, True)})
        ActPayeeMain.InsertData(152, 51020, "152007")
        ActPayeeMain.InsertData(152, 51021, "152003")
        ' The next number follows the highest of the year, 152007, not the last one inserted
        ' (152003), so it is 152008.
        Assert.Equal("152008", actPayeeFun.GetNewCsmBatchNo(152, True))

        ' Another batch's number gives that batch; a batch's own number or a free one gives Nothing.
        Assert.Equal(51020, CInt(actPayeeFun.ChkExistAceWordNum("152007", 0, 152)))
        ' The second argument names the batch asking; a number held only by that batch counts as
        ' free.
        Assert.Null(actPayeeFun.ChkExistAceWordNum("152007", 51020, 152))
        Assert.Null(actPayeeFun.ChkExistAceWordNum("152099", 51021, 152))

        ' 51021 asks for 51020's number inside the page's transaction: it gets the next one, saved at once.
        Dim batchNo As String = "152007"
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' batchNo is passed by reference. 152007 belongs to 51020, so 51021 is given the
            ' highest number plus one, 152008, and "1" is returned; with auto-save on, that number
            ' is written to 51021 inside the caller's transaction.
            Assert.Equal("1", actPayeeFun.ChkAceWordNum(batchNo, 152, 51021, True, True, cn, trans))
            trans.Commit()
        End Using
        ' The caller's variable now holds the replacement number.
        Assert.Equal("152008", batchNo)
        Assert.Equal("152008", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 152 AND aceNo = 51021"))

        ' Without auto-save only the caller's number changes; a free number is kept as it is.
        batchNo = "152008"
        ' 152008 now belongs to 51021, so 51020 is given 152009 (highest 152008 plus one); with
        ' auto-save off, its stored number stays 152007.
        Assert.Equal("1", actPayeeFun.ChkAceWordNum(batchNo, 152, 51020, False, True))
        Assert.Equal("152009", batchNo)
        Assert.Equal("152007", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 152 AND aceNo = 51020"))
        ' No batch holds 152009, so "0" is returned and batchNo is left as it is.
        Assert.Equal("0", actPayeeFun.ChkAceWordNum(batchNo, 152, 51020, False, True))
        Assert.Equal("152009", batchNo)
    End Sub

    <Fact>
    Public Sub AnEmptyBatchNumberCountsAsTakenAndIsReplaced()
        ' The batch is inserted with its key only, so its batch number is empty.
        ActPayeeMain.InsertData(157, 51022)
        ' The result is an empty string rather than Nothing, which is how an empty number comes to
        ' count as taken.
        Assert.Equal("", actPayeeFun.ChkExistAceWordNum("", 51022, 157))
        Dim batchNo As String = ""
        Assert.Equal("1", actPayeeFun.ChkAceWordNum(batchNo, 157, 51022, True, True))
        ' The year has no numbered batch, so the replacement is the first number, the year
        ' followed by "001".
        Assert.Equal("157001", batchNo)
        Assert.Equal("157001", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 157 AND aceNo = 51022"))
    End Sub

    Private Shared Sub AddBatchWithLines(ByVal year As Integer, ByVal aceNo As Integer)
        ActPayeeMain.InsertData(year, aceNo, year & "001", "1", "2024/03/01", "2024/03/31")
        ActPayeeDtl.InsertData(year, aceNo, 1, parAcnMoney:=100, parAcnDepName:="總務室五一")
        ActPayeeDtl.InsertData(year, aceNo, 2, parAcnMoney:=200, parAcnDepCode:="D51C")
        ActPayeeDtl.InsertData(year, aceNo, 3, parAcnMoney:=300)
    End Sub

    <Fact>
    Public Sub ABatchIsApprovedTransferredAndRecountedWithoutItsRejectedLines()
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D51C', N'會計室五一'), ('D51D', N'總務室五一')")
        AddBatchWithLines(154, 51030)

        actPayeeFun.UpdateActPayeeMainAcePassFlag(154, 51030, "1", "2024/04/10", "陳主任", "2024/04/10 15:20:00", "")
        ' The transfer date is given with the year 113 and reads back as 12 April 2024.
        actPayeeFun.UpdateAceTransferData(154, 51030, "1", "113/04/12")
        Dim lines As DataTable = ActPayeeDtl.GetSelectDT(154, 51030, 3)
        lines.Rows(0)("acnRejectFlag") = "1" : lines.Rows(0)("acnRejectMemo") = "帳號錯誤"
        actPayeeFun.UpdateActPayeeDtlAcnRejectFlag(lines)
        actPayeeFun.UpdteActPayeeMainDataCntAndMoney(154, 51030)
        actPayeeFun.UpdateActPayeeDtlDepartData(154, 51030)

        Dim m As DataRow = ActPayeeMain.GetSelectDT(154, 51030).Rows(0)
        Assert.Equal({"1", "陳主任", "1"}, {m("acePassFlag"), m("acePassUser"), m("aceTransferFlag")})
        Assert.Equal({New Date(2024, 4, 10), New Date(2024, 4, 10, 15, 20, 0), New Date(2024, 4, 12)}, {CDate(m("acePassDate")), CDate(m("acePassDTime")), CDate(m("aceTransferDate"))})
        Assert.Equal({2D, 300D}, {CDec(m("aceDataCnt")), CDec(m("aceMoney"))})
        Dim d As DataTable = ActPayeeDtl.GetSelectDT(154, 51030, parOrderTxt:="acdNo")
        Assert.Equal("帳號錯誤", d.Rows(2)("acnRejectMemo"))
        ' Line 1 gets the code of its department's name, line 2 the name of its code, line 3 neither.
        Assert.Equal({"D51D", "總務室五一", "D51C", "會計室五一"}, {d.Rows(0)("acnDepCode"), d.Rows(0)("acnDepName"), d.Rows(1)("acnDepCode"), d.Rows(1)("acnDepName")})
        Assert.True(IsDBNull(d.Rows(2)("acnDepCode")) AndAlso IsDBNull(d.Rows(2)("acnDepName")))
    End Sub

    <Fact>
    Public Sub AVoidKeepsItsReasonAndTheTransferDateFollowsTheFlag()
        AddBatchWithLines(154, 51031)
        ' Flag "9" is passed with a reason, and the reason is stored as acePassMemo.
        actPayeeFun.UpdateActPayeeMainAcePassFlag(154, 51031, "9", "2024/04/11", "陳主任", "2024/04/11 09:00:00", "重複申請")
        ' Flag 1 without a date takes today; any other flag clears the date.
        actPayeeFun.UpdateAceTransferData(154, 51031, "1", "")
        Dim m As DataRow = ActPayeeMain.GetSelectDT(154, 51031).Rows(0)
        Assert.Equal({"9", "重複申請"}, {m("acePassFlag"), m("acePassMemo")})
        ' The stored date equals Today, so it carries no time of day.
        Assert.Equal(Today, CDate(m("aceTransferDate")))
        ' Flag "0" clears the date even though a date is passed.
        actPayeeFun.UpdateAceTransferData(154, 51031, "0", "2024/04/12")
        m = ActPayeeMain.GetSelectDT(154, 51031).Rows(0)
        Assert.Equal("0", m("aceTransferFlag"))
        Assert.True(IsDBNull(m("aceTransferDate")))

        ' Every line rejected: no line is counted and the total is null.
        Dim lines As DataTable = ActPayeeDtl.GetSelectDT(154, 51031)
        For Each r As DataRow In lines.Rows
            r("acnRejectFlag") = "1"
        Next
        actPayeeFun.UpdateActPayeeDtlAcnRejectFlag(lines)
        actPayeeFun.UpdteActPayeeMainDataCntAndMoney(154, 51031)
        m = ActPayeeMain.GetSelectDT(154, 51031).Rows(0)
        Assert.Equal(0, CInt(m("aceDataCnt")))
        ' With no line counted, the count is 0 but the summed amount is NULL, because an SQL SUM
        ' over no rows is NULL.
        Assert.True(IsDBNull(m("aceMoney")))
    End Sub

    <Fact>
    Public Sub LinesAreEditedInTheWorkTables()
        ' Both work tables are emptied by table name first, so rows left by an earlier run cannot
        ' change the counts below.
        actPayeeDtlTemp.DeleteSelectData(WorkTable)
        actPayeeDtlTemp.DeleteUnSelectData(WorkTable)
        ActPayeeDtl.InsertData(156, 51050, 1, "王小明", parAcnMoney:=100)
        ActPayeeDtl.InsertData(156, 51050, 2, "李小華", parAcnMoney:=200)
        Db.Exec("INSERT INTO ZTempActPayeeDtlUnSelect (AutoDataNo, aceYear, aceNo, acdNo, acnDepositor, acnMoney, acnInputSourFlag) VALUES " &
                "(1, 156, 51050, 5, N'陳大同', 500, '2'), (2, 156, 51050, 6, N'林美玲', 600, '1')")

        ' The stored lines are copied in, then the picked (flag 2) line moves over from UnSelect.
        actPayeeFun.SaveActPayeeDtlToTempTable(WorkTable, 156, 51050)
        actPayeeDtlTemp.SelectData(WorkTable, 156, 51050)
        Dim dt As DataTable = actPayeeDtlTemp.GetSelectDT(WorkTable, 156, 51050, parOrderTxt:="acdNo")
        Assert.Equal("ZTempActPayeeDtlSelect", dt.TableName)
        Assert.Equal({"王小明", "李小華", "陳大同"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acnDepositor"))).ToArray())
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM ZTempActPayeeDtlUnSelect WHERE aceYear = 156")))
        Assert.Equal(6, actPayeeFun.GetNewMaxAcdNoInEditStatus(dt, WorkTable))

        ' A new line numbered past the lines on screen and in the table, saved through the writer.
        Dim add As DataTable = actPayeeDtlTemp.GetSelectDT(WorkTable, 156, 51050, parSelectTxt:=" Select PD.* ", parWhereTxt:=" And 1=2 ")
        Dim n As DataRow = add.NewRow()
        n("aceYear") = 156 : n("aceNo") = 51050 : n("acdNo") = 8 : n("acnDepositor") = "張三" : n("acnMoney") = 800
        add.Rows.Add(n)
        Assert.Equal(9, actPayeeFun.GetNewMaxAcdNoInEditStatus(add, ""))
        actPayeeDtlTemp.AutoUpdateDataToDBSrv(add, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)

        ' Moved back, then lines deleted from either table.
        actPayeeDtlTemp.RemoveData(WorkTable, 156, 51050, 5)
        actPayeeDtlTemp.DeleteSelectData(WorkTable, 156, 51050, 1)
        Assert.Equal({2, 8}, actPayeeDtlTemp.GetSelectDT(WorkTable, 156, 51050, parOrderTxt:="acdNo").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acdNo"))).ToArray())
        Assert.Equal(2, CInt(Db.Value("SELECT COUNT(*) FROM ZTempActPayeeDtlUnSelect WHERE aceYear = 156 AND aceNo = 51050")))
        actPayeeDtlTemp.DeleteUnSelectData(WorkTable, 156, 51050, 6)
        Assert.Equal(5, CInt(Db.Value("SELECT acdNo FROM ZTempActPayeeDtlUnSelect WHERE aceYear = 156")))
        actPayeeDtlTemp.DeleteSelectData(WorkTable, 156, 51050)
        actPayeeDtlTemp.DeleteUnSelectData(WorkTable, 156, 51050)
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM ZTempActPayeeDtlSelect) + (SELECT COUNT(*) FROM ZTempActPayeeDtlUnSelect)")))
        Assert.Equal(2, ActPayeeDtl.GetSelectDT(156, 51050).Rows.Count)
    End Sub

    Private Shared Sub AddNoticeBatch(ByVal aceNo As Integer, ByVal kind As String)
        ' The organisation row and the two kinds are inserted only when missing, so each test can
        ' call the helper in any order.
        Db.Exec("INSERT INTO basBaseData (sysName, sysOrgName) SELECT 'BackEnd', N'測試機關' WHERE NOT EXISTS (SELECT 1 FROM basBaseData)")
        Db.Exec("INSERT INTO codActPayeeKind (pekCode, pekName) SELECT k, n FROM (SELECT '15A' AS k, N'國內差旅五一' AS n UNION ALL SELECT '51B', N'加班費五一') x " &
                "WHERE NOT EXISTS (SELECT 1 FROM codActPayeeKind c WHERE c.pekCode = x.k)")
        ' The batch number is "155" followed by aceNo, for example 15551040; transfer flag "1" and
        ' the date 2024/04/12 supply the notice's remittance date.
        ActPayeeMain.InsertData(155, aceNo, "155" & aceNo, kind, "2024/03/01", "2024/03/31", parAceTransferFlag:="1", parAceTransferDate:="2024/04/12")
    End Sub

    Private Shared Sub AddNoticeLine(ByVal aceNo As Integer, ByVal acdNo As Integer, ByVal emp As String, ByVal name As String, ByVal money As Double,
                                     Optional ByVal sourKeys As String = Nothing, Optional ByVal memo As String = Nothing)
        ' The transfer amount is always the paid amount minus 10, and the e-mail is built from the
        ' employee code.
        ActPayeeDtl.InsertData(155, aceNo, acdNo, name, parAcnMoney:=money, parAcnTransferMoney:=money - 10, parAcnEMail:=emp & "@example.org",
                               parAcnDepName:="總務室五一", parAcnEmpCode:=emp, parAcnEmpName:=name, parAcnMemo:=memo)
        ' acnSourKeys is set afterwards with a parameterised UPDATE, because InsertData here is
        ' not given it.
        If sourKeys IsNot Nothing Then Db.Exec("UPDATE actPayeeDtl SET acnSourKeys = @p0 WHERE aceYear = 155 AND aceNo = @p1 AND acdNo = @p2", sourKeys, aceNo, acdNo)
    End Sub

    Private Shared Function Column(ByVal dt As DataTable, ByVal name As String) As Object()
        ' Returns one column as an array with DBNull turned into Nothing, so expected values can
        ' use Nothing.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(name)), Nothing, r(name))).ToArray()
    End Function

    <Fact>
    Public Sub PaymentNoticesListTheLinesWithTheirTripDays()
        AddNoticeBatch(51040, "15A")
        ' Lines 1 and 2 pay trips of E51001 (voucher 51041, and 51042 through its earlier voucher
        ' 51043), line 3 a trip of E51002, line 4 is rejected.
        AddNoticeLine(51040, 1, "E51001", "王小明", 1200, "113:51041:1:0:0:0:0:113:1:1:0:0:0")
        AddNoticeLine(51040, 2, "E51001", "王小明", 800, "113:51042:1:0:0:0:0:113:1:1:0:0:51043")
        AddNoticeLine(51040, 3, "E51002", "李小華", 500, "113:51044:1:0:0:0:0:113:1:1:0:0:0")
        AddNoticeLine(51040, 4, "E51002", "李小華", 900)
        Db.Exec("UPDATE actPayeeDtl SET acnRejectFlag = '1' WHERE aceYear = 155 AND aceNo = 51040 AND acdNo = 4")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv) VALUES " &
                "(113, 51041, 113, 1, 1, 0, 0, 0, 0, 1, NULL), (113, 51042, 113, 1, 1, 0, 0, 0, 0, 1, 51043), (113, 51044, 113, 1, 1, 0, 0, 0, 0, 1, NULL)")
        ' Trip 5141 belongs to voucher 51041, 5143 to 51043 (the earlier voucher of 51042), and
        ' 5144 to 51044.
        Db.Exec("INSERT INTO actPayTrl (acmYear, acpTrlNo, acmTrlNo, acmNo, acpTrlEmpCode) VALUES (113, 5141, 1, 51041, 'E51001'), (113, 5143, 1, 51043, 'E51001'), (113, 5144, 1, 51044, 'E51002')")
        ' Trip 5141 has its days entered as 3/6 then 3/5; the memo lists them in date order.
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acdTrlDate) VALUES " &
                "(113, 5141, 1, 1, '2024-03-06'), (113, 5141, 1, 2, '2024-03-05'), (113, 5143, 1, 1, '2024-03-12'), (113, 5144, 1, 1, '2024-03-20')")

        Dim dt As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(155, 51040)
        ' The row order of the result is not fixed, so it is sorted by line number through
        ' DefaultView before the comparison.
        dt.DefaultView.Sort = "明細號"
        dt = dt.DefaultView.ToTable()
        Assert.Equal({1, 2, 3}, Column(dt, "明細號").Select(Function(v) CInt(v)).ToArray())
        Assert.Equal({"3/5,3/6", "3/12", "3/20"}, Column(dt, "出差日期備註"))
        Assert.Equal({"E51001@example.org", "15551040", "國內差旅五一", "總務室五一"}, {dt.Rows(0)("電子郵件"), dt.Rows(0)("批號"), dt.Rows(0)("費用種類名稱"), dt.Rows(0)("部門名稱")})
        Assert.Equal(New Date(2024, 4, 12), CDate(dt.Rows(0)("匯款日期")))
        ' AgentName is the organisation name read from basBaseData.
        Assert.Equal(Db.Value("SELECT TOP 1 sysOrgName FROM basBaseData"), dt.Rows(0)("AgentName"))

        ' Grouped, each line's memo names all the trip days of its employee in the batch.
        dt = actPayeeSqlFun.GetActPayeeForEMailDT(155, 51040, True)
        dt.DefaultView.Sort = "明細號"
        Assert.Equal({"3/5,3/6,3/12", "3/5,3/6,3/12", "3/20"}, Column(dt.DefaultView.ToTable(), "出差日期備註"))

        ' One notice per employee, with the amounts remitted summed.
        dt = actPayeeSqlFun.GetActPayeeForEMailGroupDT(155, 51040)
        Assert.Equal({"E51001", "E51002"}, Column(dt, "員工代碼"))
        Assert.Equal({1980D, 490D}, Column(dt, "匯款金額").Select(Function(v) CDec(v)).ToArray())
        ' Grouped rows carry 0 as their line number.
        Assert.Equal({0, 0}, Column(dt, "明細號").Select(Function(v) CInt(v)).ToArray())
    End Sub

    <Fact>
    Public Sub NoticesOfOtherKindsTakeTheLineMemoOrTheMonthAndKind()
        AddNoticeBatch(51045, "51B")
        AddNoticeLine(51045, 1, "E51001", "王小明", 600, memo:="三月加班")
        AddNoticeLine(51045, 2, "E51002", "李小華", 400)
        Dim dt As DataTable = actPayeeSqlFun.GetActPayeeDT(155, 51045, parOrderTxt:="[明細號]")
        ' 應付金額 reads back each line's paid amount; the order text uses the bracketed column name.
        Assert.Equal({600D, 400D}, Column(dt, "應付金額").Select(Function(v) CDec(v)).ToArray())
        dt = actPayeeSqlFun.GetActPayeeForEMailDT(155, 51045)
        dt.DefaultView.Sort = "明細號"
        ' For this kind the memo column takes the line memo when there is one; otherwise it is
        ' built from the batch year 155, the month of the batch dates (3) and the kind name.
        Assert.Equal({"三月加班", "155年3月份加班費五一"}, Column(dt.DefaultView.ToTable(), "出差日期備註"))
    End Sub

    <Fact>
    Public Sub KeyReadsKeepTheCallersTransactionAndParameters()
        ' Each call builds a new collection holding @parKey: an Int 51060 for the batch reads, a
        ' VarChar "51D" for the kind reads.
        Dim no As Func(Of MyDBTools.DBBaseTool.ParameterCollection) = Function() New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parKey", 51060, SqlDbType.Int)}
        Dim code As Func(Of MyDBTools.DBBaseTool.ParameterCollection) = Function() New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parKey", "51D", SqlDbType.VarChar)}
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' All three inserts run in the one transaction that the reads below reuse.
            ActPayeeMain.InsertData(153, 51060, parSqlCn:=cn, parSqlTrans:=trans)
            ActPayeeDtl.InsertData(153, 51060, 1, parSqlCn:=cn, parSqlTrans:=trans)
            CodActPayeeKind.InsertData("51D", "獎金五一", 1, parSqlCn:=cn, parSqlTrans:=trans)
            ' The key reads run in the caller's transaction, which stays open for its commit.
            Assert.Equal(1, ActPayeeMain.GetPrimaryKeyDataDT(153, 51060, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayeeDtl.GetPrimaryKeyDataDT(153, 51060, 1, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, CodActPayeeKind.GetPrimaryKeyDataDT("51D", parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            ' The key and list reads take the caller's parameters for its where text; a caller may pass
            ' the transaction alone.
            Assert.Equal(1, ActPayeeMain.GetPrimaryKeyDataDT(153, parWhereTxt:=" And aceNo = @parKey", parParams:=no(), parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayeeDtl.GetPrimaryKeyDataDT(153, parWhereTxt:=" And aceNo = @parKey", parParams:=no(), parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, CodActPayeeKind.GetPrimaryKeyDataDT(parWhereTxt:=" And pekCode = @parKey", parParams:=code(), parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayeeMain.GetSelectDataForDDL(153, parWhereTxt:=" And aceNo = @parKey", parParams:=no(), parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayeeDtl.GetSelectDataForDDL(153, parWhereTxt:=" And aceNo = @parKey", parParams:=no(), parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, CodActPayeeKind.GetSelectDataForDDL(parWhereTxt:=" And pekCode = @parKey", parParams:=code(), parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        ' Each cleanup must delete exactly one row, which confirms that the commit kept each
        ' insert once.
        Assert.Equal(1, Db.Exec("DELETE FROM actPayeeDtl WHERE aceYear = 153 AND aceNo = 51060"))
        Assert.Equal(1, Db.Exec("DELETE FROM actPayeeMain WHERE aceYear = 153 AND aceNo = 51060"))
        Assert.Equal(1, Db.Exec("DELETE FROM codActPayeeKind WHERE pekCode = '51D'"))
    End Sub

    <Fact>
    Public Sub KeyReadsWithoutAYearReadYearZero()
        ' The year filter is always written, so with no year given the reads look in year 0, where
        ' no batch is kept: no keys, and numbering starts at 1.
        Assert.Equal(0, ActPayeeMain.GetPrimaryKeyDataDT(parAceNo:=51001).Rows.Count)
        Assert.Equal(0, ActPayeeDtl.GetPrimaryKeyDataDT(parAceNo:=51006).Rows.Count)
        ' Year 0 holds no batch and no line, so both counters start at "1".
        Assert.Equal("1", ActPayeeMain.GetMaxPKCode())
        Assert.Equal("1", ActPayeeDtl.GetMaxPKCode())
    End Sub

    <Fact>
    Public Sub TheNextPayeeKindCodeFollowsTheHighestCodeAsANumber()
        CodActPayeeKind.InsertData("5109", "伙食五一", 1)
        CodActPayeeKind.InsertData("51010", "交通五一", 1)
        ' The shorter 5109 is not the highest code; the kinds of letters and digits other tests keep
        ' are shorter still.
        Assert.Equal("51011", CodActPayeeKind.GetMaxPKCode())
        ' Both kinds are removed so that later runs see the same highest code.
        CodActPayeeKind.DeleteData("5109")
        CodActPayeeKind.DeleteData("51010")
    End Sub
End Class
