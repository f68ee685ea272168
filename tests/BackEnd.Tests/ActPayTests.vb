Imports DB.ActPay.DAT

''' <summary>Part 031 (pay records of a case and their visa lines): acmNo 31001 to 31999 in year 113.</summary>
<Collection("Database")>
Public Class ActPayTests
    ''' <summary>
    ''' Turns one column of every row into an Integer array in the table's row order, so tests can
    ''' compare keys and sort results in a single assert. CInt on a DBNull cell throws, so it only
    ''' suits columns the query always fills.
    ''' </summary>
    Private Shared Function Ints(ByVal dt As DataTable, ByVal column As String) As Integer()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(column))).ToArray()
    End Function

    ''' <summary>
    ''' Runs one pay through its whole life on case 31001. Each step reads what the one before left
    ''' behind, so the order of the blocks matters: insert, read, update, read in a rolled-back
    ''' transaction, then delete.
    ''' </summary>
    <Fact>
    Public Sub PayInsertReadUpdateDelete()
        ' Pays 1 and 2 share prior pay number 7 and so form one batch, while pay 3 gets no prior
        ' pay number. This first insert sets every optional column so the read below can check
        ' that each one comes back as written.
        Assert.Equal("Y", ActPay.InsertData(113, 31001, 113, 1, parAcpPayMonth:=5, parAcpPayDay:=20, parAcpMarkDate:="2024/05/20",
                                            parAcpMoney:=1200.5, parAcpMemo:="第一次付款", parAcpPayName:="王小明", parAcpPayNoPrv:=7))
        Assert.Equal("Y", ActPay.InsertData(113, 31001, 113, 2, parAcpMoney:=300, parAcpPayNoPrv:=7))
        ' No parAcpPayNoPrv is given here, so pay 3 sits outside batch 7 and is removed later by
        ' its own pay number.
        Assert.Equal("Y", ActPay.InsertData(113, 31001, 113, 3, parAcpMoney:=50))

        ' The pay number given to the read is the prior pay number that groups the rows of one payment.
        Dim batch As DataTable = ActPay.GetSelectData(113, 31001, 113, 7, parOrderTxt:="acpPayNo")
        ' Sorting on acpPayNo gives {1, 2}: the two pays of batch 7. Pay 3 is left out because it
        ' has no prior pay number of 7.
        Assert.Equal({1, 2}, Ints(batch, "acpPayNo"))
        Dim row As DataRow = batch.Rows(0)
        Assert.Equal({"第一次付款", "王小明"}, {row("acpMemo"), row("acpPayName")})
        ' The money comes back as the exact decimal 1200.5, so the column keeps the fraction and
        ' does not round it.
        Assert.Equal(1200.5D, CDec(row("acpMoney")))
        ' The mark date was passed as a slash-separated string and is read back as a typed date.
        Assert.Equal(New Date(2024, 5, 20), CDate(row("acpMarkDate")))
        Assert.Equal({5, 20}, {CInt(row("acpPayMonth")), CInt(row("acpPayDay"))})
        ' The insert gave no pass flag, so the column stays NULL.
        Assert.True(IsDBNull(row("acpPassFlag")))
        ' With only the year and case number, the read drops the pay filter and returns all three
        ' pays.
        Assert.Equal(3, ActPay.GetSelectData(113, 31001).Rows.Count)

        ' Without old key values the row is edited in place, every column written; with them it moves.
        Assert.Equal("Y", ActPay.UpdateData(113, 31001, 113, 1, parAcpMoney:=1000, parAcpMemo:="改列", parAcpPassFlag:="1", parAcpPayNoPrv:=7))
        ' Passing parOldAcpPayNo:=2 makes the update find pay 2 and rewrite it as pay 4 under
        ' prior pay number 8. After this, batch 7 holds only pay 1.
        Assert.Equal("Y", ActPay.UpdateData(113, 31001, 113, 4, parAcpMoney:=280, parAcpPayNoPrv:=8, parOldAcpPayNo:=2))
        ' Single() proves that batch 7 now has exactly one row, because the moved pay left it.
        row = ActPay.GetSelectData(113, 31001, 113, 7).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"改列", "1"}, {row("acpMemo"), row("acpPassFlag")})
        Assert.Equal(1000D, CDec(row("acpMoney")))
        ' The payee name and pay month were set at insert but not passed to the update. They are
        ' now NULL, which shows that the update writes every column instead of only the ones
        ' given.
        Assert.True(IsDBNull(row("acpPayName")) AndAlso IsDBNull(row("acpPayMonth")))
        ' The moved pay is found under its new prior pay number 8 and carries its new number 4.
        Assert.Equal({4}, Ints(ActPay.GetSelectData(113, 31001, 113, 8), "acpPayNo"))

        ' Inside the caller's transaction the insert waits for the caller, who rolls it back here.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The connection and transaction go in together, so the insert runs inside the test's
            ' transaction and is not committed on its own.
            Assert.Equal("Y", ActPay.InsertData(113, 31001, 113, 5, parAcpPayNoPrv:=9, parSqlCn:=cn, parSqlTrans:=trans))
            trans.Rollback()
        End Using
        ' After the rollback nothing is left under prior pay 9. This proves the insert depended
        ' entirely on the caller's transaction.
        Assert.Equal(0, ActPay.GetSelectData(113, 31001, 113, 9).Rows.Count)

        ' Delete takes the prior pay number, or the pay number of a row that has none.
        Assert.Equal("Y", ActPay.DeleteData(113, 31001, 113, 7))
        ' Pay 3 has no prior pay number, so only its pay number 3 can reach it. Deleting by 7
        ' before this line already removed pay 1.
        Assert.Equal("Y", ActPay.DeleteData(113, 31001, 113, 3))
        ' Pay 4 is the only row left: pay 1 went with batch 7, pay 3 went here, and pay 2 had
        ' become pay 4.
        Assert.Equal({4}, Ints(ActPay.GetSelectData(113, 31001), "acpPayNo"))
        ' Deleting batch 8 removes pay 4, which leaves the case with no pays.
        Assert.Equal("Y", ActPay.DeleteData(113, 31001, 113, 8))
        Assert.Equal(0, ActPay.GetSelectData(113, 31001).Rows.Count)
    End Sub

    ''' <summary>
    ''' ActPay1 rows take one more key than ActPay rows: a part pay number after the pay number.
    ''' Here that is part 1 of pay 1 on case 31002.
    ''' </summary>
    <Fact>
    Public Sub PartPayInsertReadUpdateDelete()
        ' acpPayYear1 is given as 114, a year different from the case year 113, so the read can
        ' tell the two year columns apart.
        Assert.Equal("Y", ActPay1.InsertData(113, 31002, 113, 1, 1, parAcpPayYear1:=114, parAcpMarkDate:="2024/06/03",
                                             parAcpMoney:=450.25, parAcpMemo:="分批付款", parAcpPayNoPrv:=3))
        ' Reading with all five key values pins down the single part pay.
        Dim row As DataRow = ActPay1.GetSelectData(113, 31002, 113, 1, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal("分批付款", row("acpMemo"))
        Assert.Equal(450.25D, CDec(row("acpMoney")))
        Assert.Equal({114, 3}, {CInt(row("acpPayYear1")), CInt(row("acpPayNoPrv"))})
        Assert.Equal(New Date(2024, 6, 3), CDate(row("acpMarkDate")))

        ' parOldAcpPayNo1:=1 moves part 1 to part 2 and rewrites its columns in the same call.
        Assert.Equal("Y", ActPay1.UpdateData(113, 31002, 113, 1, 2, parAcpMoney:=400, parAcpMemo:="改第二批", parAcpPayNoPrv:=3, parOldAcpPayNo1:=1))
        ' The old key finds nothing after the move.
        Assert.Equal(0, ActPay1.GetSelectData(113, 31002, 113, 1, 1).Rows.Count)
        row = ActPay1.GetSelectData(113, 31002, 113, 1, 2).Rows(0)
        Assert.Equal("改第二批", row("acpMemo"))
        Assert.Equal(400D, CDec(row("acpMoney")))
        ' acpPayYear1 was not passed to the update, so it is now NULL. The part pay update writes
        ' every column, just as the pay update does.
        Assert.True(IsDBNull(row("acpPayYear1")))

        ' Deleting needs the full five-value key, which ends in the new part number 2.
        Assert.Equal("Y", ActPay1.DeleteData(113, 31002, 113, 1, 2))
        Assert.Equal(0, ActPay1.GetSelectData(113, 31002).Rows.Count)
    End Sub

    ''' <summary>
    ''' The positional keys of a visa line are year, case, pay year, pay number, acvNo, acmNo1,
    ''' acvNo1, acmNo2, acvNo2 and acvSubNo. The two lines here differ only in sub number and prior
    ''' pay number.
    ''' </summary>
    <Fact>
    Public Sub PayVisaLineInsertReadUpdateDelete()
        Assert.Equal("Y", ActPayVisa.InsertData(113, 31003, 113, 1, 2, 1, 1, 1, 1, 1, parAcmNoPrv:=31003, parAcvPlanCode:="P031",
                                                parAcvOutlayYear:=113, parAcvMoney:=800.75, parAcvAdjustMoney:=20, parAcvMemo:="文具", parAcpPayNoPrv:=4))
        Assert.Equal("Y", ActPayVisa.InsertData(113, 31003, 113, 1, 2, 1, 1, 1, 1, 2, parAcvMoney:=100, parAcpPayNoPrv:=5))

        ' The fifth argument 4 matches only the line inserted with prior pay number 4. That is why
        ' Single() finds one row out of the two.
        Dim row As DataRow = ActPayVisa.GetSelectData(113, 31003, 113, 1, 4).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P031", "文具"}, {row("acvPlanCode"), row("acvMemo")})
        Assert.Equal({800.75D, 20D}, {CDec(row("acvMoney")), CDec(row("acvAdjustMoney"))})
        Assert.Equal({1, 113, 31003}, {CInt(row("acvSubNo")), CInt(row("acvOutlayYear")), CInt(row("acmNoPrv"))})
        ' Filtering on acvNo 2 alone returns both sub lines, numbers 1 and 2.
        Assert.Equal({1, 2}, Ints(ActPayVisa.GetSelectData(113, 31003, parAcvNo:=2), "acvSubNo"))

        Assert.Equal("Y", ActPayVisa.UpdateData(113, 31003, 113, 1, 2, 1, 1, 1, 1, 3, parAcvMoney:=120, parAcvMemo:="改列", parAcpPayNoPrv:=5, parOldAcvSubNo:=2))
        ' Prior pay number 5 still picks out just the moved line, since the update passed 5 again.
        row = ActPayVisa.GetSelectData(113, 31003, parAcpPayNoPrv:=5).Rows.Cast(Of DataRow).Single()
        Assert.Equal(3, CInt(row("acvSubNo")))
        Assert.Equal("改列", row("acvMemo"))
        Assert.Equal(120D, CDec(row("acvMoney")))

        Assert.Equal("Y", ActPayVisa.DeleteData(113, 31003, 113, 1, 2, 1, 1, 1, 1, 1))
        ' The second delete uses the new sub number 3. The old number 2 no longer exists.
        Assert.Equal("Y", ActPayVisa.DeleteData(113, 31003, 113, 1, 2, 1, 1, 1, 1, 3))
        Assert.Equal(0, ActPayVisa.GetSelectData(113, 31003).Rows.Count)
    End Sub

    ''' <summary>
    ''' Settlement lines in ActPayVisa1 add two keys after acvSubNo: acpPayNo1 and acvSubNo1. That
    ''' makes twelve positional keys in all.
    ''' </summary>
    <Fact>
    Public Sub PartPayVisaLineInsertReadUpdateDelete()
        Assert.Equal("Y", ActPayVisa1.InsertData(113, 31004, 113, 1, 2, 1, 1, 1, 1, 1, 1, 1, parAcvPlanCode:="P031", parAcvMoney:=300.5,
                                                 parAcvRePayNo:="R1", parAcmNoPrv:=31004, parAcpPayNoPrv:=6, parAcvMemo1:="第一批"))
        ' The fifth argument 6 matches the prior pay number that was given at insert.
        Dim row As DataRow = ActPayVisa1.GetSelectData(113, 31004, 113, 1, 6).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P031", "R1", "第一批"}, {row("acvPlanCode"), row("acvRePayNo"), row("acvMemo1")})
        Assert.Equal(300.5D, CDec(row("acvMoney")))
        Assert.Equal({1, 1, 31004}, {CInt(row("acpPayNo1")), CInt(row("acvSubNo1")), CInt(row("acmNoPrv"))})

        ' parOldAcpPayNo1:=1 moves the settlement line from part pay 1 to part pay 2 and sets the
        ' new money and memo.
        Assert.Equal("Y", ActPayVisa1.UpdateData(113, 31004, 113, 1, 2, 1, 1, 1, 1, 1, 2, 1, parAcvMoney:=250, parAcvMemo1:="改第二批",
                                                 parAcpPayNoPrv:=6, parOldAcpPayNo1:=1))
        ' The line is gone from part pay 1.
        Assert.Equal(0, ActPayVisa1.GetSelectData(113, 31004, parAcpPayNo1:=1).Rows.Count)
        row = ActPayVisa1.GetSelectData(113, 31004, parAcpPayNo1:=2).Rows(0)
        Assert.Equal("改第二批", row("acvMemo1"))
        Assert.Equal(250D, CDec(row("acvMoney")))
        ' The plan code was not passed to the update, so it is now NULL. This settlement update
        ' writes every column as well.
        Assert.True(IsDBNull(row("acvPlanCode")))

        ' The delete must use the new acpPayNo1 of 2.
        Assert.Equal("Y", ActPayVisa1.DeleteData(113, 31004, 113, 1, 2, 1, 1, 1, 1, 1, 2, 1))
        Assert.Equal(0, ActPayVisa1.GetSelectData(113, 31004).Rows.Count)
    End Sub

    <Fact>
    Public Sub VisaLinesStraightUnderTheCaseAreWrittenEditedAndDeletedWithTheirZeroKeyParts()
        ' A line straight under the case has acmNo1, acvNo1, acmNo2 and acvNo2 at 0 (key columns, never NULL).
        Assert.Equal("Y", ActPayVisa.InsertData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1, parAcvMoney:=90, parAcpPayNoPrv:=1))
        ' The settlement line repeats the same zero key parts and adds acpPayNo1 1 and acvSubNo1
        ' 1.
        Assert.Equal("Y", ActPayVisa1.InsertData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcvMoney:=40, parAcpPayNoPrv:=1))
        ' Both updates pass the same zero keys. The money afterwards shows whether each update
        ' found its row.
        Assert.Equal("Y", ActPayVisa.UpdateData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1, parAcvMoney:=80, parAcpPayNoPrv:=1))
        Assert.Equal("Y", ActPayVisa1.UpdateData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcvMoney:=30, parAcpPayNoPrv:=1))

        Dim parts As String() = {"acmNo1", "acvNo1", "acmNo2", "acvNo2"}
        ' Single() here shows that the update changed the zero-keyed row and did not add a second
        ' one.
        Dim line As DataRow = ActPayVisa.GetSelectData(113, 31601, 113, 1).Rows.Cast(Of DataRow).Single()
        ' Each of the four key parts reads back as the number 0, not NULL.
        Assert.Equal({0, 0, 0, 0}, parts.Select(Function(c) CInt(line(c))))
        ' 80 is the updated value, replacing the 90 that was inserted.
        Assert.Equal(80D, CDec(line("acvMoney")))
        line = ActPayVisa1.GetSelectData(113, 31601, 113, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({0, 0, 0, 0}, parts.Select(Function(c) CInt(line(c))))
        ' 30 replaces the 40 that was inserted for the settlement line.
        Assert.Equal(30D, CDec(line("acvMoney")))

        ' The settlement line is deleted before its pay line, the reverse of the order they were
        ' inserted in.
        Assert.Equal("Y", ActPayVisa1.DeleteData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1))
        Assert.Equal("Y", ActPayVisa.DeleteData(113, 31601, 113, 1, 1, 0, 0, 0, 0, 1))
        ' Adding the two counts checks both tables in one assert. The sum is 0 only if each table
        ' is empty.
        Assert.Equal(0, ActPayVisa1.GetSelectData(113, 31601, 113, 1).Rows.Count + ActPayVisa.GetSelectData(113, 31601, 113, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub VisaLinesKeepANegativeAdjustmentAndAReadWithoutAYearFindsNone()
        ' A downward correction is a negative adjustment and is written as given.
        Assert.Equal("Y", ActPayVisa.InsertData(113, 31701, 113, 1, 1, 0, 0, 0, 0, 1, parAcvMoney:=100, parAcvAdjustMoney:=-15, parAcpPayNoPrv:=1))
        ' The stored adjustment is −15 exactly as passed, so no sign or absolute-value change
        ' happens on the way.
        Assert.Equal(-15D, CDec(ActPayVisa.GetSelectData(113, 31701).Rows(0)("acvAdjustMoney")))
        ' The update rewrites the adjustment to −10, which is still negative.
        Assert.Equal("Y", ActPayVisa.UpdateData(113, 31701, 113, 1, 1, 0, 0, 0, 0, 1, parAcvMoney:=100, parAcvAdjustMoney:=-10, parAcpPayNoPrv:=1))
        Assert.Equal(-10D, CDec(ActPayVisa.GetSelectData(113, 31701).Rows(0)("acvAdjustMoney")))
        ' Settlement lines store a negative adjustment just as pay lines do.
        Assert.Equal("Y", ActPayVisa1.InsertData(113, 31701, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcvMoney:=40, parAcvAdjustMoney:=-5, parAcpPayNoPrv:=1))
        Assert.Equal(-5D, CDec(ActPayVisa1.GetSelectData(113, 31701).Rows(0)("acvAdjustMoney")))

        ' The visa line SQL always filters on the year: a read without one finds nothing.
        Assert.Equal(0, ActPayVisa.GetSelectData(parAcmNo:=31701).Rows.Count)
        ' The settlement line read also requires a year and returns no rows without one.
        Assert.Equal(0, ActPayVisa1.GetSelectData(parAcmNo:=31701).Rows.Count)
    End Sub

    ''' <summary>
    ''' All four tables are written and then read on one connection and transaction. The commit at
    ''' the end works only if none of the reads closed that connection.
    ''' </summary>
    <Fact>
    Public Sub ReadsInTheCallersTransactionLeaveItsConnectionOpen()
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The return values are not checked here. The reads below are what prove the inserts
            ' ran.
            ActPay.InsertData(113, 31702, 113, 1, parAcpPayNoPrv:=1, parSqlCn:=cn, parSqlTrans:=trans)
            ActPay1.InsertData(113, 31702, 113, 1, 1, parSqlCn:=cn, parSqlTrans:=trans)
            ActPayVisa.InsertData(113, 31702, 113, 1, 1, 0, 0, 0, 0, 1, parAcpPayNoPrv:=1, parSqlCn:=cn, parSqlTrans:=trans)
            ActPayVisa1.InsertData(113, 31702, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcpPayNoPrv:=1, parSqlCn:=cn, parSqlTrans:=trans)
            ' Reads take the transaction as parTrans, while writes take it as parSqlTrans. Each
            ' read sees rows the transaction has not yet committed.
            Assert.Equal(1, ActPay.GetSelectData(113, 31702, 113, 1, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPay1.GetSelectData(113, 31702, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayVisa.GetSelectData(113, 31702, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            Assert.Equal(1, ActPayVisa1.GetSelectData(113, 31702, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            ' The commit runs after all four reads, so it fails if any of them closed or disposed
            ' the shared connection.
            trans.Commit()
        End Using
        ' Reading without a connection afterwards finds the settlement line, which shows the
        ' commit kept it.
        Assert.Equal(1, ActPayVisa1.GetSelectData(113, 31702).Rows.Count)
    End Sub

    ''' <summary>Case 31101: three visa lines; line 1 paid in pay 1, line 2 prepaid in pay 2 and part of that settled.</summary>
    Private Shared Sub ReadyForPayCase()
        ' Two tests call this seeder. The count check makes every later call return early, so each
        ' seed row is inserted only once.
        If CInt(Db.Value("SELECT COUNT(*) FROM actMain WHERE acmYear = 113 AND acmNo = 31101")) > 0 Then Return
        ' The case month 4 and budget unit D031B come back later on lines that have no budget
        ' month of their own.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmPassFlag, acmWorkUnitNo, acmBgtUnitNo) VALUES (113, 31101, 4, '1', 'D031W', 'D031B')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMoney, acvMemo, acvBgtDepCode, acvGroupPay) " &
                "VALUES (113, 31101, 1, 113, 3, 'P031', 113, 'O031', 'S031', 'K031', 'B031', 1000, N'文具', 'D031V', 'A')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvMoney, acvPrePayFlag, acvGroupPay) VALUES (113, 31101, 2, 113, 6, 500, '1', '')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvGroupPay) VALUES (113, 31101, 3, 100, 'B')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpPayNoPrv) VALUES (113, 31101, 113, 1, '1', 1)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpPayNoPrv) VALUES (113, 31101, 113, 2, '1', 2)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvAdjustMoney, acpPayNoPrv) " &
                "VALUES (113, 31101, 113, 1, 1, 0, 0, 0, 0, 1, 300, 20, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, acvPrePayFlag, acpPayNoPrv) " &
                "VALUES (113, 31101, 113, 2, 2, 0, 0, 0, 0, 1, 200, '1', 2)")
        ' This settlement pays off 150 of the prepaid line. Its prior pay number is 3, which the
        ' flag-1 read below asks for.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acpPayNoPrv) " &
                "VALUES (113, 31101, 113, 2, 2, 0, 0, 0, 0, 1, 1, 1, 150, 3)")
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('K031', N'公務')")
        Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('S031', N'本年度')")
        Db.Exec("INSERT INTO codPlanCode (plnPlanCode, codCodeVer, plnPlanName) VALUES ('P031', '113', N'一般行政')")
        Db.Exec("INSERT INTO codOutlayCode (oulOutlayCode, codCodeVer, oulOutlayName) VALUES ('O031', '113', N'業務費')")
        Db.Exec("INSERT INTO codBizName (BizCode, codCodeVer, bizName) VALUES ('B031', '113', N'行政業務')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D031V', N'會計室')")
    End Sub

    <Fact>
    Public Sub VisaLinesReadyForPayWithPaidAndLeft()
        ReadyForPayCase()
        ' The rows come back as the visa lines of the case, each with sums for pay 1 of year 113.
        Dim dt As DataTable = BaseSQL.GetReadyForPayDT(113, 31101, 0, 113, 1)
        Assert.Equal({1, 2, 3}, Ints(dt, "acvNo"))
        Dim line As DataRow = dt.Rows(0)
        ' TotalPaid is 300 + 20 = 320. VisaMoneyLeft is 1000 − 320 = 680. TotalPayThisTime is also
        ' 320, because pay 1 is the pay asked for.
        Assert.Equal({320D, 680D, 320D}, {CDec(line("TotalPaid")), CDec(line("VisaMoneyLeft")), CDec(line("TotalPayThisTime"))})
        Assert.Equal({"公務", "本年度", "一般行政", "業務費", "行政業務", "會計室"},
                     {line("AccKindName"), line("orgName"), line("PlanName"), line("OulName"), line("BizName"), line("acvBgtDepName")})
        Assert.Equal({113, 3}, {CInt(line("acvBgtYear")), CInt(line("acvBgtMonth"))})
        Assert.Equal("D031B", line("acmBgtUnitNo"))
        ' Line 2 was prepaid in pay 2, not in this pay; line 3 has no pay and takes the case's month.
        line = dt.Rows(1)
        Assert.Equal({200D, 300D, 0D}, {CDec(line("TotalPaid")), CDec(line("VisaMoneyLeft")), CDec(line("TotalPayThisTime"))})
        line = dt.Rows(2)
        ' With no pay line at all, TotalPaid is NULL instead of 0. The whole 100 is left and
        ' nothing is paid this time.
        Assert.True(IsDBNull(line("TotalPaid")))
        Assert.Equal({100D, 0D}, {CDec(line("VisaMoneyLeft")), CDec(line("TotalPayThisTime"))})
        Assert.Equal({113, 4}, {CInt(line("acvBgtYear")), CInt(line("acvBgtMonth"))})
    End Sub

    <Fact>
    Public Sub ReadyForPayTakesPrepaidLinesByTableFlagAndGroup()
        ReadyForPayCase()
        ' Flag 1: the prepaid pay lines, with what their settlements paid and left.
        Dim prepaid As DataRow = BaseSQL.GetReadyForPayDT(113, 31101, 0, 113, 3, "1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({2, 2, 1}, {CInt(prepaid("acvNo")), CInt(prepaid("acpPayNo")), CInt(prepaid("acvSubNo"))})
        ' The settlement paid 150 of the prepaid 200, which leaves 50. This-time is 150 because
        ' the settlement carries prior pay number 3, the number asked for.
        Assert.Equal({150D, 50D, 150D}, {CDec(prepaid("TotalPaid")), CDec(prepaid("VisaMoneyLeft")), CDec(prepaid("TotalPayThisTime"))})
        Assert.Equal(6, CInt(prepaid("acvBgtMonth")))
        ' Flag 2: both kinds; a group keeps its own lines and those of no group.
        Dim both As DataTable = BaseSQL.GetReadyForPayDT(113, 31101, 0, 113, 1, "2", parAcvGroupPay:="A")
        Assert.Equal({1, 2, 2}, Ints(both, "acvNo"))
        ' An acpPayNo of 0 marks the visa-line rows, and 2 marks the prepaid pay line.
        Assert.Equal({0, 0, 2}, Ints(both, "acpPayNo"))
        ' With no group filter, all three visa lines and the prepaid line come back: 4 rows.
        Assert.Equal(4, BaseSQL.GetReadyForPayDT(113, 31101, 0, 113, 1, "2").Rows.Count)
    End Sub

    <Fact>
    Public Sub PriorPayNumbersAndTheNextOne()
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 31201, 113, 1, 1)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 31201, 113, 2, 2)")
        ' Pays 2 and 3 share prior pay number 2, and pay 4 has none.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 31201, 113, 3, 2)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 31201, 113, 4, NULL)")
        ' The part pay brings prior pay number 3, which no pay row has.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 31201, 113, 1, 1, 3)")

        ' The list holds each prior pay number once, largest first. It draws on both pay tables,
        ' collapses the duplicate 2 and leaves out the NULL of pay 4.
        Assert.Equal({3, 2, 1}, Ints(BaseSQL.GetAllActPayNoPrvDT(113, 31201), "acpPayNoPrv"))
        ' The next number is the largest prior pay number 3 plus 1, which gives 4.
        Assert.Equal(4, BaseSQL.GetNewAcpPayNoPrv(113, 31201))
        ' A case without pays has none and starts at 1.
        Assert.Equal(0, BaseSQL.GetAllActPayNoPrvDT(113, 31299).Rows.Count)
        Assert.Equal(1, BaseSQL.GetNewAcpPayNoPrv(113, 31299))
    End Sub

    <Fact>
    Public Sub MixedPayListSumsEachPriorPayNumber()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMoney, acmWorkUnitNo, acmProdKind) VALUES (113, 31301, 'W31301', 900, 'D031M', 'K1')")
        ' Case 31302 names W31301 as its top word number, so its 400 counts toward case 31301.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmMoney) VALUES (113, 31302, 'W31302', 'W31301', 400)")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D031M', N'總務科')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvGroupPay) VALUES (113, 31301, 1, 600, 'A')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvGroupPay) VALUES (113, 31301, 2, 250, 'A')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvGroupPay) VALUES (113, 31301, 3, 50, 'B')")
        For Each p In {(1, 1, 100, 1), (2, 1, 250, 2), (3, 2, 70, 3)}
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney, acpPayName) VALUES (113, 31301, 113, @p0, @p1, @p2, N'廠商甲')", p.Item1, p.Item2, p.Item3)
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNoPrv) VALUES (113, 31301, 113, @p0, @p1, 0, 0, 0, 0, 1, @p2)", p.Item1, p.Item4, p.Item2)
        Next
        ' This part pay adds 30 to batch 2.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMoney) VALUES (113, 31301, 113, 3, 1, 2, 30)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acpPayNoPrv) VALUES (113, 31301, 113, 3, 3, 0, 0, 0, 0, 1, 1, 1, 2)")

        Dim dt As DataTable = BaseSQL.GetActPayMixPayListDT(113, 31301)
        ' The list has one row per prior pay number, largest first.
        Assert.Equal({2, 1}, Ints(dt, "acpPayNoPrv"))
        Dim second As DataRow = dt.Rows(0), first As DataRow = dt.Rows(1)
        ' Batch 2 sums 70 + 30 = 100. Batch 1 sums 100 + 250 = 350.
        Assert.Equal({100D, 350D}, {CDec(second("acpMoney")), CDec(first("acpMoney"))})
        ' Each row shows the largest pay number of its batch: 3 for batch 2, and 2 out of pays 1
        ' and 2 for batch 1.
        Assert.Equal({3, 2}, {CInt(second("acpPayNo")), CInt(first("acpPayNo"))})
        ' The department name comes from the case's work unit through the department code table.
        Assert.Equal({"廠商甲", "總務科", "W31301"}, {first("acpPayName"), first("acmWorkDepName"), first("acmWordNum")})
        ' The case's money counts the cases under its word number; the personal money the lines of its group.
        Assert.Equal(1300D, CDec(first("acmMoney")))
        Assert.Equal(850D, CDec(first("acmMoneyPersonal")))

        ' Only the pays of group B: prior pay 2, its pay line on visa line 3.
        Dim groupB As DataRow = BaseSQL.GetActPayMixPayListDT(113, 31301, parAcvGroupPay:="B").Rows.Cast(Of DataRow).Single()
        Assert.Equal(2, CInt(groupB("acpPayNoPrv")))
        Assert.Equal(100D, CDec(groupB("acpMoney")))
        Assert.Equal(50D, CDec(groupB("acmMoneyPersonal")))
        ' Giving pay year 113 and 1 narrows the list from two rows to one.
        Assert.Equal(1, BaseSQL.GetActPayMixPayListDT(113, 31301, 113, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub AllRowsOfOnePayBatch()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMoney, acmWorkUnitNo) VALUES (113, 31401, 'W31401', 700, 'D031W')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D031W', N'秘書室')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney, acpMemo) VALUES (113, 31401, 113, 1, 1, 500, N'五月付款')")
        ' The two pay lines of pay 1 use different plans, so each row can be traced back to its
        ' source.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvMoney, acpPayNoPrv) VALUES (113, 31401, 113, 1, 1, 0, 0, 0, 0, 1, 31401, 'P031', 300, 1)")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvMoney, acpPayNoPrv) VALUES (113, 31401, 113, 1, 2, 0, 0, 0, 0, 1, 31401, 'P032', 200, 1)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMoney) VALUES (113, 31401, 113, 1, 1, 1, 120)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, acvMoney, acvRePayNo, acpPayNoPrv) VALUES (113, 31401, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 31401, 120, 'R1', 1)")

        ' Flag "2" returns pay lines and settlement lines together. The DataFlag column tells them
        ' apart: 11 for pay lines and 12 for settlements.
        Dim dt As DataTable = BaseSQL.GetAllPayDataDT(113, 31401, 113, 1, 0, "2")
        ' The test sorts the rows itself, so it does not rely on the order the query returns.
        Dim rows = dt.Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("DataFlag"))).ThenBy(Function(r) CInt(r("acvNo"))).ToArray()
        Assert.Equal({11, 11, 12}, rows.Select(Function(r) CInt(r("DataFlag"))))
        Assert.Equal({300D, 200D, 120D}, rows.Select(Function(r) CDec(r("acvMoney"))))
        ' A settlement line takes its plan from the pay line it settles.
        Assert.Equal({"P031", "P032", "P031"}, rows.Select(Function(r) CStr(r("acvPlanCode"))))
        ' The settlement row also carries its re-pay number, the case's department name and its
        ' word number.
        Assert.Equal({"R1", "秘書室", "W31401"}, {rows(2)("acvRePayNo"), rows(2)("acmWorkDepName"), rows(2)("acmWordNum")})
        ' A pay line row shows the pay's 500, while the settlement row shows the part pay's 120.
        Assert.Equal({500D, 120D}, {CDec(rows(0)("acpMoney")), CDec(rows(2)("acpMoney"))})
        ' Flag 0 reads the pay lines alone.
        Assert.Equal({11, 11}, Ints(BaseSQL.GetAllPayDataDT(113, 31401, 113, 1), "DataFlag"))
    End Sub

    <Fact>
    Public Sub PayLinesOfTheirOwnCaseHaveNoPriorCaseNumber()
        ' A pay line under its own case leaves acmNoPrv NULL; the batch still finds it through the case.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 31801, 'W31801')")
        ' Both the pay and the case exist, so the batch read has rows to join the line to.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 31801, 113, 1, 1, 90)")
        ' No parAcmNoPrv is passed, so the line's acmNoPrv stays NULL.
        Assert.Equal("Y", ActPayVisa.InsertData(113, 31801, 113, 1, 1, 0, 0, 0, 0, 1, parAcvMoney:=90, parAcpPayNoPrv:=1))
        Dim row As DataRow = BaseSQL.GetAllPayDataDT(113, 31801, 113, 1).Rows.Cast(Of DataRow).Single()
        ' The line's 90 and the pay's 90 come from different tables but share one row.
        Assert.Equal({90D, 90D}, {CDec(row("acvMoney")), CDec(row("acpMoney"))})
        Assert.Equal("W31801", row("acmWordNum"))
    End Sub

    <Fact>
    Public Sub NextPartPayNumber()
        ' The part numbers skip 3 and 4, so the highest number and the row count give different
        ' results.
        For Each no1 In {1, 2, 5}
            Assert.Equal("Y", ActPay1.InsertData(113, 31501, 113, 1, no1))
        Next
        Dim dt As DataTable = BaseSQL.GetNewAcpPayNo1DT(113, 31501, 113, 1)
        ' acpPayNo1 is the highest number 5 plus 1, which is 6. P1Counter is the row count 3 plus
        ' 1, which is 4.
        Assert.Equal({6, 4}, {CInt(dt.Rows(0)("acpPayNo1")), CInt(dt.Rows(0)("P1Counter"))})
        ' The single-value form gives the same next number, 6.
        Assert.Equal(6, BaseSQL.GetNewAcpPayNo1Val(113, 31501, 113, 1))

        ' In the caller's transaction the number follows the rows it has added but not committed.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ActPay1.InsertData(113, 31501, 113, 1, 6, parSqlCn:=cn, parSqlTrans:=trans)
            ' The insert of 6 is not committed yet, but the read in the same transaction sees it
            ' and returns 6 + 1 = 7.
            Assert.Equal(7, BaseSQL.GetNewAcpPayNo1Val(113, 31501, 113, 1, parTrans:=trans, parCn:=cn))
            trans.Rollback()
        End Using
        ' A pay without part pays starts at 1.
        Dim none As DataTable = BaseSQL.GetNewAcpPayNo1DT(113, 31501, 113, 2)
        ' A pay with no part pays starts both values at 1.
        Assert.Equal({1, 1}, {CInt(none.Rows(0)("acpPayNo1")), CInt(none.Rows(0)("P1Counter"))})
        ' After the rollback the next number is back to 6, because the uncommitted part 6 is gone.
        Assert.Equal(6, BaseSQL.GetNewAcpPayNo1Val(113, 31501, 113, 1))
    End Sub
End Class
