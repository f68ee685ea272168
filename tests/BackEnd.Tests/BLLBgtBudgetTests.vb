Imports DB.Budget.DAT

''' <summary>
''' Tests in the "Database" collection run one at a time, because xUnit never runs the tests of one
''' collection in parallel with each other.
''' </summary>
<Collection("Database")>
Public Class BLLBgtBudgetTests
    ''' <summary>
    ''' Fills a table from SQL text that the code under test builds, so a test can run that text
    ''' itself; SqlDataAdapter.Fill opens the closed connection and closes it again afterwards.
    ''' </summary>
    Private Shared Function Table(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        ' The connection and the adapter share one Using, so both are disposed even when Fill
        ' throws on bad SQL text.
        Using cn = Db.Connection(), da As New SqlDataAdapter(sql, cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Proposal 113/21001 goes through insert, read, an update that renumbers it, and delete; each
    ''' write is expected to return "Y".
    ''' </summary>
    <Fact>
    Public Sub BudgetProposalIsInsertedReadUpdatedAndDeleted()
        ' The date goes in as the text "2024/03/01" and is read back below as a Date. Teacher
        ' code, source and accounting keys are set here so the update can show which fields it
        ' clears.
        Assert.Equal("Y", BLLBgtBudgetSet.InsertData(113, 21001, parBgsDate:="2024/03/01", parBgsTeaCode:="T21", parBgsOutlayYear:=113,
                                                     parBgsBgtSourceCode:="S21", parBgsKind:="1", parBgsTotal:=15000, parBgsMemo:="提案一", parAcmYear:=113, parAcmNo:=21001))
        ' Rows(0) throws when the read finds nothing, so this line also fails the test if the
        ' insert stored no row.
        Dim row As DataRow = BLLBgtBudgetSet.GetSelectData(113, 21001).Rows(0)
        Assert.Equal("提案一", row("bgsMemo"))
        Assert.Equal(15000D, CDec(row("bgsTotal")))
        ' The value is compared to a Date, so the column must come back typed as a date, not as
        ' the text that was passed in.
        Assert.Equal(New Date(2024, 3, 1), row("bgsDate"))

        ' An update writes every field: the ones left out become null. The old number moves the row to the new one.
        Assert.Equal("Y", BLLBgtBudgetSet.UpdateData(113, 21004, parBgsDate:="2024/03/05", parBgsKind:="2", parBgsTotal:=18000, parBgsMemo:="提案一改", parOldBgsNo:=21001))
        ' The old key 21001 must now find nothing, so the update moved the row rather than writing
        ' a second one beside it.
        Assert.Equal(0, BLLBgtBudgetSet.GetSelectData(113, 21001).Rows.Count)
        row = BLLBgtBudgetSet.GetSelectData(113, 21004).Rows(0)
        Assert.Equal("提案一改", row("bgsMemo"))
        Assert.Equal(18000D, CDec(row("bgsTotal")))
        Assert.Equal("2", row("bgsKind"))
        Assert.True(IsDBNull(row("bgsTeaCode")))

        ' The delete uses the new number 21004; after it, both keys find nothing.
        Assert.Equal("Y", BLLBgtBudgetSet.DeleteData(113, 21004))
        Assert.Equal(0, BLLBgtBudgetSet.GetSelectData(113, 21004).Rows.Count)
    End Sub

    ''' <summary>
    ''' Two budget lines are written under proposal 21002, and the checks show that deleting one
    ''' leaves the other.
    ''' </summary>
    <Fact>
    Public Sub BudgetLineIsInsertedReadUpdatedAndDeletedAlone()
        BLLBgtBudget.InsertData(113, 21001, parBgtDepCode:="D21", parBgtPlanCode:="P21", parBgtMoney:=3000, parBgtMemo:="甲", parBgsNo:=21002)
        BLLBgtBudget.InsertData(113, 21002, parBgtPlanCode:="P21", parBgtMoney:=4000, parBgsNo:=21002)
        Dim row As DataRow = BLLBgtBudget.GetSelectData(113, 21001).Rows(0)
        Assert.Equal("甲", row("bgtMemo"))
        Assert.Equal(3000D, CDec(row("bgtMoney")))

        ' UpdateData is called on a new instance, while insert, select and delete are called on
        ' the type itself.
        Assert.Equal("Y", New BLLBgtBudget().UpdateData(113, 21001, parBgtDepCode:="D21", parBgtPlanCode:="P22", parBgtMoney:=3500, parBgsNo:=21002))
        row = BLLBgtBudget.GetSelectData(113, 21001).Rows(0)
        Assert.Equal("P22", row("bgtPlanCode"))
        Assert.Equal(3500D, CDec(row("bgtMoney")))
        ' The memo "甲" was not passed to the update and comes back null, the same rule the
        ' proposal update follows.
        Assert.True(IsDBNull(row("bgtMemo")))

        ' Only the named line goes; the other line of the year stays.
        Assert.Equal("Y", BLLBgtBudget.DeleteData(113, 21001))
        Assert.Equal(0, BLLBgtBudget.GetSelectData(113, 21001).Rows.Count)
        Assert.Equal(4000D, CDec(BLLBgtBudget.GetSelectData(113, 21002).Rows(0)("bgtMoney")))
    End Sub

    ''' <summary>
    ''' Three inserts and three reads share one connection and one transaction; only the commit at
    ''' the end makes the rows visible to other connections.
    ''' </summary>
    <Fact>
    Public Sub ReadsInsideTheCallersTransactionLeaveItOpen()
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The write methods take the connection and transaction as parSqlCn and parSqlTrans,
            ' while the reads below take them as parCn and parTrans.
            BLLBgtBudgetSet.InsertData(113, 21051, parBgsTotal:=5000, parSqlCn:=cn, parSqlTrans:=trans)
            BLLBgtBudget.InsertData(113, 21051, parBgtMoney:=5000, parBgsNo:=21051, parSqlCn:=cn, parSqlTrans:=trans)
            BLLBgtMonth.InsertData(113, 21051, 5, 1200, parSqlCn:=cn, parSqlTrans:=trans)
            ' Each read runs inside the same transaction, so it sees rows the transaction has
            ' written but not yet committed.
            Assert.Equal(5000D, CDec(BLLBgtBudgetSet.GetSelectData(113, 21051, parCn:=cn, parTrans:=trans).Rows(0)("bgsTotal")))
            Assert.Equal(5000D, CDec(BLLBgtBudget.GetSelectData(113, 21051, parCn:=cn, parTrans:=trans).Rows(0)("bgtMoney")))
            Assert.Equal(1200D, CDec(BLLBgtMonth.GetSelectData(113, 21051, parCn:=cn, parTrans:=trans).Rows(0)("bgtmMoney")))
            ' Commit throws if the transaction has already ended, so passing this line shows the
            ' three reads left it open.
            trans.Commit()
        End Using
        ' This runs on a new connection after the Using has closed the first one, so the month row
        ' counts only if the commit kept it.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM bgtMonth WHERE bgtYear = 113 AND bgtNo = 21051")))
    End Sub

    <Fact>
    Public Sub DeletingWithoutAKeyRemovesNothing()
        BLLBgtBudget.InsertData(113, 21009, parBgtMoney:=900)
        ' An empty year and number are sent as null, which matches no row.
        Assert.Equal("Y", BLLBgtBudget.DeleteData())
        ' The row is still there even though the delete returned "Y", so the result alone does not
        ' say whether any rows were removed.
        Assert.Equal(1, BLLBgtBudget.GetSelectData(113, 21009).Rows.Count)
    End Sub

    <Fact>
    Public Sub MonthlyAllocationIsInsertedReadUpdatedAndDeleted()
        BLLBgtMonth.InsertData(113, 21003, 1, 500)
        BLLBgtMonth.InsertData(113, 21003, 2, 700)
        ' Month 1 changes from 500 to 800; month 2 stays at 700.
        Assert.Equal("Y", New BLLBgtMonth().UpdateData(113, 21003, 1, 800))
        ' The order text "bgtmMonth" puts month 1 in row 0 and month 2 in row 1, which the two
        ' checks below rely on.
        Dim dt As DataTable = BLLBgtMonth.GetSelectData(113, 21003, parOrderTxt:="bgtmMonth")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(800D, CDec(dt.Rows(0)("bgtmMoney")))
        Assert.Equal(700D, CDec(dt.Rows(1)("bgtmMoney")))

        Assert.Equal("Y", BLLBgtMonth.DeleteData(113, 21003, 1))
        ' No order text is passed here; with one row left, the order cannot matter.
        dt = BLLBgtMonth.GetSelectData(113, 21003)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(2, CInt(dt.Rows(0)("bgtmMonth")))
    End Sub

    ''' <summary>
    ''' The code tables are seeded with keys ending in Q, so the joined names can only come from
    ''' this test's rows.
    ''' </summary>
    <Fact>
    Public Sub BudgetQueriesJoinTheCodeNames()
        Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('S21Q', N'來源二一')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D21Q', N'會計室二一'), ('W21Q', N'執行組二一')")
        ' Plan and outlay codes are keyed by code version '113', the same value as the budget year
        ' used below.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'P21Q', N'計畫二一')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'O21Q', N'科目二一')")
        BLLBgtBudgetSet.InsertData(113, 21011, parBgsOutlayYear:=113, parBgsBgtSourceCode:="S21Q", parBgsTotal:=6000)
        BLLBgtBudget.InsertData(113, 21011, parBgtDepCode:="D21Q", parBgtWorkUnitNo:="W21Q", parBgtOutlayYear:=113, parBgtPlanCode:="P21Q",
                                parBgtOutlayCode:="O21Q", parBgtBgtSourceCode:="S21Q", parBgtMoney:=6000, parBgsNo:=21011)
        ' Months 3 and 4 hold 2500 and 3500, which add up to the line's 6000.
        BLLBgtMonth.InsertData(113, 21011, 3, 2500)
        BLLBgtMonth.InsertData(113, 21011, 4, 3500)

        ' The query filters by year, outlay year and source code; orgName comes from the
        ' codBgtOrigin row seeded above.
        Dim dt As DataTable = BudgetDT.GetBudgetSetDT(parYear:=113, parOulYear:=113, parBudgetCode:="S21Q")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("來源二一", dt.Rows(0)("orgName"))
        ' A condition on the budget lines (B.) joins them in.
        Assert.Equal(21011, CInt(BudgetDT.GetBudgetSetDT(parYear:=113, parWhereTxt:=" And B.bgtPlanCode = 'P21Q' ").Rows(0)("bgsNo")))

        ' The filter is a two-dimensional array with one row per condition: column 0 holds the
        ' column name and column 1 the value to match.
        Dim where(0, 1) As Object
        where(0, 0) = "bgtOutlayCode"
        where(0, 1) = "O21Q"
        ' The proposal number is passed here as the text "21011", not as the integer the insert
        ' methods take.
        dt = BudgetDT.GetbgtBudgetDT(parYear:=113, parBgsNo:="21011", parWhereTxt:=where)
        Assert.Equal(1, dt.Rows.Count)
        ' bgtDepName and dptName both come from codDepartName, one through the line's department
        ' D21Q and one through its work unit W21Q.
        Assert.Equal("會計室二一", dt.Rows(0)("bgtDepName"))
        Assert.Equal("執行組二一", dt.Rows(0)("dptName"))
        Assert.Equal("計畫二一", dt.Rows(0)("plnPlanName"))
        Assert.Equal("科目二一", dt.Rows(0)("oulOutlayName"))
        Assert.Equal("來源二一", dt.Rows(0)("orgName"))

        dt = BudgetDT.GetbgtMonthDT(parYear:=113, parBgsNo:="21011")
        Assert.Equal(2, dt.Rows.Count)
        ' Compute sums the month column over the returned rows: 2500 + 3500 = 6000.
        Assert.Equal(6000D, CDec(dt.Compute("Sum(bgtmMoney)", "")))
    End Sub

    <Fact>
    Public Sub NextNumbersStartAtTheInitialValueThenFollowTheHighest()
        ' Year 121 has no other rows, so each first number equals the initial value passed in.
        Assert.Equal("21001", GetBudgetVal.GetBudgetSetNo(121, 21001))
        Assert.Equal("21001", GetBudgetVal.GetBgtBudgetNo(121, 21001))
        BLLBgtBudgetSet.InsertData(121, 21005)
        BLLBgtBudget.InsertData(121, 21007)
        Assert.Equal("21006", GetBudgetVal.GetBudgetSetNo(121, 21001))
        Assert.Equal("21008", GetBudgetVal.GetBgtBudgetNo(121, 21001))
    End Sub

    ''' <summary>
    ''' The carry SQL writes new visa lines copied from the lines of case 113/21021, which it finds
    ''' through the word number W021-6.
    ''' </summary>
    <Fact>
    Public Sub CarryReserveSqlWritesOneVisaLinePerLineOfTheUnit()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 21021, 'W021-6')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvMoney, acvMemo) VALUES " &
                "(113, 21021, 5, 113, 'P21', 113, 'O21', 'S21', 'K1', 1200, N'甲''項'), (113, 21021, 6, 113, 'P21', NULL, 'O22', NULL, 'K2', 800, NULL)")

        ' GetCarryReserveSql only builds the text; the test runs it itself.
        Dim sql As String = CarryDataMDL.GetCarryReserveSql(113, "W021-6")
        Db.Exec(sql)

        ' acvNo < 5 leaves out the two source lines and keeps only the written copies; ordering by
        ' money puts the 1200 copy first.
        Dim dt As DataTable = Table("SELECT acvNo, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvOutlayYear, acvBgtKindSet FROM actVisa WHERE acmYear = 113 AND acmNo = 21021 AND acvNo < 5 ORDER BY acvMoney DESC")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(1200D, CDec(dt.Rows(0)("acvMoney")))
        ' The quote inside the memo survives the trip through the built SQL text.
        Assert.Equal("甲'項", dt.Rows(0)("acvMemo"))
        Assert.Equal("S21", dt.Rows(0)("acvBgtSourceCode"))
        Assert.Equal("K1", dt.Rows(0)("acvAccKind"))
        Assert.Equal("0", dt.Rows(0)("acvBgtKindSet"))
        ' Nulls in the source stay null in the copy, except the memo, which comes back as an empty
        ' string.
        Assert.True(IsDBNull(dt.Rows(1)("acvBgtSourceCode")))
        Assert.True(IsDBNull(dt.Rows(1)("acvOutlayYear")))
        Assert.Equal("", dt.Rows(1)("acvMemo"))
        Assert.Equal("K2", dt.Rows(1)("acvAccKind"))
    End Sub

    ''' <summary>
    ''' A second save for the same case replaces the first reason instead of adding a row, and a
    ''' delete then removes it.
    ''' </summary>
    <Fact>
    Public Sub CarryOverReasonIsReplacedThenDeleted()
        Dim carry As New CarryDataMDL
        carry.UpdateCarryOverReason("W021-7", 113, 21031, 0, "第一次")
        carry.UpdateCarryOverReason("W021-7", 113, 21031, 0, "第二次")
        ' The count and the latest reason are joined into one string, so one check shows a single
        ' row that holds the second text.
        Assert.Equal("1:第二次", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) + ':' + MAX(acmReason) FROM actExtraDtl WHERE acmYear = 113 AND acmNo = 21031"))
        ' The reason argument is Nothing on delete, and the count below shows the row is still
        ' removed.
        carry.DeleteCarryOverReason("W021-7", 113, 21031, 0, Nothing)
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actExtraDtl WHERE acmYear = 113 AND acmNo = 21031")))
    End Sub

    ''' <summary>
    ''' Case 113/21041 is passed ('1') and has two lines; only the line with money left unpaid is
    ''' listed.
    ''' </summary>
    <Fact>
    Public Sub ReserveListShowsOnlyPassedLinesWithMoneyUnpaid()
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D21R', N'保留組二一')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmPassFlag, acmMemo) VALUES (113, 21041, 'W021-8', 'D21R', '1', N'保留案')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvMoney) VALUES (113, 21041, 1, 'P21', 1000), (113, 21041, 2, 'P21', 500)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney) VALUES " &
                "(113, 21041, 113, 1, 1, 0, 0, 0, 0, 1, 300, 50), (113, 21041, 113, 1, 2, 0, 0, 0, 0, 1, 500, NULL)")

        Dim dt As DataTable = Table(New BudgetData().GetReserveSql(113, parAcmWordNum:="W021-8"))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, CInt(dt.Rows(0)("acvNo")))
        Assert.Equal(350D, CDec(dt.Rows(0)("TotalPaid")))
        Assert.Equal(650D, CDec(dt.Rows(0)("TotalMoneyUnPaid")))
        Assert.Equal("保留組二一", dt.Rows(0)("dptName"))
        Assert.Equal("保留案", dt.Rows(0)("acmMemo"))
    End Sub
End Class
