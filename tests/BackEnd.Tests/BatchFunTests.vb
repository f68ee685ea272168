Imports DB.TrlBatch.DAT
Imports Main2 = DB.TrlBatch.DAT.DAL.CashMain2
Imports Dtl2 = DB.TrlBatch.DAT.DAL.CashDtl2
Imports MyAutoUpdateDBData

''' <summary>
''' Part 024 (travel-expense batches): batches and travel cases 24001 to 24099 of year 113 (batch 24014 also in 112); the batch
''' numbering, which reads the highest number of a whole year, runs in year 124.
''' </summary>
<Collection("Database")>
Public Class BatchFunTests
    <Fact>
    Public Sub InsertReadEditDeleteABatchHeader()
        Assert.Equal("Y", Main2.InsertData(113, 24001, "2024/05/01", "2024/05/31", "五月差旅", 2, 1500.5, parCreateUser:="王主辦", parAcpGroupNo:="0005", parCsmBatchNo:="0005", parCsmKind:="1"))
        Dim row As DataRow = Main2.GetSelectDT(113, 24001).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"五月差旅", "王主辦", "0005", "1"}, {row("csmMemo"), row("CreateUser"), row("csmBatchNo"), row("csmKind")})
        Assert.Equal({#5/1/2024#, #5/31/2024#}, {row("csmSDate"), row("csmEDate")})
        Assert.Equal(2, CInt(row("csmCnt")))
        Assert.Equal(1500.5D, CDec(row("csmMoney")))

        ' The old key moves the header to 24002; every column is written, so what is not given becomes NULL.
        Assert.Equal("Y", Main2.UpdateData(113, 24002, "2024/06/01", "2024/06/30", "六月差旅", 3, 2300, parCsmBatchNo:="0006", parModifyUser:="李複核",
                                           parOldCsmYear:=113, parOldCsmNo:=24001))
        Assert.Equal(0, Main2.GetSelectDT(113, 24001).Rows.Count)
        row = Main2.GetSelectDT(113, 24002).Rows(0)
        Assert.Equal({"六月差旅", "0006", "李複核"}, {row("csmMemo"), row("csmBatchNo"), row("ModifyUser")})
        Assert.Equal(#6/30/2024#, row("csmEDate"))
        Assert.Equal(2300D, CDec(row("csmMoney")))
        Assert.True(IsDBNull(row("CreateUser")) AndAlso IsDBNull(row("csmKind")))

        Assert.Equal("Y", Main2.DeleteData(113, 24002, "2024/07/01 08:00:00", "李複核"))
        Assert.Equal(0, Main2.GetSelectDT(113, 24002).Rows.Count)

        ' The page's table of headers, written in one go and removed through a DataSet.
        Dim dt As DataTable = Main2.GetEmptyDTByStringType()
        Dim newRow As DataRow = dt.NewRow()
        newRow("csmYear") = "113" : newRow("csmNo") = "24009" : newRow("csmMemo") = "批次寫入" : newRow("csmMoney") = "88.5"
        dt.Rows.Add(newRow)
        Main2.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Insert)
        row = Main2.GetSelectDT(113, 24009).Rows(0)
        Assert.Equal("批次寫入", row("csmMemo"))
        Assert.Equal(88.5D, CDec(row("csmMoney")))
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Main2.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Del)
        Assert.Equal(0, Main2.GetSelectDT(113, 24009).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertReadEditDeleteABatchLineWithItsVoucher()
        AddCase(24003)
        AddVoucher(24003, 1, 800, "0003", "P24003", "O24003")
        Db.Exec("INSERT INTO actPayTrl (acmYear, acmTrlNo, acpTrlNo, acmNo, acpPayYear, acpPayNo, acpTrlEmpID, acpTrlEmpName) VALUES (113, 24003, 1, 24003, 113, 1, 'A123456789', N'王小明')")
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acmTrlNo, acpTrlNo, acdNo, acdTrlDate) VALUES (113, 24003, 1, 1, '2024-05-04'), (113, 24003, 1, 2, '2024-05-02')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'P24003', N'差旅計畫')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'O24003', N'國內旅費')")

        Assert.Equal("1", Dtl2.GetMaxPKCode(113, 24003))
        Assert.Equal("Y", Dtl2.InsertData(113, 24003, "1", 2, "0", Nothing, Nothing, Nothing, "0", Nothing, Keys(24003, 1), 800))
        Assert.Equal("2", Dtl2.GetMaxPKCode(113, 24003))

        ' The line comes back with its voucher: traveller, plan, outlay, case, amount and travel dates.
        Dim row As DataRow = Dtl2.GetSelectDT(113, 24003, "1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"1", "0", "0", Keys(24003, 1), "王小明", "P24003 差旅計畫", "O24003 國內旅費", "W24003"},
                     {row("csdNo"), row("csmPassFlag"), row("csmRejectFlag"), row("ActKeys"), row("acpTrlEmpName"), row("PlanName"), row("OulName"), row("acmWordNum")})
        Assert.Equal(2, CInt(row("csmOrderFlag")))
        Assert.Equal({800D, 800D}, {CDec(row("csdMoney")), CDec(row("acvMoney"))})
        Assert.Equal({#5/2/2024#, #5/4/2024#}, {row("acdTrlDate"), row("acdTrlEDate")})

        Assert.Equal("Y", Dtl2.UpdateData(113, 24003, "1", 2, "0", Nothing, "單據不全", Nothing, "1", Nothing, Keys(24003, 1), 750))
        row = Dtl2.GetSelectDT(113, 24003, "1").Rows(0)
        Assert.Equal({"1", "單據不全"}, {row("csmRejectFlag"), row("csmRejectCause")})
        Assert.Equal(750D, CDec(row("csdMoney")))

        Assert.Equal("Y", Dtl2.DeleteData(113, 24003, "1"))
        Assert.Equal(0, Dtl2.GetSelectDT(113, 24003).Rows.Count)
    End Sub

    <Fact>
    Public Sub AddListsTheVouchersFreeForABatchAndEditAlsoTheBatchsOwnLines()
        AddCase(24007)
        AddVoucher(24007, 1, 100, "0007")
        AddVoucher(24007, 2, 200, "0007")
        AddVoucher(24007, 3, 300, "0007")
        ' Payment 1 is a line of batch 24007, payment 2 is in no batch, payment 3 was rejected from batch 24008.
        Dtl2.InsertData(113, 24007, "1", parCsmSourKeys:=Keys(24007, 1), parCsdMoney:=100)
        Dtl2.InsertData(113, 24008, "1", parCsmRejectFlag:="1", parCsmSourKeys:=Keys(24007, 3), parCsdMoney:=300)

        Dim payNos = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).
                         Where(Function(r) (r("ActKeys") & "").StartsWith("113:24007:")).
                         Select(Function(r) CInt(r("acpPayNo"))).OrderBy(Function(n) n).ToArray()
        Assert.Equal({2, 3}, payNos(Dtl2.GetSelectDT(113, parDataType:=EnumFun.enuGetDataFlag.Add)))
        Assert.Equal({1, 2, 3}, payNos(Dtl2.GetSelectDT(113, 24007, parDataType:=EnumFun.enuGetDataFlag.Edit)))
        Assert.Equal({1}, payNos(Dtl2.GetSelectDT(113, 24007)))
    End Sub

    <Fact>
    Public Sub AYearAndNumberFindOnlyThatYearsBatchAndYearZeroMeansAnyYear()
        ' Batch 24014 exists in 112 and in 113, each with a line 1.
        For Each year As Integer In {112, 113}
            Main2.InsertData(year, 24014)
            Dtl2.InsertData(year, 24014, "1")
        Next

        Assert.Equal(113, CInt(Dtl2.GetSelectDT(113, 24014).Rows.Cast(Of DataRow).Single()("csmYear")))
        Assert.Equal(113, CInt(Dtl2.GetSelectDT(113, 24014, parDataType:=EnumFun.enuGetDataFlag.Edit).Rows.Cast(Of DataRow).
                                Where(Function(r) (r("csmNo") & "") = "24014").Single()("csmYear")))

        ' Year 0: the keys of the number in every year, and the next year after the highest one.
        Assert.Equal({112, 113}, Dtl2.GetPrimaryKeyDataDT(0, 24014).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("csmYear"))).OrderBy(Function(y) y))
        Assert.Equal("114", Dtl2.GetMaxPKCode(0, 24014))
        Assert.Equal("114", Main2.GetMaxPKCode(0, 24014))
    End Sub

    <Fact>
    Public Sub ReadsInsideThePagesTransactionLeaveItOpen()
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Main2.InsertData(113, 24015, parCsmMemo:="交易中", parSqlCn:=cn, parSqlTrans:=trans)
            Dtl2.InsertData(113, 24015, "1", parSqlCn:=cn, parSqlTrans:=trans)

            ' Given the connection with its transaction, or the transaction alone, each read runs on them and leaves them open.
            Assert.Equal("交易中", Main2.GetSelectDT(113, 24015, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("csmMemo"))
            Assert.Equal("交易中", Main2.GetSelectDT(113, 24015, parSqlTrans:=trans).Rows(0)("csmMemo"))
            Assert.Equal(1, Main2.GetPrimaryKeyDataDT(113, 24015, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, Dtl2.GetPrimaryKeyDataDT(113, 24015, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM cashDtl2 WHERE csmYear = 113 AND csmNo = 24015")))
    End Sub

    <Fact>
    Public Sub NewBatchNumbersFollowTheYearsHighestAndAClashIsRenumbered()
        ' No batch in year 124 yet: the first number, padded to BatchNumLen (4), with or without the year in front.
        Assert.Equal("0001", BatchFun.GetNewCsmBatchNo(124))
        Assert.Equal("1240001", BatchFun.GetNewCsmBatchNo(124, True))

        Main2.InsertData(124, 24011, parCsmBatchNo:="1240007")
        Main2.InsertData(124, 24012, parCsmBatchNo:="1240003")
        Assert.Equal("1240008", BatchFun.GetNewCsmBatchNo(124, True))

        ' 24012 asks for the number 24011 holds: inside the page's transaction it gets the next one, saved at once.
        Dim batchNo As String = "1240007"
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("1", BatchFun.ChkCsmBatchNo(batchNo, 124, 24012, True, True, cn, trans))
            trans.Commit()
        End Using
        Assert.Equal("1240008", batchNo)
        Assert.Equal("1240008", Db.Value("SELECT csmBatchNo FROM cashMain2 WHERE csmYear = 124 AND csmNo = 24012"))

        ' A record's own number is no clash; a number another record holds is, and a free number is kept.
        Assert.Null(BatchFun.ChkExistCsmBatchNo("1240008", 24012, 124))
        Assert.Equal(24012, CInt(BatchFun.ChkExistCsmBatchNo("1240008", 24011, 124)))
        batchNo = "1240020"
        Assert.Equal("0", BatchFun.ChkCsmBatchNo(batchNo, 124, 24011, True, True))
        Assert.Equal("1240020", batchNo)

        ' No number at all counts as taken: a new one is drawn and saved.
        batchNo = ""
        Assert.Equal("1", BatchFun.ChkCsmBatchNo(batchNo, 124, 24011, True, True))
        Assert.Equal("1240009", batchNo)
        Assert.Equal("1240009", Db.Value("SELECT csmBatchNo FROM cashMain2 WHERE csmYear = 124 AND csmNo = 24011"))
    End Sub

    <Fact>
    Public Sub ApprovalFlagsOfAHeaderAndOfItsLines()
        Main2.InsertData(113, 24004, parCsmMemo:="待審")
        For n As Integer = 1 To 3
            Dtl2.InsertData(113, 24004, CStr(n), parCsdMoney:=100 * n)
        Next

        BatchFun.UpdateCashMain2AccPassFlag(113, 24004, "1", "2024/05/20", "審核員", "2024/05/20 10:11:12", "同意")
        Dim row As DataRow = Main2.GetSelectDT(113, 24004).Rows(0)
        Assert.Equal({"1", "審核員", "同意"}, {row("csmPassFlag"), row("csmPassUser"), row("csmPassMemo")})
        Assert.Equal({#5/20/2024#, #5/20/2024 10:11:12 AM#}, {row("csmPassDate"), row("csmPassDTime")})

        ' Line 2 is rejected by its keys; the others are passed through the page's table of lines.
        BatchFun.UpdateCashDtl2AccPassFlag(113, 24004, 2, "0", "1", "單據不全")
        Dim lines As DataTable = Dtl2.GetSelectDT(113, 24004, parWhereTxt:=" And C2.csdNo <> '2' ")
        For Each line As DataRow In lines.Rows
            line("csmPassFlag") = "1"
            line("csmRejectFlag") = "0"
        Next
        BatchFun.UpdateCashDtl2AccPassFlag(lines)

        Assert.Equal({"1:1:0:", "2:0:1:單據不全", "3:1:0:"}, Enumerable.Range(1, 3).Select(Function(n) Db.Value(
            "SELECT csdNo + ':' + csmPassFlag + ':' + csmRejectFlag + ':' + ISNULL(csmRejectCause, '') FROM cashDtl2 WHERE csmYear = 113 AND csmNo = 24004 AND csdNo = @p0", CStr(n))))
    End Sub

    <Fact>
    Public Sub RecountCountsAndSumsTheLinesThatWereNotRejected()
        Main2.InsertData(113, 24005, parCsmCnt:=9, parCsmMoney:=9999)
        Dtl2.InsertData(113, 24005, "1", parCsdMoney:=120.5)
        Dtl2.InsertData(113, 24005, "2", parCsmRejectFlag:="0", parCsdMoney:=200)
        Dtl2.InsertData(113, 24005, "3", parCsmRejectFlag:="1", parCsdMoney:=300)

        BatchFun.UpdteCashMain2DataCntAndMoney(113, 24005)

        Dim row As DataRow = Main2.GetSelectDT(113, 24005).Rows(0)
        Assert.Equal(2, CInt(row("csmCnt")))
        Assert.Equal(320.5D, CDec(row("csmMoney")))
    End Sub

    <Fact>
    Public Sub ReloadBringsTheLinesInLineWithTheBatchsApprovedVouchers()
        AddCase(24006)
        AddVoucher(24006, 1, 100, "0106")
        AddVoucher(24006, 2, 200, "0106")
        AddVoucher(24006, 3, 300, "0106")
        AddVoucher(24006, 4, 400, "0999")
        AddVoucher(24006, 5, 500, "0106", passFlag:="0")
        ' Line 1: its voucher's amount changed; line 2: its voucher is gone; line 3 unchanged; payment 3 has no line yet.
        Dtl2.InsertData(113, 24006, "1", parCsmPassFlag:="1", parCsmSourKeys:=Keys(24006, 1), parCsdMoney:=90)
        Dtl2.InsertData(113, 24006, "2", 1, parCsmSourKeys:=Keys(24006, 9), parCsdMoney:=50)
        Dtl2.InsertData(113, 24006, "3", 1, parCsmSourKeys:=Keys(24006, 2), parCsdMoney:=200)

        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            BatchFun.ReLoadCashDtl2Data(113, 24006, "0106", cn, trans)
            trans.Commit()
        End Using

        Dim lines = Dtl2.GetSelectDT(113, 24006, parOrderTxt:="C2.csdNo").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"1", "3", "4"}, lines.Select(Function(r) CStr(r("csdNo"))))
        Assert.Equal({Keys(24006, 1), Keys(24006, 2), Keys(24006, 3)}, lines.Select(Function(r) CStr(r("csmSourKeys"))))
        Assert.Equal({100D, 200D, 300D}, lines.Select(Function(r) CDec(r("csdMoney"))))
        Assert.Equal("1", lines(0)("csmPassFlag"))
    End Sub

    <Fact>
    Public Sub ReloadWithoutAConnectionWritesEveryLine()
        AddCase(24013)
        AddVoucher(24013, 1, 110, "0113")
        AddVoucher(24013, 2, 220, "0113")

        ' No connection given: each line is written on a connection of its own.
        BatchFun.ReLoadCashDtl2Data(113, 24013, "0113")

        Dim lines = Dtl2.GetSelectDT(113, 24013, parOrderTxt:="C2.csdNo").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"1:" & Keys(24013, 1), "2:" & Keys(24013, 2)}, lines.Select(Function(r) r("csdNo") & ":" & r("csmSourKeys")))
        Assert.Equal({110D, 220D}, lines.Select(Function(r) CDec(r("csdMoney"))))
    End Sub

    ''' <summary>Travel case 113/acmNo (kind Trl1).</summary>
    Private Shared Sub AddCase(ByVal acmNo As Integer)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum, acmMemo) VALUES (113, @p0, 'Trl1', @p1, N'出差')", acmNo, "W" & acmNo)
    End Sub

    ''' <summary>Payment 113/payNo of the case, in payment group groupNo, with one voucher line of the amount.</summary>
    Private Shared Sub AddVoucher(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal money As Decimal, ByVal groupNo As String,
                                  Optional ByVal planCode As String = Nothing, Optional ByVal outlayCode As String = Nothing, Optional ByVal passFlag As String = "1")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpGroupNo) VALUES (113, @p0, 113, @p1, @p2, @p3)", acmNo, payNo, passFlag, groupNo)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvOutlayYear, acvPlanCode, acvOutlayCode) " &
                "VALUES (113, @p0, 113, @p1, 1, 0, 0, 0, 0, 1, @p2, 113, @p3, @p4)", acmNo, payNo, money, planCode, outlayCode)
    End Sub

    ''' <summary>The voucher-line key a batch line keeps in csmSourKeys.</summary>
    Private Shared Function Keys(ByVal acmNo As Integer, ByVal payNo As Integer) As String
        Return "113:" & acmNo & ":1:0:0:0:0:113:" & payNo & ":1:0:0:0"
    End Function
End Class
