Imports DB.ActMixPay.DAT
Imports MixDAL = DB.ActMixPay.DAT.DAL

''' <summary>Part 054 (mixed payments: pays and part pays of a case, their lines, flags): acmNo 54001 to 54999 in year 113.</summary>
<Collection("Database")>
Public Class ActMixPayFunTests
    ''' <summary>
    ''' Reads one column of every row as Integer, in the table's row order, so the arrays compared
    ''' below also check the order.
    ''' </summary>
    Private Shared Function Ints(ByVal dt As DataTable, ByVal column As String) As Integer()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(column))).ToArray()
    End Function

    <Fact>
    Public Sub PayAndPartPayInsertReadUpdateDelete()
        ' Pay 1 of pay year 113 under prior pay number 1; the case's sub number (acmNo1) is not
        ' given.
        Assert.Equal("Y", MixDAL.ActPay.InsertData(113, 54001, 113, 1, parAcpPayMonth:=5, parAcpMarkDate:="2024/05/20", parAcpMoney:=700.5,
                                                   parAcpMemo:="混合付款", parAcpPayName:="廠商乙", parAcpPayNoPrv:=1))
        ' Single also checks that exactly one row matches the full key.
        Dim row As DataRow = MixDAL.ActPay.GetSelectDT(113, 54001, 113, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"混合付款", "廠商乙"}, {row("acpMemo"), row("acpPayName")})
        Assert.Equal(700.5D, CDec(row("acpMoney")))
        Assert.Equal(New Date(2024, 5, 20), CDate(row("acpMarkDate")))
        Assert.Equal({5, 1}, {CInt(row("acpPayMonth")), CInt(row("acpPayNoPrv"))})
        ' acmNo1 was not given, so it is stored as NULL rather than 0.
        Assert.True(IsDBNull(row("acmNo1")))
        ' The next pay number for case 54001 and pay year 113 is the highest, 1, plus one.
        Assert.Equal("2", MixDAL.ActPay.GetMaxPKCode(113, 54001, 113))

        ' The old pay number finds the row and the new one moves it; every column is written again.
        Assert.Equal("Y", MixDAL.ActPay.UpdateData(113, 54001, 113, 3, parAcpMoney:=650, parAcpMemo:="改列", parAcpPayNoPrv:=1, parOldAcpPayNo:=1))
        ' Pay 1 is gone and pay 3 stands in its place.
        Assert.Equal({3}, Ints(MixDAL.ActPay.GetPrimaryKeyDataDT(113, 54001), "acpPayNo"))
        row = MixDAL.ActPay.GetSelectDT(113, 54001, 113, 3).Rows(0)
        Assert.Equal("改列", row("acpMemo"))
        Assert.Equal(650D, CDec(row("acpMoney")))
        ' The payee was not passed this time and is now NULL.
        Assert.True(IsDBNull(row("acpPayName")))

        ' The part pays of pay 3, under the same prior pay number.
        Assert.Equal("Y", MixDAL.ActPay1.InsertData(113, 54001, 113, 3, 1, parAcpPayYear1:=114, parAcpMoney:=200.25, parAcpMemo:="第一批", parAcpPayNoPrv:=1))
        Assert.Equal("Y", MixDAL.ActPay1.InsertData(113, 54001, 113, 3, 2, parAcpMoney:=100, parAcpPayNoPrv:=1))
        row = MixDAL.ActPay1.GetSelectDT(113, 54001, 113, 3, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal("第一批", row("acpMemo"))
        Assert.Equal(200.25D, CDec(row("acpMoney")))
        Assert.Equal(114, CInt(row("acpPayYear1")))
        ' The highest part pay of pay 3 is 2, so the next is "3".
        Assert.Equal("3", MixDAL.ActPay1.GetMaxPKCode(113, 54001, 113, 3))
        ' parOldAcpPayNo1 1 finds the first part pay and renumbers it 5.
        Assert.Equal("Y", MixDAL.ActPay1.UpdateData(113, 54001, 113, 3, 5, parAcpMoney:=180, parAcpMemo:="改第一批", parAcpPayNoPrv:=1, parOldAcpPayNo1:=1))
        Assert.Equal({2, 5}, Ints(MixDAL.ActPay1.GetPrimaryKeyDataDT(113, 54001, parOrderTxt:="acpPayNo1"), "acpPayNo1"))
        row = MixDAL.ActPay1.GetSelectDT(113, 54001, 113, 3, 5).Rows(0)
        Assert.Equal("改第一批", row("acpMemo"))
        ' The own pay year 114 was not passed in the update and is cleared.
        Assert.True(IsDBNull(row("acpPayYear1")))

        ' Delete takes the prior pay number: every row of that payment goes.
        Assert.Equal("Y", MixDAL.ActPay1.DeleteData(113, 54001, 113, 1, parAcpModifyUser:="王小明"))
        Assert.Equal(0, MixDAL.ActPay1.GetSelectDT(113, 54001).Rows.Count)
        ' The same holds for the pay: prior pay 1 removes pay 3.
        Assert.Equal("Y", MixDAL.ActPay.DeleteData(113, 54001, 113, 1))
        Assert.Equal(0, MixDAL.ActPay.GetSelectDT(113, 54001).Rows.Count)

        ' Rows of an empty table, saved in bulk.
        Dim bulk As DataTable = MixDAL.ActPay1.GetEmptyDT()
        ' The blank row is added first and then filled; a row changed after being added keeps its
        ' Added state, so the bulk save inserts it.
        bulk.Rows.Add(bulk.NewRow())
        ' Key columns plus prior pay 4 and money 55; every other column is left unset.
        For Each v In {("acmYear", 113), ("acmNo", 54001), ("acpPayYear", 113), ("acpPayNo", 9), ("acpPayNo1", 1), ("acpPayNoPrv", 4), ("acpMoney", 55)}
            bulk.Rows(0)(v.Item1) = v.Item2
        Next
        ' Insert mode writes the table's rows as new rows.
        MixDAL.ActPay1.AutoUpdateDataToDBSrv(bulk, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)
        Assert.Equal(55D, CDec(MixDAL.ActPay1.GetSelectDT(113, 54001, 113, 9, 1).Rows(0)("acpMoney")))
        ' Prior pay 4 was set only on the bulk row, so this delete removes just that part pay.
        Assert.Equal("Y", MixDAL.ActPay1.DeleteData(113, 54001, 113, 4))
    End Sub

    <Fact>
    Public Sub PayLineAndPartPayLineInsertReadUpdateDelete()
        Assert.Equal("Y", MixDAL.ActPayVisa.InsertData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, parAcmNoPrv:=54002, parAcvPlanCode:="P054",
                                                       parAcvMoney:=800.75, parAcvAdjustMoney:=-20, parAcvMemo:="文具", parAcpPayNoPrv:=1))
        Assert.Equal("Y", MixDAL.ActPayVisa.InsertData(113, 54002, 113, 1, 2, 0, 0, 0, 0, 1, parAcvMoney:=100, parAcpPayNoPrv:=1))
        Dim row As DataRow = MixDAL.ActPayVisa.GetSelectData(113, 54002, parAcvNo:=1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P054", "文具"}, {row("acvPlanCode"), row("acvMemo")})
        ' A negative adjustment of -20 is kept as given.
        Assert.Equal({800.75D, -20D}, {CDec(row("acvMoney")), CDec(row("acvAdjustMoney"))})
        Assert.Equal(54002, CInt(row("acmNoPrv")))

        Assert.Equal("Y", MixDAL.ActPayVisa.UpdateData(113, 54002, 113, 1, 2, 0, 0, 0, 0, 2, parAcvMoney:=120, parAcvMemo:="改列", parAcpPayNoPrv:=1, parOldAcvSubNo:=1))
        row = MixDAL.ActPayVisa.GetSelectDT(113, 54002, parAcvNo:=2).Rows.Cast(Of DataRow).Single()
        Assert.Equal({2, 1}, {CInt(row("acvSubNo")), CInt(row("acpPayNoPrv"))})
        Assert.Equal("改列", row("acvMemo"))

        ' Settlement key: the pay line's key plus acpPayNo1 1 and acvSubNo1 1; it is written under
        ' prior pay 2, not the pay line's prior pay 1.
        Assert.Equal("Y", MixDAL.ActPayVisa1.InsertData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcvMoney:=300.5, parAcvRePayNo:="R54",
                                                        parAcmNoPrv:=54002, parAcpPayNoPrv:=2, parAcvMemo1:="沖銷"))
        row = MixDAL.ActPayVisa1.GetSelectDT(113, 54002, parAcpPayNo1:=1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"R54", "沖銷"}, {row("acvRePayNo"), row("acvMemo1")})
        Assert.Equal(300.5D, CDec(row("acvMoney")))
        ' parOldAcpPayNo1 1 renumbers the settlement's part pay number to 2.
        Assert.Equal("Y", MixDAL.ActPayVisa1.UpdateData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, 2, 1, parAcvMoney:=250, parAcmNoPrv:=54002,
                                                        parAcpPayNoPrv:=2, parOldAcpPayNo1:=1))
        Assert.Equal({2}, Ints(MixDAL.ActPayVisa1.GetSelectDT(113, 54002), "acpPayNo1"))

        ' Delete takes the prior pay number and finds the lines by their prior case number.
        Assert.Equal("Y", MixDAL.ActPayVisa1.DeleteData(113, 54002, 113, 2))
        Assert.Equal(0, MixDAL.ActPayVisa1.GetSelectDT(113, 54002).Rows.Count)
        ' Prior pay 1 removes both pay lines written under it.
        Assert.Equal("Y", MixDAL.ActPayVisa.DeleteData(113, 54002, 113, 1))
        Assert.Equal(0, MixDAL.ActPayVisa.GetSelectDT(113, 54002).Rows.Count)
    End Sub

    Private Shared Function Pick(ByVal value As Integer) As MyDBTools.DBBaseTool.ParameterCollection
        Return New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parPick", value, SqlDbType.Int)}
    End Function

    <Fact>
    Public Sub ReadsRunInTheCallersTransactionWithItsParameters()
        ' As a page does within one unit of work: write, read on its connection or transaction with a
        ' where text naming its own parameter, then commit.
        Const Where As String = " And acpPayNoPrv = @parPick"
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' Two pays under prior pays 1 and 2; every row below belongs to prior pay 2.
            MixDAL.ActPay.InsertData(113, 54012, 113, 1, parAcpPayNoPrv:=1, parSqlCn:=cn, parSqlTrans:=trans)
            MixDAL.ActPay.InsertData(113, 54012, 113, 2, parAcpPayNoPrv:=2, parSqlCn:=cn, parSqlTrans:=trans)
            MixDAL.ActPay1.InsertData(113, 54012, 113, 2, 1, parAcpPayNoPrv:=2, parSqlCn:=cn, parSqlTrans:=trans)
            MixDAL.ActPayVisa.InsertData(113, 54012, 113, 2, 1, 0, 0, 0, 0, 1, parAcpPayNoPrv:=2, parSqlCn:=cn, parSqlTrans:=trans)
            MixDAL.ActPayVisa1.InsertData(113, 54012, 113, 2, 1, 0, 0, 0, 0, 1, 1, 1, parAcpPayNoPrv:=2, parSqlCn:=cn, parSqlTrans:=trans)

            ' Only pay 2 has prior pay 2.
            Assert.Equal({2}, Ints(MixDAL.ActPay.GetPrimaryKeyDataDT(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlCn:=cn, parSqlTrans:=trans), "acpPayNo"))
            ' Given the transaction alone, the read still runs inside it and sees the uncommitted
            ' rows.
            Assert.Equal({2}, Ints(MixDAL.ActPay.GetSelectDataForDDL(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlTrans:=trans), "acpPayNo"))
            Assert.Equal({1}, Ints(MixDAL.ActPay1.GetPrimaryKeyDataDT(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlCn:=cn, parSqlTrans:=trans), "acpPayNo1"))
            Assert.Equal({1}, Ints(MixDAL.ActPay1.GetSelectDataForDDL(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlTrans:=trans), "acpPayNo1"))
            ' The pay line and the settlement were written under prior pay 2, so each read returns
            ' one row.
            Assert.Equal({1}, Ints(MixDAL.ActPayVisa.GetSelectData(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlCn:=cn, parSqlTrans:=trans), "acvNo"))
            Assert.Equal({1}, Ints(MixDAL.ActPayVisa.GetPrimaryKeyDataDT(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlCn:=cn, parSqlTrans:=trans), "acvNo"))
            Assert.Equal({1}, Ints(MixDAL.ActPayVisa.GetSelectDataForDDL(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlTrans:=trans), "acvNo"))
            Assert.Equal({1}, Ints(MixDAL.ActPayVisa1.GetPrimaryKeyDataDT(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlCn:=cn, parSqlTrans:=trans), "acvSubNo1"))
            Assert.Equal({1}, Ints(MixDAL.ActPayVisa1.GetSelectDataForDDL(113, 54012, parWhereTxt:=Where, parParams:=Pick(2), parSqlTrans:=trans), "acvSubNo1"))
            ' Mixed list: pay 1 under prior 1 makes one row; pay 2 and its part pay share pay year
            ' 113 and prior 2 and make the second.
            Assert.Equal(2, MixDAL.actPayMix.GetSelectDT(113, 54012, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        ' After the commit both pays are visible on a new connection.
        Assert.Equal(2, MixDAL.ActPay.GetSelectDT(113, 54012).Rows.Count)
    End Sub

    <Fact>
    Public Sub MixedPayListSumsPaysAndPartPaysOfEachPriorPay()
        ' Prior pay 1 of pay year 113: 500 here plus part pay 1's 120 below.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney, acpPayName, acpPassFlag) VALUES (113, 54003, 113, 1, 1, 500, N'廠商甲', '1')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 2, 2, 80)")
        ' This pay has no prior pay number, and its 999 appears in no row of the list.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 3, NULL, 999)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 1, 1, 1, 120)")
        ' This part pay has its own pay year 114, so it is listed apart from prior pay 1 of 113.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 1, 2, 114, 1, 30)")

        Dim dt As DataTable = MixDAL.actPayMix.GetSelectDT(113, 54003)
        ' The mixed list is named actPay, after the pay table.
        Assert.Equal("actPay", dt.TableName)
        ' Prior pay 1 of year 113 sums its pay and first part pay; the part pay of year 114 stands apart.
        Dim rows = dt.Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("acpPayYear1"))).ThenBy(Function(r) CInt(r("acpPayNoPrv"))).ToArray()
        Assert.Equal({113, 113, 114}, rows.Select(Function(r) CInt(r("acpPayYear1"))))
        Assert.Equal({1, 2, 1}, rows.Select(Function(r) CInt(r("acpPayNoPrv"))))
        ' 500 + 120 = 620 for prior 1 of 113; 80 for prior 2; 30 for the part pay of 114.
        Assert.Equal({620D, 80D, 30D}, rows.Select(Function(r) CDec(r("acpMoney"))))
        Assert.Equal({"廠商甲", "1"}, {rows(0)("acpPayName"), rows(0)("acpPassFlag")})
        ' The summed row carries part pay number 1.
        Assert.Equal(1, CInt(rows(0)("acpPayNo1")))

        ' Pay year and prior pay number narrow the list to one row.
        Dim one As DataRow = MixDAL.actPayMix.GetSelectDT(113, 54003, parAcpPayYear:=113, parAcpPayNoPrv:=2).Rows.Cast(Of DataRow).Single()
        Assert.Equal(80D, CDec(one("acpMoney")))
    End Sub

    <Fact>
    Public Sub NextPriorPayNumberAndNextMixedPayNumber()
        ' Prior pay 2 on the pay, 3 on one part pay, and a second part pay with no prior pay.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54004, 113, 4, 2)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 54004, 113, 4, 6, 3)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 54004, 113, 4, 7, NULL)")

        ' The highest prior pay number over pays and part pays is 3, so the next is 4.
        Assert.Equal(4, MixDAL.actPayMix.GetNewAcpPayNoPrv(113, 54004))
        ' The highest number used is part pay 7, whose prior pay is NULL, so 8 comes next.
        Assert.Equal(8, MixDAL.actPayMix.GetNewAcpPayNoMix(113, 54004))
        ' A case without pays starts both at 1.
        Assert.Equal(1, MixDAL.actPayMix.GetNewAcpPayNoPrv(113, 54099))
        Assert.Equal(1, MixDAL.actPayMix.GetNewAcpPayNoMix(113, 54099))
    End Sub
    ''' <summary>Case 54005: line 1 paid 300+20 in prior pay 1; line 2 prepaid 200 in pay 2, 150 of it settled in prior pay 3.</summary>
    Private Shared Sub ReadyForPayCase()
        ' Both ready-for-pay tests call this; finding the case row means the data is already
        ' there, so it is written once.
        If CInt(Db.Value("SELECT COUNT(*) FROM actMain WHERE acmYear = 113 AND acmNo = 54005")) > 0 Then Return
        ' Case month 4 and budget unit D054B; the month shows up on a line without a budget month
        ' of its own.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmPassFlag, acmWorkUnitNo, acmBgtUnitNo) VALUES (113, 54005, 4, '1', 'D054W', 'D054B')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney, acvMemo, acvBgtDepCode) " &
                "VALUES (113, 54005, 1, 113, 3, 'P054', 113, 'O054', 'S054', 'K054', 'B054', 1000, N'文具', 'D054V')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvPrePayFlag) VALUES (113, 54005, 2, 500, '1')")
        ' Pay 1 is passed and is prior pay 1.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpPayNoPrv) VALUES (113, 54005, 113, 1, '1', 1)")
        ' Pay 2 is ready, is prior pay 2, and carries the mark user that the later test filters
        ' on.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpReadyFlag, acpPayNoPrv, acpMarkUserNo) VALUES (113, 54005, 113, 2, '1', 2, N'陳會計')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney, acpPayNoPrv) " &
                "VALUES (113, 54005, 113, 1, 1, 0, 0, 0, 0, 1, 300, 20, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvBgtDepCode, acpPayNoPrv) " &
                "VALUES (113, 54005, 113, 2, 2, 0, 0, 0, 0, 1, 200, '1', 'P054', 113, 'D054V', 2)")
        ' A settlement of 150 of that prepaid line, under prior pay 3.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acpPayNoPrv) " &
                "VALUES (113, 54005, 113, 2, 2, 0, 0, 0, 0, 1, 1, 1, 150, 3)")
        ' The code tables give the names checked in the results.
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('K054', N'公務')")
        Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('S054', N'本年度')")
        Db.Exec("INSERT INTO codPlanCode (plnPlanCode, codCodeVer, plnPlanName) VALUES ('P054', '113', N'一般行政')")
        Db.Exec("INSERT INTO codOutlayCode (oulOutlayCode, codCodeVer, oulOutlayName) VALUES ('O054', '113', N'業務費')")
        Db.Exec("INSERT INTO codBizName (BizCode, codCodeVer, bizName) VALUES ('B054', '113', N'行政業務')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D054V', N'會計室')")
    End Sub

    <Fact>
    Public Sub VisaLinesReadyForPayWithPaidAndLeft()
        ReadyForPayCase()
        ' Arguments: case 113/54005, sub-case 0, pay year 113, prior pay 1.
        Dim dt As DataTable = MixDAL.actPayVisaMix.GetReadyForPayDT(113, 54005, 0, 113, 1)
        Assert.Equal({1, 2}, Ints(dt, "acvNo"))
        Dim line As DataRow = dt.Rows(0)
        ' Paid is 300 + 20 = 320, left is 1000 - 320 = 680, and all 320 was paid under prior pay
        ' 1, the one asked for.
        Assert.Equal({320D, 680D, 320D}, {CDec(line("TotalPaid")), CDec(line("VisaMoneyLeft")), CDec(line("TotalPayThisTime"))})
        ' Names come from the code tables through the line's codes; the budget unit comes from the
        ' case.
        Assert.Equal({"公務", "本年度", "一般行政", "業務費", "行政業務", "會計室", "D054B"},
                     {line("AccKindName"), line("orgName"), line("PlanName"), line("OulName"), line("BizName"), line("acvBgtDepName"), line("acmBgtUnitNo")})
        Assert.Equal({113, 3}, {CInt(line("acvBgtYear")), CInt(line("acvBgtMonth"))})
        ' Line 2 was paid in another pay, not this one, and takes the case's month.
        line = dt.Rows(1)
        Assert.Equal({200D, 300D, 0D}, {CDec(line("TotalPaid")), CDec(line("VisaMoneyLeft")), CDec(line("TotalPayThisTime"))})
        Assert.Equal({113, 4}, {CInt(line("acvBgtYear")), CInt(line("acvBgtMonth"))})
    End Sub

    <Fact>
    Public Sub ReadyForPayTakesPrepaidPayLinesByTypeAndUser()
        ReadyForPayCase()
        ' The prepaid pay lines, with what their settlements paid and left.
        Dim prepaid As DataRow = MixDAL.actPayVisaMix.GetReadyForPayDT(113, 54005, 0, 113, 3, EnumFun.ReadyForPaySqlType.OffSetPayOnly).Rows.Cast(Of DataRow).Single()
        Assert.Equal({2, 2, 1}, {CInt(prepaid("acvNo")), CInt(prepaid("acpPayNo")), CInt(prepaid("acvSubNo"))})
        ' Its settlement paid 150 of 200, leaving 50, and that 150 belongs to prior pay 3, the one
        ' asked for.
        Assert.Equal({150D, 50D, 150D}, {CDec(prepaid("TotalPaid")), CDec(prepaid("VisaMoneyLeft")), CDec(prepaid("TotalPayThisTime"))})
        ' Plan and department names come from the pay line's own codes.
        Assert.Equal({"一般行政", "會計室"}, {prepaid("PlanName"), prepaid("acvBgtDepName")})
        ' Both kinds; the work user narrows only the pay lines.
        Dim both As DataTable = MixDAL.actPayVisaMix.GetReadyForPayDT(113, 54005, 0, 113, 3, EnumFun.ReadyForPaySqlType.ActVisaAndTempPay, "陳會計")
        Assert.Equal({1, 2, 2}, Ints(both, "acvNo"))
        Assert.Equal({0, 0, 2}, Ints(both, "acpPayNo"))
        ' With another user the pay line drops out and only the two visa lines remain.
        Assert.Equal(2, MixDAL.actPayVisaMix.GetReadyForPayDT(113, 54005, 0, 113, 3, EnumFun.ReadyForPaySqlType.ActVisaAndTempPay, "林出納").Rows.Count)
    End Sub

    <Fact>
    Public Sub PayLinesOfOnePaymentByMixType()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMoney, acmWorkUnitNo) VALUES (113, 54006, 'W54006', 700, 'D054W')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D054W', N'秘書室')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney, acpMemo) VALUES (113, 54006, 113, 1, 1, 500, N'五月付款')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvMoney, acpPayNoPrv) VALUES (113, 54006, 113, 1, 1, 0, 0, 0, 0, 1, 54006, 'P054A', 300, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvMoney, acpPayNoPrv) VALUES (113, 54006, 113, 1, 2, 0, 0, 0, 0, 1, 54006, 'P054B', 200, 1)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMoney) VALUES (113, 54006, 113, 1, 1, 1, 120)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, acvMoney, acvRePayNo, acpPayNoPrv) VALUES (113, 54006, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 54006, 120, 'R1', 1)")

        ' By default only pay lines come back, each with DataFlag 11.
        Dim real As DataTable = MixDAL.actPayVisaMix.GetAllPayDataDT(113, 54006, 113, 1)
        Assert.Equal({11, 11}, Ints(real, "DataFlag"))
        Dim offset As DataRow = MixDAL.actPayVisaMix.GetAllPayDataDT(113, 54006, 113, 1, 0, EnumFun.ActMixPayType.OffSetPayOnly).Rows.Cast(Of DataRow).Single()
        ' A settlement line takes its plan from the pay line it settles.
        Assert.Equal({"P054A", "R1", "秘書室", "W54006"}, {offset("acvPlanCode"), offset("acvRePayNo"), offset("acmWorkDepName"), offset("acmWordNum")})
        ' For a settlement both money columns show 120, acpMoney from its part pay.
        Assert.Equal({120D, 120D}, {CDec(offset("acvMoney")), CDec(offset("acpMoney"))})
        Assert.Equal(12, CInt(offset("DataFlag")))

        Dim rows = MixDAL.actPayVisaMix.GetAllPayDataDT(113, 54006, 113, 1, 0, EnumFun.ActMixPayType.ActVisaAndTempPay).Rows.Cast(Of DataRow) _
            .OrderBy(Function(r) CInt(r("DataFlag"))).ThenBy(Function(r) CInt(r("acvNo"))).ToArray()
        Assert.Equal({11, 11, 12}, rows.Select(Function(r) CInt(r("DataFlag"))))
        Assert.Equal({300D, 200D, 120D}, rows.Select(Function(r) CDec(r("acvMoney"))))
        Assert.Equal({"P054A", "P054B", "P054A"}, rows.Select(Function(r) CStr(r("acvPlanCode"))))
        ' Pay lines carry the pay's 500 as acpMoney, the settlement its part pay's 120.
        Assert.Equal({500D, 500D, 120D}, rows.Select(Function(r) CDec(r("acpMoney"))))
    End Sub

    <Fact>
    Public Sub APayLineWithoutAnOutlayYearFindsItsPnPlanUnderAnEmptyCodeVersion()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo) VALUES (113, 54014)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54014, 113, 1, 1)")
        ' This pay line has a PN plan code and no outlay year.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCodePN, acpPayNoPrv) VALUES (113, 54014, 113, 1, 1, 0, 0, 0, 0, 1, 54014, 'N054', 1)")
        Db.Exec("INSERT INTO codPlanCodePN (plnPlanCode, codCodeVer, plnPlanName, plnAliasNo) VALUES ('N054', '', N'專案五四', 54)")
        Dim line As DataRow = MixDAL.actPayVisaMix.GetAllPayDataDT(113, 54014, 113, 1).Rows.Cast(Of DataRow).Single()
        ' Both values are compared as text, so the alias number 54 reads "54".
        Assert.Equal({"專案五四", "54"}, {line("PlanNamePN").ToString(), line("plnAliasNoPN").ToString()})
    End Sub

    <Fact>
    Public Sub AccountantPassFlagOnPaysAndPartPaysOfOnePayment()
        ' Pay 1 already holds pass money, memo and batch.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpPassMoney, acpPassMemo, acpPassBat) VALUES (113, 54007, 113, 1, 1, 10, N'舊', 3)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54007, 113, 2, 2)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 54007, 113, 1, 1, 1)")
        ' Paid in pay year 112, but with its own pay year 113.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayNoPrv) VALUES (113, 54007, 112, 1, 2, 113, 1)")
        ' Its own pay year is 114.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayNoPrv) VALUES (113, 54007, 113, 1, 3, 114, 1)")

        ' Arguments: case 113/54007, sub-case 0, pay year 113, prior pay 1, flag "1", no pass
        ' date, then user and time.
        Assert.Equal("Y", ActMixPayFun.UpdateAccPassFlag(113, 54007, 0, 113, 1, "1", Nothing, "王小明", "2024/05/21 10:30:00"))
        Dim pay As DataRow = MixDAL.ActPay.GetSelectDT(113, 54007, 113, 1).Rows(0)
        ' The user given is written as both pass user and modify user.
        Assert.Equal({"1", "王小明", "王小明"}, {pay("acpPassFlag"), pay("acpPassUser"), pay("acpModifyUser")})
        ' The time text becomes the pass time.
        Assert.Equal(New Date(2024, 5, 21, 10, 30, 0), CDate(pay("acpPassDTime")))
        ' With no pass date given, the date and the earlier pass money, memo and batch are all
        ' NULL.
        Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}, {pay("acpPassDate"), pay("acpPassMoney"), pay("acpPassMemo"), pay("acpPassBat")})
        ' Pay 2 is under prior pay 2 and keeps no flag.
        Assert.True(IsDBNull(MixDAL.ActPay.GetSelectDT(113, 54007, 113, 2).Rows(0)("acpPassFlag")))
        ' A part pay counts under its own pay year when it has one.
        Dim parts As DataTable = MixDAL.ActPay1.GetSelectDT(113, 54007, parOrderTxt:="acpPayNo1")
        ' Part pays 1 and 2 count under 113 (part 2 through its own pay year, despite pay year
        ' 112); part 3, under 114, stays unflagged.
        Assert.Equal({"1", "1", ""}, parts.Rows.Cast(Of DataRow).Select(Function(r) r("acpPassFlag").ToString()))

        ' The pass date comes as a ROC date.
        Assert.Equal("Y", ActMixPayFun.UpdateAccPassFlag(113, 54007, 0, 113, 1, "1", "113/05/20", "王小明", "2024/05/22 09:00:00"))
        Assert.Equal(New Date(2024, 5, 20), CDate(MixDAL.ActPay.GetSelectDT(113, 54007, 113, 1).Rows(0)("acpPassDate")))
    End Sub

    <Fact>
    Public Sub APassTimeThatIsNoTimeIsRefusedWithAnAlert()
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54011, 113, 1, 1)")
        ' Opens a web context so the alert written by the method can be read from
        ' WebContext.Output.
        Dim context = WebContext.Open()
        ' A time text that cannot be read as a time returns "N".
        Assert.Equal("N", ActMixPayFun.UpdateAccPassFlag(113, 54011, 0, 113, 1, "1", Nothing, "王小明", "昨天下午"))
        ' The response is flushed so the alert reaches the captured output.
        context.Response.Flush()
        Assert.StartsWith("<script>alert(", WebContext.Output.ToString())
        ' The pay is left unflagged.
        Assert.True(IsDBNull(MixDAL.ActPay.GetSelectDT(113, 54011).Rows(0)("acpPassFlag")))
    End Sub

    <Fact>
    Public Sub ReadyFlagFollowsTheStageRules()
        ' Kind K54 picks the stage rules below.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum) VALUES (113, 54008, 'K54')")
        ' For pays of this kind the rule is acmAccPass.
        Db.Exec("INSERT INTO actPayStage (acmKidNum, acmAccPass) VALUES ('K54', '1')")
        ' For part pays the rule is acmDepPass.
        Db.Exec("INSERT INTO actPay1Stage (acmKidNum, acmDepPass) VALUES ('K54', '1')")
        ' Passed, yet marked "0".
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpPassFlag, acpReadyFlag) VALUES (113, 54008, 113, 1, 1, '1', '0')")
        ' Marked ready without a pass.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpPassFlag, acpReadyFlag) VALUES (113, 54008, 113, 2, 1, NULL, '1')")
        ' Under prior pay 2, outside the call.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpPassFlag, acpReadyFlag) VALUES (113, 54008, 113, 3, 2, NULL, '1')")
        ' No unit pass, yet marked ready.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpUnitPassFlag, acpReadyFlag) VALUES (113, 54008, 113, 1, 1, 1, NULL, '1')")
        ' Unit pass, but no ready flag.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpUnitPassFlag, acpReadyFlag) VALUES (113, 54008, 113, 1, 2, 1, '1', NULL)")

        ' Prior pay 1 of pay year 113 in case 54008, sub-case 0.
        ActMixPayFun.UpdatePayMixReadyFlag(113, 54008, 0, 113, 1)
        ' A pay is ready when its rule's pass flags are met; prior pay 2 is left as it was.
        Assert.Equal({"1", "0", "1"}, MixDAL.ActPay.GetSelectDT(113, 54008, parOrderTxt:="acpPayNo").Rows.Cast(Of DataRow).Select(Function(r) r("acpReadyFlag").ToString()))
        ' Part pay 1 lacks the unit pass and turns "0"; part pay 2 has it and turns "1".
        Assert.Equal({"0", "1"}, MixDAL.ActPay1.GetSelectDT(113, 54008, parOrderTxt:="acpPayNo1").Rows.Cast(Of DataRow).Select(Function(r) r("acpReadyFlag").ToString()))
    End Sub

    <Fact>
    Public Sub CaseListSumsTheWordNumberAndCountsPays()
        ' Main case W54009 of 900, on two visa lines of 600 and 300.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmMoney, acmPassFlag, acmWorkUnitNo, acmMemo) VALUES (113, 54009, 'K1', 5, 'W54009', 900, '1', 'D054L', N'總案')")
        ' Case 54010 of 400 names W54009 as its top word number.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmTopWordNum, acmMoney, acmPassFlag) VALUES (113, 54010, 'K1', 5, 'W54010', 'W54009', 400, '1')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D054L', N'人事室')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 54009, 1, 600)")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 54009, 2, 300)")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMoney, acmMemo) VALUES (113, 54009, 1, 300, N'分案')")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvMoney) VALUES (113, 54009, 2, 1, 1, 300)")
        ' One pay on the main case.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54009, 113, 1, 1)")

        Dim dt As DataTable = ActMixPayFun.GetAllActMainDT(113, parAcmNo:=54009, parAcmPassFlag:="1", parVisaStageFlag:="2")
        ' Sub-case 1 comes before the main case row 0.
        Assert.Equal({1, 0}, Ints(dt, "acmNo1"))
        Dim subCase As DataRow = dt.Rows(0), main As DataRow = dt.Rows(1)
        ' The sub-case takes the case's word number and its own memo.
        Assert.Equal({"W54009", "分案"}, {subCase("acmWordNum"), subCase("acmMemo")})
        Assert.Equal(300D, CDec(subCase("acmMoney")))
        ' The main case carries the money of every case under its word number.
        Assert.Equal({"W54009", "總案", "人事室"}, {main("acmWordNum"), main("acmMemo"), main("DepName")})
        ' 900 of its own plus 400 of case 54010 under the same word number: 1300.
        Assert.Equal(1300D, CDec(main("acmMoney")))
        ' PCounter counts the one pay on the main case; the sub-case has none.
        Assert.Equal({1, 1, 0}, {CInt(main("PCounter")), CInt(main("TimesCounter")), CInt(subCase("PCounter"))})
    End Sub
End Class
