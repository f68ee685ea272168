Imports DB.Cash.DAT

''' <summary>
''' Part 046 (DB.Cash.DAT): petty-cash, e-payment and vendor-payment batches. Keys: acmNo and cinNo
''' 46001.., csmNo 4601.. (csmNo is a smallint; no other part that touches the cash tables uses that
''' range), csmYear 113 (112 where a number must exist in two years); the batch-number test numbers
''' in year 146, which no other part uses, as its numbers run over the whole year.
''' </summary>
<Collection("Database")>
Public Class BaseCashTests
    Private Shared Function Rows(ByVal sql As String, ParamArray ByVal values As Object()) As DataTable
        Using cn = Db.Connection(), cm As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                ' A Nothing argument is sent as DBNull.Value, so the database receives SQL NULL
                ' rather than an unset parameter.
                cm.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim dt As New DataTable
            ' Fill opens the connection itself and closes it again, so nothing here calls Open.
            Call New SqlDataAdapter(cm).Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Adds one line under payment payNo in year 113. The plan code P46A and outlay code O46A are
    ''' fixed; the report test later expects them joined as "P46A-O46A". A missing memo is stored as
    ''' NULL.
    ''' </summary>
    Private Shared Sub AddPayLine(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal acvNo As Integer, ByVal money As Decimal, Optional ByVal memo As String = Nothing)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney, acvMemo) VALUES (113, @p0, 113, @p1, @p2, 0, 0, 0, 0, 1, 113, 'P46A', 'O46A', @p3, @p4)", acmNo, payNo, acvNo, money, memo)
    End Sub

    ''' <summary>
    ''' Adds a payment header in year 113 with pass flag '1' and budget unit U46A. The ledger test
    ''' filters on that same unit.
    ''' </summary>
    Private Shared Sub AddPay(ByVal acmNo As Integer, ByVal payNo As Integer, Optional ByVal payName As String = Nothing)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpMemo, acpPayName, acpPassFlag, acpBgtUnitNo) VALUES (113, @p0, 113, @p1, 0, N'付款', @p2, '1', 'U46A')", acmNo, payNo, payName)
    End Sub

    Private Shared Function Joined(ByVal sql As String) As String
        ' Flattens each row to its values joined by ":" and joins the rows with ",". The rows are
        ' sorted ordinally so an assertion does not depend on the order the query returns them.
        ' For example, rows (E46H, E46L) and (E46I, E46J) give "E46H:E46L,E46I:E46J".
        Return String.Join(",", Rows(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)).OrderBy(Function(x) x, StringComparer.Ordinal))
    End Function


    ''' <summary>
    ''' Walks insert, edit and delete through cashMain, cashDtl, cashMain1, cashDtl1 and cashIn in
    ''' turn. Each stage removes its rows before the next stage starts.
    ''' </summary>
    <Fact>
    Public Sub BatchHeadersDetailLinesAndCashInInsertEditDelete()
        ' Opened before the first BaseCash call. Later tests open it again before each report or
        ' mail call.
        WebContext.Open()
        ' Dates go in as local-calendar text, and "Y" means the write succeeded. The batch number
        ' is text, so "007" keeps its leading zeros.
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4601, "113/03/01", "113/03/15", "三月零用金", 2, 1500, parCreateUser:="E46A", parModifyUser:="E46A", parCsmBatchNo:="007", parCsmPayDate:="113/03/20"))
        Dim head As DataRow = Rows("SELECT * FROM cashMain WHERE csmYear=113 AND csmNo=4601").Rows(0)
        Assert.Equal({"三月零用金", "007", "E46A"}, {head("csmMemo"), head("csmBatchNo"), head("CreateUser")})
        ' The expected dates show the local year read as the Gregorian year 1911 higher: 113
        ' becomes 2024.
        Assert.Equal({New Date(2024, 3, 1), New Date(2024, 3, 15), New Date(2024, 3, 20)}, {CDate(head("csmSDate")), CDate(head("csmEDate")), CDate(head("csmPayDate"))})
        ' The count and money columns are read back as Decimal, whatever numeric type they are
        ' stored as.
        Assert.Equal({2D, 1500D}, {CDec(head("csmCnt")), CDec(head("csmMoney"))})
        ' A zero count is stored as NULL.
        Assert.Equal("Y", BaseCash.EditCashMainData(113, 4601, "113/03/02", "113/03/16", "三月零用金(改)", 0, 1800.5, "1", "113/03/20", 1800.5, parModifyUser:="E46B"))
        head = Rows("SELECT * FROM cashMain WHERE csmYear=113 AND csmNo=4601").Rows(0)
        Assert.Equal({"三月零用金(改)", "1", "E46B"}, {head("csmMemo"), head("csmInFlag"), head("ModifyUser")})
        Assert.Equal(DBNull.Value, head("csmCnt"))
        ' The edit's last amount argument fills csmInMoney. Here it matches the new csmMoney of
        ' 1800.5.
        Assert.Equal({1800.5D, 1800.5D}, {CDec(head("csmMoney")), CDec(head("csmInMoney"))})
        ' The date argument that follows the in-flag is the one written to csmInDate.
        Assert.Equal(New Date(2024, 3, 20), CDate(head("csmInDate")))

        ' Only the first line gets a previous payment number (46001) and an order flag (3). The
        ' second line omits both.
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4601, 113, 46001, 1, 0, 0, 0, 0, 113, 1, 1, parAcmNoPrv:=46001, parCsmOrderFlag:=3))
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4601, 113, 46001, 2, 0, 0, 0, 0, 113, 1, 1))
        ' The omitted values come back as 0, not NULL. The cashDtl1 line below behaves
        ' differently: its omitted order flag reads NULL.
        Assert.Equal({"1:46001:3", "2:0:0"}, Rows("SELECT acvNo, acmNoPrv, csmOrderFlag FROM cashDtl WHERE csmYear=113 AND csmNo=4601 ORDER BY acvNo").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{r(1)}:{r(2)}"))
        ' Deleting by batch key alone clears every line of the batch.
        Assert.Equal("Y", BaseCash.DeleteCashDtlData(113, 4601))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM cashDtl WHERE csmYear=113 AND csmNo=4601")))
        ' The modify user is passed, but the count check that follows expects the header row to be
        ' gone entirely, not just marked.
        Assert.Equal("Y", BaseCash.DeleteCashMainData(113, 4601, parModifyUser:="E46B"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM cashMain WHERE csmYear=113 AND csmNo=4601")))

        ' Phase 1: mode "2" writes the approval columns, the unit approver marked as standing in.
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4602, "0", "113/04/01", "113/04/30", "012", "四月撥還", 3, 2400, parCreateUser:="E46A"))
        ' The edit changes the kind to "1", the end date, the memo and the money, and passes batch
        ' number "013". The stored batch number is still expected to read "012" afterwards.
        Assert.Equal("Y", BaseCash.EditCashMain1Data(113, 4602, "1", "113/04/01", "113/04/28", "013", "四月撥還(改)", 3, 2600, parModifyUser:="E46B",
                                                     parCsmPassFlag:="1", parCsmPassDate:="2024/05/02", parCsmPassUser:="E46C",
                                                     parCsmUnitPassFlag:="1", parCsmUnitPassDate:="2024/05/01", parCsmUnitPassUser:="E46D", parModFlag:="2"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4602").Rows(0)
        ' The pass user is stored exactly as given. The unit pass user is stored with "(代)"
        ' appended.
        Assert.Equal({"1", "012", "四月撥還(改)", "1", "E46C", "1", "E46D(代)"}, {head("csmKind"), head("csmBatchNo"), head("csmMemo"), head("csmPassFlag"), head("csmPassUser"), head("csmUnitPassFlag"), head("csmUnitPassUser")})
        Assert.Equal({New Date(2024, 4, 28), New Date(2024, 5, 2), New Date(2024, 5, 1)}, {CDate(head("csmEDate")), CDate(head("csmPassDate")), CDate(head("csmUnitPassDate"))})
        Assert.Equal(2600D, CDec(head("csmMoney")))
        ' The default mode "4" leaves the approval columns as they are.
        Assert.Equal("Y", BaseCash.EditCashMain1Data(113, 4602, "1", "113/04/01", "113/04/28", "013", "四月撥還", 3, 2600, parModifyUser:="E46B"))
        ' The suffixed unit user is unchanged, so the mode-4 edit rewrote none of the approval
        ' columns.
        Assert.Equal("E46D(代)", Db.Value("SELECT csmUnitPassUser FROM cashMain1 WHERE csmYear=113 AND csmNo=4602"))

        ' An empty reject cause is passed on purpose: it is stored as NULL, as the next checks
        ' show.
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4602, 113, 46001, 1, 0, 0, 0, 0, 113, 1, 1, parcsmPassFlag:="1", parcsmRejectCause:="", parAcpPayNo1:=2))
        Dim line As DataRow = Rows("SELECT * FROM cashDtl1 WHERE csmYear=113 AND csmNo=4602").Rows(0)
        ' The values are compared as text, so the check holds whether the flag and pay-number
        ' columns are numeric or character.
        Assert.Equal({"1", "2"}, {line("csmPassFlag").ToString, line("acpPayNo1").ToString})
        Assert.Equal({DBNull.Value, DBNull.Value}, {line("csmRejectCause"), line("csmOrderFlag")})
        Assert.Equal("Y", BaseCash.DeleteCashDtl1Data(113, 4602))
        Assert.Equal("Y", BaseCash.DeleteCashMain1Data(113, 4602))
        ' Adds the two counts, so the single check needs both the header and its lines to be gone.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM cashMain1 WHERE csmYear=113 AND csmNo=4602") + Db.Value("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=113 AND csmNo=4602")))

        ' Cash-in: a zero batch is stored as NULL, a zero amount as 0.
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 46001, 113, 4602, "113/05/03", 300.5, "退回", parModifyUser:="E46A"))
        ' A cash-in row is keyed by cinYear and cinNo. csmYear and csmNo only link it to batch
        ' 4602.
        Dim cin As DataRow = Rows("SELECT * FROM cashIn WHERE cinYear=113 AND cinNo=46001").Rows(0)
        Assert.Equal({"4602", "退回", "E46A"}, {cin("csmNo").ToString, cin("cinMemo"), cin("CreateUser")})
        Assert.Equal(300.5D, CDec(cin("cinMoney")))
        ' Passing 0 for both the batch year and the batch number unlinks the row. Both link
        ' columns become NULL, as the next check shows.
        Assert.Equal("Y", BaseCash.EditCashInData(113, 46001, 0, 0, "113/05/04", 0, "改為期初", parModifyUser:="E46B"))
        cin = Rows("SELECT * FROM cashIn WHERE cinYear=113 AND cinNo=46001").Rows(0)
        Assert.Equal({DBNull.Value, DBNull.Value}, {cin("csmYear"), cin("csmNo")})
        Assert.Equal({"改為期初", "E46B"}, {cin("cinMemo"), cin("ModifyUser")})
        Assert.Equal(0D, CDec(cin("cinMoney")))
        ' The new date is written along with the unlinking.
        Assert.Equal(New Date(2024, 5, 4), CDate(cin("cinDate")))
        Assert.Equal("Y", BaseCash.DeleteCashInData(113, 46001))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM cashIn WHERE cinYear=113 AND cinNo=46001")))
    End Sub

    ''' <summary>
    ''' All three calls run on the caller's connection, transaction and command, so nothing is
    ''' visible to others until Commit. Row 46002 is inserted and deleted inside the transaction,
    ''' leaving only 46003.
    ''' </summary>
    <Fact>
    Public Sub CallsInTheCallersTransactionShareItsCommand()
        ' A later call on the same command replaces the text of the earlier one.
        Using cn = Db.Connection()
            cn.Open()
            ' The transaction belongs to this open connection. Each call takes it explicitly
            ' rather than opening a connection of its own.
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim cm As SqlCommand = cn.CreateCommand()
            ' ADO.NET refuses to run a command on a connection with a pending local transaction
            ' unless the command's Transaction is set. The shared command therefore needs it
            ' before the first call.
            cm.Transaction = trans
            Assert.Equal("Y", BaseCash.InsertCashInData(113, 46002, parCinDate:="113/06/01", parCinMoney:=50, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            Assert.Equal("Y", BaseCash.DeleteCashInData(113, 46002, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            Assert.Equal("Y", BaseCash.InsertCashInData(113, 46003, parCinDate:="113/06/02", parCinMoney:=70, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            ' Only this commit makes the transaction's net result visible to the query below,
            ' which runs on its own connection.
            trans.Commit()
        End Using
        ' 46002 must be absent, because its delete ran in the same transaction as its insert.
        Assert.Equal({46003}, Rows("SELECT cinNo FROM cashIn WHERE cinYear=113 AND cinNo IN (46002, 46003)").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))

    End Sub

    ''' <summary>
    ''' Each read is given the caller's open connection and transaction. The Commit after the reads
    ''' succeeds only if none of them closed the connection or ended the transaction.
    ''' </summary>
    <Fact>
    Public Sub ReadsInTheCallersTransactionLeaveItOpen()
        Using cn = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' Inserts a row that is not yet committed.
            Assert.Equal("Y", CtrlSet.InsertCashSortData("S46F", "出納科", parSqlCn:=cn, parSqlTrans:=trans))
            ' The uncommitted row is visible only because the read runs inside the same
            ' transaction.
            Assert.Equal("出納科", CtrlSet.GetCashSortDT("S46F", parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("csName"))
            ' No kind row links sort S46F to user E46G, so the result is empty.
            Assert.Empty(CashKind.GetCashKindDT("0", "S46F", "E46G", parSqlCn:=cn, parSqlTrans:=trans).Rows)
            ' With only the last filter set, the payee list for year 113 is empty.
            Assert.Empty(cashPayNameList.GetCashPayNameListDT(113, "", "", "", "46F", parSqlCn:=cn, parSqlTrans:=trans).Rows)
            ' ADO.NET fails a Commit on a closed connection or a finished transaction, so reaching
            ' this line proves the reads left both open.
            trans.Commit()
        End Using
        ' Read on a separate connection after the commit, so the insert is durable.
        Assert.Equal("出納科", Db.Value("SELECT csName FROM cashSort WHERE csCode='S46F'"))
        ' Cleanup goes through the overload that takes no transaction.
        Assert.Equal("Y", CtrlSet.DeleteCashSortData("S46F"))
    End Sub

    ''' <summary>
    ''' The group number changes only when the stored value matches the old number passed; when no
    ''' old number is passed, the value is simply written.
    ''' </summary>
    <Fact>
    Public Sub ThePaymentGroupNumberIsSetAndChangedOnlyFromTheOldNumberGiven()
        ' Payment 46002, pay number 1, with no group number yet.
        AddPay(46002, 1)
        ' No old number is passed, so G46A is written outright.
        Assert.Equal("Y", BaseCash.UpdateActPayGroupNoData(113, 46002, 113, 1, "G46A"))
        ' The old number G46X does not match the stored G46A. The call still returns "Y", but the
        ' check below shows nothing changed.
        Assert.Equal("Y", BaseCash.UpdateActPayGroupNoData(113, 46002, 113, 1, "G46B", "G46X"))
        Assert.Equal("G46A", Db.Value("SELECT acpGroupNo FROM actPay WHERE acmYear=113 AND acmNo=46002"))
        ' The old number now matches, so G46A becomes G46B.
        Assert.Equal("Y", BaseCash.UpdateActPayGroupNoData(113, 46002, 113, 1, "G46B", "G46A"))
        Assert.Equal("G46B", Db.Value("SELECT acpGroupNo FROM actPay WHERE acmYear=113 AND acmNo=46002"))
    End Sub

    ''' <summary>
    ''' An edit locates a line by its payment keys and writes the batch number it is given. That
    ''' moves the line between batches.
    ''' </summary>
    <Fact>
    Public Sub EditingADetailLineMovesItToTheBatchGiven()
        ' Two lines of payment 46003 in batch 4604. They differ only in acvNo.
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4604, 113, 46003, 1, 0, 0, 0, 0, 113, 1, 1))
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4604, 113, 46003, 2, 0, 0, 0, 0, 113, 1, 1))
        ' Only line acvNo 2 is named, so only that line moves to 4605.
        Assert.Equal("Y", BaseCash.EditCashDtlData(113, 4605, 113, 46003, 2, parAcpPayYear:=113, parAcpPayNo:=1, parAcvSubNo:=1))
        Assert.Equal({"1:4604", "2:4605"}, Rows("SELECT acvNo, csmNo FROM cashDtl WHERE acmYear=113 AND acmNo=46003 ORDER BY acvNo").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{r(1)}"))

        ' The phase-1 lines differ only in acmNo1 (0 and 1), which is part of each line's key.
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4604, 113, 46003, 1, 0, 0, 0, 0, 113, 1, 1))
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4604, 113, 46003, 1, 1, 0, 0, 0, 113, 1, 1))
        ' The edit names acmNo1 1, so only that line moves. The line with acmNo1 0 stays in 4604.
        Assert.Equal("Y", BaseCash.EditCashDtl1Data(113, 4605, 113, 46003, 1, 1, 0, 0, 0, 113, 1, 1))
        Assert.Equal({"0:4604", "1:4605"}, Rows("SELECT acmNo1, csmNo FROM cashDtl1 WHERE acmYear=113 AND acmNo=46003 ORDER BY acmNo1").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{r(1)}"))
    End Sub
    ''' <summary>
    ''' Year 146 is used by no other part, so the highest batch number of the year is known at each
    ''' step.
    ''' </summary>
    <Fact>
    Public Sub ANewBatchNumberFollowsTheHighestOfTheYearAndATakenNumberIsReplaced()
        ' An empty year starts at "001", padded to three digits. The True form puts the year in
        ' front, giving "146001".
        Assert.Equal({"001", "146001"}, {BaseFun.GetNewCsmBatchNo(146), BaseFun.GetNewCsmBatchNo(146, True)})
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(146, 4610, "0", "146/01/01", "146/01/31", "004"))
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(146, 4611, "0", "146/02/01", "146/02/28", "003"))
        ' 003 was inserted after 004, yet the next number is 005. It follows the highest number in
        ' the year, not the latest insert or the row count.
        Assert.Equal("005", BaseFun.GetNewCsmBatchNo(146))
        ' Asked by batch 4611 whether "004" is taken, the call returns the other holder, 4610.
        Assert.Equal(4610, CInt(BaseFun.ChkExistCsmBatchNo("004", 4611, 146)))
        ' The batch that holds the number gets Nothing back, because its own row is excluded from
        ' the check.
        Assert.Null(BaseFun.ChkExistCsmBatchNo("004", 4610, 146))

        ' Batch 4611 asks for the number 4610 holds: it gets the next free one, saved at once.
        Dim batchNo As String = "004"
        ' "1" means the number was replaced. The argument is written back, because the caller's
        ' variable changes to "005" in the next check.
        Assert.Equal("1", BaseFun.ChkCsmBatchNo(batchNo, 146, 4611))
        Assert.Equal("005", batchNo)
        Assert.Equal("005", Db.Value("SELECT csmBatchNo FROM cashMain1 WHERE csmYear=146 AND csmNo=4611"))
        ' "005" now belongs to 4611 itself, so the call returns "0" and leaves the number alone.
        Assert.Equal("0", BaseFun.ChkCsmBatchNo(batchNo, 146, 4611))
    End Sub

    ''' <summary>
    ''' Drives one phase-1 batch and its single line through every approval call. Each step re-reads
    ''' the row to see which columns that call wrote.
    ''' </summary>
    <Fact>
    Public Sub ApprovalsSetTheBatchAndItsLinesAndTheAutomaticPassAlsoPassesTheUnit()
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4612, "0", "113/07/01", "113/07/31", "020"))
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4612, 113, 46012, 1, 0, 0, 0, 0, 113, 1, 1))
        Dim head As DataRow

        ' A plain pass writes only the pass columns. The unit flag stays NULL, which reads as ""
        ' through ToString.
        Assert.Equal("Y", BaseFun.UpdateAccPassFlag(113, 4612, "1", "2024/08/01", "E46C", "核准"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"1", "E46C", "核准", ""}, {head("csmPassFlag"), head("csmPassUser"), head("csmPassMemo"), head("csmUnitPassFlag").ToString})
        Assert.Equal(New Date(2024, 8, 1), CDate(head("csmPassDate")))
        ' The automatic pass also writes the unit columns, using the same date and memo. The user
        ' gets "(代)" appended.
        Assert.Equal("Y", BaseFun.UpdateAccPassFlag(113, 4612, "1", "2024/08/02", "E46C", "自動", parAutoPass:="1"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"1", "E46C(代)", "自動"}, {head("csmUnitPassFlag"), head("csmUnitPassUser"), head("csmUnitPassMemo")})
        Assert.Equal(New Date(2024, 8, 2), CDate(head("csmUnitPassDate")))

        ' A direct unit decision writes the user as given, with no suffix.
        Assert.Equal("Y", BaseFun.UpdateAccUnitPassFlag(113, 4612, "0", "2024/08/03", "E46D", "退回"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"0", "E46D", "退回"}, {head("csmUnitPassFlag"), head("csmUnitPassUser"), head("csmUnitPassMemo")})

        ' The verify step writes the unit columns only when the unit passes (or on a rejection).
        Assert.Equal("Y", BaseFun.UpdateVerifyAccPassFlag(113, 4612, "0", "0", "E46E", "2024/08/04", parcsmPassMemo:="補件"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        ' Both flags are "0" here, and the unit user set two steps earlier (E46D) is still in
        ' place.
        Assert.Equal({"0", "E46E", "補件", "E46D"}, {head("csmPassFlag"), head("csmPassUser"), head("csmPassMemo"), head("csmUnitPassUser")})
        ' With both flags "1", the unit columns take the verify date and the user with "(代)"
        ' appended.
        Assert.Equal("Y", BaseFun.UpdateVerifyAccPassFlag(113, 4612, "1", "1", "E46E", "2024/08/05"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"1", "1", "E46E(代)"}, {head("csmPassFlag"), head("csmUnitPassFlag"), head("csmUnitPassUser")})
        Assert.Equal(New Date(2024, 8, 5), CDate(head("csmUnitPassDate")))
        ' No date is passed for the unit verify.
        Assert.Equal("Y", BaseFun.UpdateVerifyAccUnitPassFlag(113, 4612, "1", "E46F", Nothing, parcsmUnitPassMemo:="放行"))
        head = Rows("SELECT * FROM cashMain1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"E46F", "放行"}, {head("csmUnitPassUser"), head("csmUnitPassMemo")})
        ' The missing date is filled with the current day.
        Assert.Equal(Today, CDate(head("csmUnitPassDate")))

        Dim line As DataRow
        ' The line-level verify writes the pass flag, the return flag and the cause. The unit flag
        ' stays NULL.
        Assert.Equal("Y", BaseFun.UpdateVerifyAccPassFlag_Dtl1(113, 4612, "0", "0", parcsmRejectCause:="缺收據"))
        line = Rows("SELECT * FROM cashDtl1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"0", "0", "缺收據", ""}, {line("csmPassFlag"), line("csmReturnFlag"), line("csmRejectCause"), line("csmUnitPassFlag").ToString})
        ' Once the unit also passes, the cause text goes into csmUnitRejectCause, and the unit
        ' return flag is set to "1".
        Assert.Equal("Y", BaseFun.UpdateVerifyAccPassFlag_Dtl1(113, 4612, "1", "1", parcsmRejectCause:="補齊"))
        line = Rows("SELECT * FROM cashDtl1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        Assert.Equal({"1", "1", "補齊", "1"}, {line("csmPassFlag"), line("csmUnitPassFlag"), line("csmUnitRejectCause"), line("csmUnitReturnFlag")})
        ' A unit-only decision changes only the unit columns. The pass flag of "1" from the
        ' previous step stays.
        Assert.Equal("Y", BaseFun.UpdateVerifyAccUnitPassFlag_Dtl1(113, 4612, "0", "單位退回"))
        line = Rows("SELECT * FROM cashDtl1 WHERE csmYear=113 AND csmNo=4612").Rows(0)
        ' The unit return flag follows the unit flag, here "0".
        Assert.Equal({"1", "0", "單位退回", "0"}, {line("csmPassFlag"), line("csmUnitPassFlag"), line("csmUnitRejectCause"), line("csmUnitReturnFlag")})
    End Sub

    ''' <summary>
    ''' Sends one line through Cash1.GetUpdateData under three mode and auto-pass settings. After
    ''' each call it reads all six pass and unit columns of that line.
    ''' </summary>
    <Fact>
    Public Sub ALineDecisionSetsThePassOrUnitColumnsByModeAndTheAutomaticPassSetsBoth()
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4613, 113, 46013, 1, 0, 0, 0, 0, 113, 1, 1))
        ' Returns the six columns as text in query order, with NULL read as "".
        Dim line = Function() Rows("SELECT csmPassFlag, csmUnitPassFlag, csmRejectCause, csmUnitRejectCause, csmReturnFlag, csmUnitReturnFlag FROM cashDtl1 WHERE csmYear=113 AND csmNo=4613").Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray()
        ' Passes the flags twice and the cause twice, so the pass and unit sides receive the same
        ' values. Only the mode decides which side is stored.
        Dim keys = Sub(flag As String, unitFlag As String, mode As String, auto As String, unitPass As String, cause As String)
                       Assert.Equal("Y", Cash1.GetUpdateData(flag, unitFlag, flag, unitFlag, 113, 4613, 113, 46013, 1, 0, 0, 0, 0, 113, 1, 1, cause, cause,
                                                             parModFlag:=mode, parAutoPassFlag:=auto, parUnitPassFlag:=unitPass))
                   End Sub
        ' Mode "2" writes only the pass side. Unit flag "1" is passed but the unit columns stay
        ' empty.
        keys("0", "1", "2", "0", "1", "缺")
        Assert.Equal({"0", "", "缺", "", "0", ""}, line())
        ' Mode "5" writes only the unit side. The pass flag stays "0" even though "1" is passed.
        keys("1", "0", "5", "0", "1", "單位缺")
        Assert.Equal({"0", "0", "缺", "單位缺", "0", "0"}, line())
        ' The automatic pass sets both sides to "1" even with unitPass "0". A Nothing cause clears
        ' both cause columns to NULL.
        keys("1", "1", "2", "1", "0", Nothing)
        Assert.Equal({"1", "1", "", "", "1", "1"}, line())
    End Sub
    ''' <summary>
    ''' Keeps up the settings tables, then removes what it added. The cashSort table-row methods are
    ''' checked last.
    ''' </summary>
    <Fact>
    Public Sub SortCodesRostersKindUsersUnitsAndOrderNumbersAreKeptUp()
        Assert.Equal("Y", CtrlSet.InsertCashSortData("S46A", "總務科"))
        Assert.Equal("Y", CtrlSet.UpdateCashSortData("S46A", "總務組"))
        Assert.Equal("總務組", CtrlSet.GetCashSortDT("S46A").Rows(0)("csName"))
        Assert.Equal("Y", CtrlSet.InsertCashRosterData("R46A", "出納名冊"))
        Assert.Equal("Y", CtrlSet.InsertCashRosterListData("R46A", "0", "U46A", "E46A"))
        ' Links user E46A's kind "0" to sort S46A and roster R46A.
        Assert.Equal("Y", CtrlSet.InsertCashKindUserData("0", "E46A", "S46A", "R46A"))
        ' The read joins in the kind name, the sort name and the roster name.
        Dim user As DataRow = CtrlSet.GetCashKindUserDT("0", "E46A").Rows(0)
        Assert.Equal({"零用金", "總務組", "出納名冊"}, {user("cskKindName"), user("csName"), user("crName")})
        ' A kind row is found through its sort code and user. It carries the roster list's unit,
        ' user and in-flag.
        Dim kind As DataRow = CashKind.GetCashKindDT("0", "S46A", "E46A").Rows(0)
        Assert.Equal({"R46A", "U46A", "E46A", "0"}, {kind("crCode"), kind("crlDeptCode"), kind("crlUserName"), kind("crlInFlag")})

        ' A kind user is listed in the settings only with a unit.
        Assert.Empty(CashKind.GetCashKindSetDT("0").Select("cskUser='E46A'"))
        ' Adding a unit for the user is what makes the user's settings row appear below.
        Assert.Equal("Y", CtrlSet.InsertUnitData("0", "U46A", "E46A"))
        Dim kindSet As DataRow = CashKind.GetCashKindSetDT("0").Select("cskUser='E46A'").Single()
        ' With nothing set for unit approval, cskUnitPass reads "否".
        Assert.Equal({"零用金", "否"}, {kindSet("cskKindName"), kindSet("cskUnitPass")})
        Assert.Equal("U46A", CtrlSet.GetSelectUnitData("0", "E46A").Rows(0)("csuUnit"))

        ' Order numbers count per sort code, phase, kind and year.
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "0", "", 146, "S46A"))
        ' Stores order number 1 for batch 4620 in phase "1", kind "0", year 146, with batch number
        ' B46A.
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46A", "1", "0", 4620, 146, 1, "B46A"))
        Assert.Equal(2, CtrlSet.GetMaxCnOrderNoData("1", "0", "", 146, "S46A"))
        ' Phase "0" has no rows, so its next number is still 1 after phase "1" gained one.
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("0", "0", "", 146, "S46A"))
        Dim order As DataRow = CtrlSet.GetCashOrderNoDT("S46A", "1", "0", 146).Rows(0)
        Assert.Equal({"4620", "1", "B46A"}, {order("csmNo").ToString, order("cnOrderNo").ToString, order("cnOrderBatchNo")})
        ' The delete is keyed by sort code, phase, kind, year and batch.
        Assert.Equal("Y", CtrlSet.DeleteCashOrderNoData("S46A", "1", "0", 146, 4620))
        Assert.Equal(0, CtrlSet.GetCashOrderNoDT("S46A", "1", "0", 146).Rows.Count)

        Assert.Equal("Y", CtrlSet.DeleteCashKindUserData("0", "E46A", "S46A"))
        Assert.Equal(0, CtrlSet.GetCashKindUserDT("0", "E46A").Rows.Count)
        Assert.Equal("Y", CtrlSet.DeleteCashSortData("S46A"))
        Assert.Equal(0, CtrlSet.GetCashSortDT("S46A").Rows.Count)

        ' The sort table's own upkeep takes its values from the first row of a table.
        Dim sortRow As New DataTable
        sortRow.Columns.Add("csCode") : sortRow.Columns.Add("csName") : sortRow.Columns.Add("csNote")
        sortRow.Rows.Add("S46B", "會計科", "")
        cashSort.InsertCashSortDT(sortRow)
        ' The empty note is stored as NULL.
        Assert.Equal(DBNull.Value, cashSort.SelectCashSortDT("S46B").Rows(0)("csNote"))
        sortRow.Rows(0)("csName") = "會計組" : sortRow.Rows(0)("csNote") = "備註"
        ' The update takes the row's new name and note and matches the stored row by its code.
        cashSort.UpdateCashSortDT(sortRow)
        ' Skip(1) drops csCode. The check assumes the columns come back in code, name, note order.
        Assert.Equal({"會計組", "備註"}, cashSort.SelectCashSortDT("S46B").Rows(0).ItemArray.Skip(1).Select(Function(v) v.ToString))
        cashSort.DeleteCashSortDT("S46B")
        Assert.Equal(0, cashSort.SelectCashSortDT("S46B").Rows.Count)
    End Sub
    ''' <summary>
    ''' Keeps a batch's lines in step with its payment lines, then checks the totals written to the
    ''' header. Prepaid lines are checked for both phases.
    ''' </summary>
    <Fact>
    Public Sub BatchLinesFollowThePaymentLinesAndTheBatchTotalsAreCounted()
        AddPay(46020, 1)
        ' Adds three lines under one payment, with amounts 1000, 500 and 200.
        For Each acv In {1, 2, 3}
            AddPayLine(46020, 1, acv, {1000D, 500D, 200D}(acv - 1))
        Next
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4630, "113/09/01", "113/09/30"))
        Db.Exec("INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, csmOrderFlag) VALUES (113, 4630, 113, 46020, 1, 0, 0, 0, 0, 113, 1, 1, 0, 0, 2)")
        ' acpPayNo1=0 keeps only ordinary lines. The prepaid line added later has acpPayNo1 1 and
        ' is left out.
        Dim lines = Function() String.Join(",", Rows("SELECT acvNo, csmOrderFlag FROM cashDtl WHERE csmYear=113 AND csmNo=4630 AND acpPayNo1=0 ORDER BY acvNo").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{r(1)}"))

        ' Lines added to a payment already in the batch join it, with the batch's order flag.
        Assert.Equal("Y", DiffUpdate.InsertCashAddData(113, 4630))
        Assert.Equal("1:2,2:2,3:2", lines())
        ' A second run adds nothing, so no line is duplicated.
        Assert.Equal("Y", DiffUpdate.InsertCashAddData(113, 4630))
        Assert.Equal("1:2,2:2,3:2", lines())
        Db.Exec("DELETE FROM actPayVisa WHERE acmYear=113 AND acmNo=46020 AND acvNo=3")
        ' The reduce step drops the batch line whose payment line is gone.
        Assert.Equal("Y", DiffUpdate.DeleteCashReduceData(113, 4630))
        Assert.Equal("1:2,2:2", lines())

        ' The count is of payments, the amount the one given.
        Assert.Equal("Y", DiffUpdate.UpdateCashMainDT(113, 4630, "", parcsmMoney:=1500))
        Dim head As DataRow = Rows("SELECT csmCnt, csmMoney FROM cashMain WHERE csmYear=113 AND csmNo=4630").Rows(0)
        Assert.Equal({1D, 1500D}, {CDec(head(0)), CDec(head(1))})

        ' A prepaid payment line in the same batch adds its own count and amount, even when they
        ' equal those of the other lines.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1) VALUES (113, 46021, 113, 1, 1)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney) VALUES (113, 46021, 113, 1, 1, 0, 0, 0, 0, 1, 1, 0, 1500)")
        Db.Exec("INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1) VALUES (113, 4630, 113, 46021, 1, 0, 0, 0, 0, 113, 1, 1, 1, 0)")
        ' The totals are returned and also written to the header. 2 is the ordinary payment plus
        ' the prepaid one, and 3000 is 1500 from each.
        Dim totals As DataTable = DiffUpdate.UpdateCashCntMoneyDT(113, 4630, "")
        Assert.Equal({2D, 3000D}, {CDec(totals.Rows(0)("CNT")), CDec(totals.Rows(0)("totalMoney"))})
        head = Rows("SELECT csmCnt, csmMoney FROM cashMain WHERE csmYear=113 AND csmNo=4630").Rows(0)
        Assert.Equal({2D, 3000D}, {CDec(head(0)), CDec(head(1))})

        ' A new line of a prepaid payment joins its phase-1 batch with its own prepaid keys, once.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1) VALUES (113, 46023, 113, 1, 2)")
        For Each acv In {1, 2}
            Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1) VALUES (113, 46023, 113, 1, @p0, 0, 0, 0, 0, 1, 2, 1)", acv)
        Next
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1) VALUES (113, 4632, 113, 46023, 1, 0, 0, 0, 0, 113, 1, 1, 2, 1)")
        Assert.Equal("Y", DiffUpdate.InsertCash1AddData(113, 4632))
        Assert.Equal("Y", DiffUpdate.InsertCash1AddData(113, 4632))
        Assert.Equal("1:2:1,2:2:1", Joined("SELECT acvNo, acpPayNo1, acvSubNo1 FROM cashDtl1 WHERE csmYear=113 AND csmNo=4632"))
    End Sub

    <Fact>
    Public Sub ThePassedCountOfAPhaseOneBatchCountsItsPassedLines()
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4631, "0", "113/09/01", "113/09/30", "031"))
        For Each acv In {1, 2, 3}
            Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4631, 113, 46022, acv, 0, 0, 0, 0, 113, 1, 1, parcsmPassFlag:=If(acv = 3, "0", "1")))
        Next
        ' The count written to the header is that of passed lines: 3 - 1 = 2.
        Assert.Equal("Y", DiffUpdate.UpdateCashMainPassDT(113, 4631, "1"))
        Assert.Equal(2, CInt(Db.Value("SELECT csmCnt FROM cashMain1 WHERE csmYear=113 AND csmNo=4631")))
    End Sub
    ''' <summary>
    ''' Sets up one payment line in a phase-1 batch and a phase-0 batch, a cash-in, and an order
    ''' number. Then checks the browse queries built on them.
    ''' </summary>
    <Fact>
    Public Sub BatchesPaymentLinesAndCashInAreBrowsed()
        Db.Exec("INSERT INTO cashSort (csCode, csName) VALUES ('S46C', N'出納')")
        ' The top word number T46040 differs from the word number W46040. The line listing below
        ' shows the top one.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmKidNum, acmMemo, acmWorkUnitNo, acmWorkUserNo) VALUES (113, 46040, 'W46040', 'T46040', 'Gen', N'文具', 'U46A', 'E46A')")
        AddPay(46040, 1)
        AddPayLine(46040, 1, 1, 800, "文具一批")
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4640, "0", "113/09/01", "113/09/30", "040", "九月撥還"))
        Assert.Equal("Y", BaseFun.UpdateAccPassFlag(113, 4640, "1", "2024/10/01", "E46C"))
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4640, 113, 46040, 1, 0, 0, 0, 0, 113, 1, 1, parcsmPassFlag:="1"))
        ' The order number row carries batch number B040 for sort S46C.
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46C", "1", "0", 4640, 113, 1, "B040"))
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4641, "113/09/01", "113/09/30"))
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4641, 113, 46040, 1, 0, 0, 0, 0, 113, 1, 1))
        ' The cash-in number 4640 coincides with the batch it links to.
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 4640, 113, 4640, "113/09/15", 300, "繳回"))

        Dim batch As DataRow = ActCashDT.GetCashMain1DT(113, "0", 4640).Rows(0)
        ' BatchNo is taken from the order-number row (B040), not from csmBatchNo ("040"). CICount
        ' counts the batch's one cash-in.
        Assert.Equal({"B040", "1", "出納", "零用金", "撥還", "1"}, {batch("BatchNo"), batch("CICount").ToString, batch("csName"), batch("種類"), batch("階段"), batch("csmPassFlag")})
        Dim pick As DataRow = ActCashDT.GetCashNoValDT(113, "0", "cashMain1", "0", parcnPhase:="1").Select("csmNo=4640").Single()
        ' The pick label is the batch number followed by the start and end month/day in
        ' parentheses.
        Assert.Equal({"B040 (9/1－9/30 )", "B040 (9/1－9/30 )"}, {pick("CsmNoName"), pick("CsmNoName1")})

        ' The payment lines of a batch, named by the top word number.
        Dim line As DataRow = ActCashDT.GetCashDtlDT(113, 4641).Rows(0)
        ' The word number is the top word number followed by two more parts, here 0 and 1.
        Assert.Equal({"T46040-0-1", "文具一批", "1", "U46A"}, {line("acmWordNum"), line("acvMemo"), line("OrderFlag"), line("UnitNo")})
        ' The pass money reads 800, the line's amount.
        Assert.Equal(800D, CDec(line("acvPassMoney")))
        ' Counts the cash-table lines that belong to a payment of that word number. An unknown
        ' number gives 0.
        Assert.Equal(1, ActCashVal.CheckPVInCashTableCnt(113, parAcmTopWordNum:="T46040"))
        Assert.Equal(0, ActCashVal.CheckPVInCashTableCnt(113, parAcmWordNum:="W46041"))

        ' The sort code is passed already wrapped in single quotes.
        Dim cin As DataRow = ActCashDT.GetCashInDT(113, parStatus:="2", parCsCode:="'S46C'").Select("cinNo=4640").Single()
        Assert.Equal({"九月撥還", "S46C", "出納", "B040"}, {cin("csmMemo"), cin("csCode"), cin("csName"), cin("BatchNo")})
        ' Totals the batch's payments, giving the single line's 800.
        Dim shown As DataRow = ActCashDT.GetShowCashDT(113, Nothing, "1", "'S46C'").Rows(0)
        Assert.Equal(800D, CDec(shown("TotalPay")))
    End Sub
    ''' <summary>
    ''' Builds the payee list and summary for an e-payment batch. Mail is refused until the batch is
    ''' billed, then sent once per payee. The check ends with the bank media rows.
    ''' </summary>
    <Fact>
    Public Sub PayeeListsAreBuiltAndPayeesAreNotifiedOnceTheBatchIsBilled()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum) VALUES (113, 46050, 'W46050', 'Taxi')")
        AddPay(46050, 1, "王小明")
        AddPayLine(46050, 1, 1, 1200, "計程車費")
        ' The pass money (1000) is lower than the line money (1200). The payee amounts below
        ' follow the pass money.
        Db.Exec("UPDATE actPayVisa SET acvPassMoney=1000 WHERE acmYear=113 AND acmNo=46050")
        ' The payee code comes from this row's sPersonalNo.
        Db.Exec("INSERT INTO actTaxi (acmYear, acmNo, acpPayYear, acpPayNo, sPersonalNo) VALUES (113, 46050, 113, 1, 46050)")
        Db.Exec("INSERT INTO vw_basPayName (payCode, PayName, payEMail) VALUES ('46050', N'王小明', 'payee46050@example.org')")
        Db.Exec("INSERT INTO vw_basPayBank (payCode, paydBankNo, paydBankSubNo, paydBankName, paydDepositorNo, paydDepositor, paydDepOfID) VALUES ('46050', '700', 21, N'郵局', '00012340567890', N'王小明', 'A100046050')")
        ' Kind "1" batch whose memo and batch number feed the summary row.
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4650, "1", "113/10/01", "113/10/31", "050", "十月電子支付", parCreateUser:="E46A"))
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4650, 113, 46050, 1, 0, 0, 0, 0, 113, 1, 1, parCsmOrderFlag:=1))

        Using cn = Db.Connection()
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            ' Runs inside the caller's transaction, with 46050 as the main number.
            cashPayNameList1.AutoInsertCashPayNameList1DT(113, 4650, 46050, "1", cn, tran)
            ' A rebuild keeps one summary row and refreshes it.
            cashPayNameList1.AutoInsertCashPayNameList1DT(113, 4650, 46050, "2", cn, tran)
            ' Reads back the main number recorded for the batch.
            Assert.Equal(46050, cashPayNameList1.SelectCsmMainNoVal(113, 4650, cn, tran))
            tran.Commit()
        End Using
        ' The filter is passed as raw SQL text beginning with " AND".
        Dim payee As DataRow = cashPayNameList1.SelectCashPayNameList1DT(" AND csmYear=113 AND csmNo=4650").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"46050", "王小明", "計程車費", "payee46050@example.org", "00012340567890", "A100046050", "1"}, {payee("payCode"), payee("csmPayName"), payee("csmPayMemo"), payee("csmEMail"), payee("csmAccountNo"), payee("csmAccountID"), payee("csmDNo").ToString})
        ' Both amounts are the pass money of 1000.
        Assert.Equal({1000D, 1000D}, {CDec(payee("csmAmount")), CDec(payee("csmBillAmount"))})
        Dim summary As DataRow = cashPayName1.SelectCashPayName1DT(113, 46050, 0).Rows.Cast(Of DataRow).Single()
        ' The summary takes its batch number and description from the batch, and counts one payee.
        Assert.Equal({"050", "2", "十月電子支付", "1"}, {summary("csmBatchNo"), summary("csmPayNameKind"), summary("csmPayNameDesc"), summary("csmCount").ToString})
        Assert.Equal(1000D, CDec(summary("csmAmount")))

        ' No notice before the batch is billed.
        Assert.Equal("", cashPayName1.CheckBillFlag(113, 4650))
        ' The refusal message is returned instead of sending.
        Assert.Equal("尚未完成入帳，無法發入帳通知。請先打勾「已完成入帳」。", cashPayNameList1.EmailSendBill(113, 46050, "0"))
        Assert.Empty(Mails.Take("payee46050@example.org"))
        Dim bill As DataTable = cashPayName1.SelectCashPayName1DT(113, 46050, 0)
        ' Sets the bill fields on the fetched row and saves them through the table update.
        bill.Rows(0)("csmAccNo") = "A01" : bill.Rows(0)("csmDate") = "2024/10/04" : bill.Rows(0)("csmUser") = "E46B"
        bill.Rows(0)("csmBillFlag") = "1" : bill.Rows(0)("csmBillDate") = New Date(2024, 10, 5)
        cashPayName1.UpdateCashPayName1DT(bill)
        ' Once billed, the check returns a lock message with the bill date in the local calendar.
        Assert.Equal("本批已入帳。入帳日期：113/10/05。無法修改或刪除。", cashPayName1.CheckBillFlag(113, 4650))

        WebContext.Open()
        Assert.Equal("", cashPayNameList1.EmailSendBill(113, 46050, "0"))
        Dim mail As String = Mails.Take("payee46050@example.org").Single()
        ' The total is written with a thousands separator, and the deposit date in the local
        ' calendar.
        Assert.Contains("總計：1,000元", mail)
        Assert.Contains("撥存日期：113/10/05", mail)
        ' The payee row is marked as sent.
        Assert.Equal("1", cashPayNameList.GetCashPayNameListDT(113, "050", "", "", "46050").Rows(0)("sendFlag"))
        ' A payee already told is told again only on a resend.
        Assert.Equal("", cashPayNameList1.EmailSendBill(113, 46050, "0"))
        Assert.Empty(Mails.Take("payee46050@example.org"))
        ' Mode "1" sends again even though the payee is already marked as sent.
        Assert.Equal("", cashPayNameList1.EmailSendBill(113, 46050, "1"))
        Assert.Single(Mails.Take("payee46050@example.org"))

        ' The bank media rows: a post-office bank splits the account into office and account numbers.
        Db.Exec("INSERT INTO basBankDFTop (BankNo, UseFlag) VALUES ('7000046', '0')")
        Db.Exec("INSERT INTO basBankDFDetail (BankNo, VariableName, FieldSize) VALUES ('7000046', '01', 4)")
        ' Sets UseFlag to '1' on the given bank's format row, which the next check reads.
        basBankDFTop.UpdateUseFlagValDT("7000046")
        Assert.Equal("7000046", basBankDFTop.SelectBasBankDFTopDT(" AND UseFlag='1'").Rows(0)("BankNo"))
        Dim media As DataRow = cashMediaFile.GetPayNameList1ToMedia(113, 46050).Rows.Cast(Of DataRow).Single()
        ' The post-office account splits as shown. The serial number is padded to four digits, and
        ' the date has no zero padding.
        Assert.Equal({"0001", "0567890", "1234", "王小明", "A100046050", "113/10/5", "十月電子支付"},
                     {media("資料流水號"), media("個人帳號"), media("個人分行").ToString, media("個人姓名"), media("個人身份證號"), media("入帳日期"), media("備註")})
        Assert.Equal({1000D, 1D}, {CDec(media("轉帳總金額")), CDec(media("轉帳總筆數"))})

        ' With no connection or transaction passed, the delete still clears both the summary row
        ' and the list rows.
        cashPayNameList1.AutoDeleteCashPayNameList1DT(113, 4650, Nothing, Nothing)
        Assert.Equal(0, cashPayName1.SelectCashPayName1DT(113, 46050, 0).Rows.Count + cashPayNameList1.SelectCashPayNameList1DT(" AND csmYear=113 AND csmNo=4650").Rows.Count)
    End Sub
    ''' <summary>
    ''' Numbers advances into the order table, then checks the outstanding balance and the totals of
    ''' one batch period.
    ''' </summary>
    <Fact>
    Public Sub AdvancesGetOrderNumbersAndTheBorrowTotalsRunBetweenTheLastTwoBatches()
        ' Advance 4660: 5000 borrowed and 2000 repaid, leaving 3000 outstanding.
        Db.Exec("INSERT INTO cashRePay (crpYear, crpNo, crpDate, crpMoney, crpRpDate, crpRpMoney, crpMemo) VALUES (146, 4660, '2024-03-10', 5000, '2024-03-15', 2000, N'出差預借')")
        Db.Exec("INSERT INTO cashRePay (crpYear, crpNo, crpDate, crpMoney, crpMemo) VALUES (146, 4661, '2024-03-01', 1000, N'會議預借')")
        ' Order numbers come in call order, 1 and then 2, under phase "3".
        cashRePay.InsertCashRePayToCashOrderNo("3", "0", 146, "S46D", 4660)
        cashRePay.InsertCashRePayToCashOrderNo("3", "0", 146, "S46D", 4661)
        Assert.Equal({"4660:1", "4661:2"}, CtrlSet.GetCashOrderNoDT("S46D", "3", "0", 146, parOrderTxt:="csmNo").Rows.Cast(Of DataRow).Select(Function(r) $"{r("csmNo")}:{r("cnOrderNo")}"))

        Dim advance As DataRow = cashRePay.SelectCashRePayDT(" AND RP.crpYear=146 AND RP.crpNo=4660").Rows.Cast(Of DataRow).Single()
        ' Dates are shown in the local calendar without zero padding.
        Assert.Equal({"113/3/10", "113/3/15", "出差預借", "S46D"}, {advance("預借日期"), advance("還款日"), advance("crpMemo"), advance("csCode")})
        Assert.Equal(3000D, CDec(advance("未歸還金額")))

        ' This batch was made on 3/20 and the one before on 3/5: this period runs after 3/5 up to 3/20.
        For Each b In {New With {.No = 4662, .Made = "2024-03-05 10:00"}, New With {.No = 4663, .Made = "2024-03-20 10:00"}}
            ' CreateDTime is set directly, because it decides where each batch's period starts and
            ' ends.
            Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, CreateDTime) VALUES (146, @p0, '0', @p1)", b.No, b.Made)
            ' b.No - 4661 gives order numbers 1 and 2.
            Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46D", "1", "0", b.No, 146, b.No - 4661))
        Next
        Dim totals As DataRow = cashRePay.GetCashBorrowData(146, 4663, "S46D").Rows(0)
        ' 4660 (borrowed 3/10, repaid 3/15) falls inside the period, giving 5000 and 2000. 4661
        ' (3/1) falls before it, giving 1000 borrowed and 0 repaid.
        Assert.Equal({5000D, 2000D, 1000D, 0D}, {CDec(totals("TotalCrpMoney")), CDec(totals("TotalCrpRpMoney")), CDec(totals("TotalBfCrpMoney")), CDec(totals("TotalBfCrpRpMoney"))})
    End Sub

    ''' <summary>
    ''' Writes two spending lists to the web output as an Excel sheet. Then reads the petty-cash
    ''' ledger for one budget unit and for another.
    ''' </summary>
    <Fact>
    Public Sub ThePaymentListGoesToTheResponseAsExcelAndTheLedgerFiltersByBudgetUnit()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmWorkUnitNo) VALUES (113, 46070, 'W46070', 'Gen', 'U46A')")
        AddPay(46070, 1, "李四")
        AddPayLine(46070, 1, 1, 600, "文具")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'O46A', N'文具費')")
        ' The batch is inserted directly, so its pay date can be set.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmBatchNo, csmSDate, csmEDate, csmPayDate) VALUES (113, 4670, '0', '070', '2024-11-01', '2024-11-30', '2024-11-15')")
        Assert.Equal("Y", BaseCash.InsertCashDtl1Data(113, 4670, 113, 46070, 1, 0, 0, 0, 0, 113, 1, 1))
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46E", "1", "0", 4670, 113, 1, "B070"))
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 4670, parCinDate:="113/11/10", parCinMoney:=300, parCinMemo:="撥補"))
        ' Puts the cash-in under order phase "2" of the same sort code.
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46E", "2", "0", 4670, 113, 1))

        WebContext.Open()
        ' Nothing comes back in the return value. The sheet is written to the output, which is
        ' read next.
        Assert.Equal(0, ShowReport.PrintExcel("Cash02", 113, 4670, parCsmKind:="0", parCsCode:="S46E").Tables.Count)
        Dim xls As String = WebContext.Output.ToString()
        Assert.Contains("零用金支用清單", xls)
        Assert.Contains("支用清單編號:B070", xls)
        ' Opening 0, income 300, spent 600: closing -300.
        Assert.Contains("<td>B070</td><td>113/11/01</td><td>113/11/01</td><td>P46A-O46A</td><td>-文具費</td><td>李四</td><td>付款</td><td>1</td><td>600.0000</td><td>0</td><td>300</td><td>600</td><td>-300</td><td>零用金支用清單</td><td>零用金</td><td>W46070-0-1</td>", xls)

        ' The spending list of the phase-1 tables (table kind 1) gives the batch's pay date as month and day.
        WebContext.Open()
        ShowReport.PrintExcel("cash01-02", 113, parSDate:="2024/11/01", parEDate:="2024/11/30", parTableKind:="1", parCsmKind:="0", parCsCode:="S46E")
        ' The month and day columns, 11 and 15, come from the batch's pay date.
        Assert.Contains("<td>600</td><td>0</td><td></td><td>3</td><td>支出</td><td>零用金備查簿</td><td>W46070</td><td>11</td><td>15</td>", WebContext.Output.ToString())

        ' The petty-cash ledger of phase 0, narrowed to one budget unit.
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4671, "113/11/05", "113/11/05"))
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4671, 113, 46070, 1, 0, 0, 0, 0, 113, 1, 1))
        Dim ledger As DataTable = ReportCash.GetCash01DT(113, "2024/11/01", "2024/11/30", "U46A")
        ' The income row has no MoneyOut and reads "". The spending row is the phase-0 line of
        ' 11/5, at 600.
        Assert.Equal({"11/10:撥補:", "11/5:文具:600"}, ledger.Select("MoneyOut IS NOT NULL OR CashMemo='撥補'").Select(Function(r) $"{r("CashDate")}:{r("CashMemo")}:{If(IsDBNull(r("MoneyOut")), "", CDec(r("MoneyOut")).ToString("0"))}").OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        ' Budget unit U46B has no payment, so no spending row is listed.
        Assert.Empty(ReportCash.GetCash01DT(113, "2024/11/01", "2024/11/30", "U46B").Select("MoneyOut IS NOT NULL"))
    End Sub

    ''' <summary>
    ''' A change to one settings row leaves the other rows of the same kind and user in place.
    ''' </summary>
    <Fact>
    Public Sub AChangeToOneSettingRowLeavesTheOthersOfTheSameKindAndUser()
        CtrlSet.InsertUnitData("0", "U46C", "E46H") : CtrlSet.InsertUnitData("0", "U46D", "E46H")
        ' Only U46C is removed; U46D remains.
        Assert.Equal("Y", CtrlSet.DeleteUnitData("0", "E46H", "U46C"))
        Assert.Equal("U46D", Joined("SELECT csuUnit FROM cashKindUnit WHERE csuUser='E46H'"))

        ' E46J approves for both E46H and E46I; only E46H's approver changes.
        CtrlSet.InsertUserPassData("0", "E46H", "E46J") : CtrlSet.InsertUserPassData("0", "E46H", "E46K") : CtrlSet.InsertUserPassData("0", "E46I", "E46J")
        Assert.Equal("Y", CtrlSet.DeleteUserPassData("0", "E46H", "E46K"))
        ' The row is matched by the old user and old approver, so only E46H's E46J row becomes
        ' E46L.
        Assert.Equal("Y", CtrlSet.UpdateUserPassData("0", "E46H", "E46L", parOldcupCskUser:="E46H", parOldcupPassUser:="E46J"))
        Assert.Equal("E46H:E46L,E46I:E46J", Joined("SELECT cupCskUser, cupPassUser FROM cashKindUserPass WHERE cupCskUser IN ('E46H','E46I')"))

        CtrlSet.InsertCashSortUserData("S46G", "E46J", "0") : CtrlSet.InsertCashSortUserData("S46G", "E46K", "0")
        ' Matched by the old pass user, so E46K becomes E46L and E46J is untouched.
        Assert.Equal("Y", CtrlSet.UpdateCashSortUserData("S46G", "E46L", "0", parOldcsuPassUser:="E46K"))
        Assert.Equal("E46J,E46L", Joined("SELECT csuPassUser FROM cashSortUser WHERE csCode='S46G'"))

        ' Order numbers: one batch is renumbered, and the next number counts per sort code.
        CtrlSet.InsertCashOrderNoData("S46G", "1", "0", 4680, 146, 1) : CtrlSet.InsertCashOrderNoData("S46G", "1", "0", 4681, 146, 2)
        ' Renumbers batch 4681 to 5 and leaves 4680 at 1.
        Assert.Equal("Y", CtrlSet.UpdateCashOrderNoData("S46G", "1", "0", 4681, 5, 146))
        Assert.Equal("4680:1,4681:5", Joined("SELECT csmNo, cnOrderNo FROM cashOrderNo WHERE csCode='S46G'"))
        ' S46H has no rows, so its next number is 1, whatever S46G holds.
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "0", "", 146, "S46H"))
    End Sub

    <Fact>
    Public Sub BatchesAreFoundByADateInTheirPeriodCashInByItsCreatorAndLinesOfPaymentKindTwo()
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4683, "113/03/01", "113/03/15"))
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("S46G", "0", "0", 4683, 113))
        ' 3/10 lies inside batch 4683's period of 3/1 to 3/15.
        Assert.Equal({4683}, ActCashDT.GetCashMainDT(113, parDate:="2024/03/10", parCsmKind:="0").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("csmNo"))))

        ' Only a modify user is given. The filter below finds the row by that user as creator.
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 46084, parCinDate:="113/03/05", parCinMoney:=100, parModifyUser:="E46M"))
        Assert.Equal({46084}, ActCashDT.GetCashInDT(113, parStatus:="2", parCreateUser:="E46M").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("cinNo"))))

        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum) VALUES (113, 46084, 'W46084', 'Gen')")
        AddPay(46084, 1)
        AddPayLine(46084, 1, 1, 700)
        ' The line belongs to no batch, yet it is listed under payment kind "2".
        Assert.Single(ActCashDT.GetCashDtlDT(113, 0, parStatus:="2", parOrderTxt:="acmWordNum", parPaymentKind:="2").Select("acmNo=46084"))
    End Sub

    ''' <summary>
    ''' Reports take their year from the key, accept local dates and letter patterns, and report an
    ''' empty payment list.
    ''' </summary>
    <Fact>
    Public Sub TheReportsKeepToTheYearAndTakeLocalDatesAndLetterCodes()
        ' Batch 4601 of phase 1 exists in 112 and 113; the status of 113's leaves 112's out.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmMoney) VALUES (112, 4601, '0', '2023-02-01', '2023-02-28', 9000)")
        ' The same batch number exists in years 112 and 113, with money 9000 and 500.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmMoney) VALUES (113, 4601, '0', '2024-02-01', '2024-02-29', 500)")
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 46085, parCinDate:="113/02/10", parCinMoney:=300))
        Dim status As DataRow = ReportCash.GetCashStatusDT(113, 4601).Rows.Cast(Of DataRow).Single()
        ' Income is the 300 cash-in. Spending is year 113's 500; year 112's 9000 is not counted.
        Assert.Equal({300D, 500D}, {CDec(status("本期收入")), CDec(status("本期支出"))})
        ' Closing balance = opening + 300 - 500.
        Assert.Equal(CDec(status("上期結存")) + 300D - 500D, CDec(status("本期結存")))

        ' The ledger by work unit, plan and outlay code, with dates in the local calendar.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmWorkUnitNo) VALUES (113, 46086, 'W46086', 'Gen', 'U46E')")
        AddPay(46086, 1)
        AddPayLine(46086, 1, 1, 450, "郵資")
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 4686, "113/02/05", "113/02/05"))
        Assert.Equal("Y", BaseCash.InsertCashDtlData(113, 4686, 113, 46086, 1, 0, 0, 0, 0, 113, 1, 1))
        ' Dates are passed in local form. The plan and outlay codes are LIKE patterns matching
        ' P46A and O46A.
        Dim spent = ReportCash.GetCash01DT(113, "113/02/01", "113/02/29", Nothing, "U46E", "P46%", "O46%").Select("MoneyOut IS NOT NULL")
        Assert.Equal({"2/5:郵資:450"}, spent.Select(Function(r) $"{r("CashDate")}:{r("CashMemo")}:{CDec(r("MoneyOut")):0}"))

        ' A payment list with no rows is reported as such.
        WebContext.Open()
        ' No rows exist for batch 4699 under sort S46Z.
        Assert.Equal(0, ShowReport.PrintExcel("Cash05", 113, 4699, parCsmKind:="1", parCsCode:="S46Z").Tables.Count)
    End Sub

    ''' <summary>
    ''' Two billed batches share main number 46087. Each has its own payee.
    ''' </summary>
    <Fact>
    Public Sub BatchesSharingAMainNumberListAndNotifyEachPayeeOnce()
        For Each b In {New With {.No = 4687, .DNo = 1, .Code = "46087"}, New With {.No = 4688, .DNo = 2, .Code = "46088"}}
            Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmBillFlag, csmBillDate, CreateDTime) VALUES (113, 46087, @p0, '1', '2024-10-31', '2024-10-31 15:00')", b.No)
            Db.Exec("INSERT INTO cashPayNameList1 (csmYear, csmMainNo, csmNo, csmDNo, payCode, csmEMail, csmPayMemo, csmBillAmount) VALUES (113, 46087, @p0, @p1, @p2, @p3, N'差旅費', 800)", b.No, b.DNo, b.Code, $"payee{b.Code}@example.org")
        Next
        ' One row comes back for that main number and date.
        Assert.Single(cashPayNameList.GetCashPayNameListDT(113, "", "", "2024/10/31", "46087").Rows)

        WebContext.Open()
        ' One send covers both batches, and each payee receives exactly one mail.
        Assert.Equal("", cashPayNameList1.EmailSendBill(113, 46087, "0"))
        Assert.Equal({1, 1}, {Mails.Take("payee46087@example.org").Count, Mails.Take("payee46088@example.org").Count})

        ' A user's own entries of kind 3 are listed for the year asked, the end day included.
        Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmPayNameKind, CreateUser, CreateDTime) VALUES (113, 46089, 4689, '3', 'E46N', '2024-10-31 15:00')")
        Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmPayNameKind, CreateUser, CreateDTime) VALUES (113, 46090, 4690, '3', 'E46P', '2024-10-30 09:00')")
        Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmPayNameKind, CreateUser, CreateDTime) VALUES (112, 46091, 4691, '3', 'E46N', '2023-10-30 09:00')")
        ' Only E46N's entry from year 113 is listed. It was made on the end day, so that day
        ' counts in full. E46P's entry and the year-112 entry are left out.
        Assert.Equal({46089}, cashPayName1.SelectCashPayName1DT(113, "9", "E46N", "", "", "2024/10/31", "", "").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("csmMainNo"))))
    End Sub
    ''' <summary>
    ''' A rejection saved in mode "5" stays "0". A cash-in keeps its creator when a modify user is
    ''' also given.
    ''' </summary>
    <Fact>
    Public Sub ARejectedBatchStaysRejectedAndACashInKeepsItsCreator()
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(113, 4695, "0", "113/04/01", "113/04/30", "095", "退件", 1, 100, parCreateUser:="E46A"))
        Assert.Equal("Y", BaseCash.EditCashMain1Data(113, 4695, "0", "113/04/01", "113/04/30", "095", "退件", 1, 100, parModifyUser:="E46B", parCsmPassFlag:="0", parModFlag:="5"))
        Assert.Equal("0", Db.Value("SELECT csmPassFlag FROM cashMain1 WHERE csmYear=113 AND csmNo=4695"))
        Assert.Equal("Y", BaseCash.InsertCashInData(113, 46095, parCinDate:="113/05/03", parCinMoney:=10, parCreateUser:="E46A", parModifyUser:="E46B"))
        Assert.Equal("E46A", Db.Value("SELECT CreateUser FROM cashIn WHERE cinYear=113 AND cinNo=46095"))
        ' Cleans up directly, because the batch and the cash-in are removed in one statement
        ' batch.
        Db.Exec("DELETE FROM cashMain1 WHERE csmYear=113 AND csmNo=4695; DELETE FROM cashIn WHERE cinYear=113 AND cinNo=46095")
    End Sub
End Class
