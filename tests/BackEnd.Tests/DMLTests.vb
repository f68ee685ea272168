Imports DB.OffSet.DAT

''' <summary>Part 005 (off-set of prepayments): rows of year 114, case numbers 5101 to 5199.</summary>
<Collection("Database")>
Public Class DMLTests
    ''' <summary>One off-set header through the part's own insert.</summary>
    Private Shared Sub AddPay1(ByVal no As Integer, ByVal payNo1 As Integer, Optional ByVal month As Integer = 5, Optional ByVal passFlag As String = Nothing,
                               Optional ByVal money As Double = 0, Optional ByVal payKind As String = Nothing)
        ' Every helper header belongs to year 114 under payment 114/1 and has a fixed day and
        ' create user. The month, pass flag, money and pay kind vary per fact, and payNo1 numbers
        ' the off-set under pay 1.
        Assert.Equal("Y", DML.InsertActPay1Data(114, no, 114, 1, payNo1, 114, month, 10, "2025/05/10", parAcpMoney:=money, parAcpCreateUser:="王小明",
                                                parAcpPassFlag:=passFlag, parAcpPassUser:="陳審核", parAcpPayKind:=payKind))
    End Sub

    ''' <summary>One off-set line (visa line acvNo of payment 1) through the part's own insert.</summary>
    Private Shared Sub AddPayVisa1(ByVal no As Integer, ByVal acvNo As Integer, ByVal payNo1 As Integer, ByVal money As Double, Optional ByVal adjust As Double = 0,
                                   Optional ByVal planCode As String = Nothing)
        ' Every helper line is a prepaid line (flag "1") of payment 114/1 with outlay year 114.
        ' payNo1, the twelfth argument, names the off-set the line belongs to, and the case number
        ' is passed again as the eleventh.
        Assert.Equal("Y", DML.InsertActPayVisa1Data(114, no, 114, 1, acvNo, 0, 0, 0, 0, 1, no, payNo1, 1, parAcvPlanCode:=planCode, parAcvOutlayYear:=114,
                                                    parAcvPrePayFlag:="1", parAcvMoney:=money, parAcvAdjustMoney:=adjust))
    End Sub

    ''' <summary>
    ''' Reads the first row of a query on its own connection; SqlDataAdapter.Fill opens and closes
    ''' that connection itself. Rows(0) throws IndexOutOfRangeException when nothing matches.
    ''' </summary>
    Private Shared Function Row(ByVal sql As String) As DataRow
        Dim dt As New DataTable
        Using cn As SqlConnection = Db.Connection()
            Call New SqlDataAdapter(sql, cn).Fill(dt)
        End Using
        Return dt.Rows(0)
    End Function

    <Fact>
    Public Sub InsertReadEditDeleteAnOffSetHeader()
        Assert.Equal("Y", DML.InsertActPay1Data(114, 5101, 114, 1, 1, 114, 5, 20, "2025/05/20", paracpMarkDate:="1140521", parAcpTeaCode:="T1",
                                                parAcpMoney:=1234.5, parAcpMemo:="沖銷預付款", parAcpCreateUser:="王小明",
                                                parAcpPassFlag:="1", parAcpPassUser:="陳審核", parAcpPassBat:=3, parAcpSubMemo:="子摘要", parAcpPayKind:="0"))

        Dim row As DataRow = DQL.GetActPay1DT(114, 5101, parAcpPayYear:=114, parAcpPayNo:=1).Rows(0)
        Assert.Equal(1234.5D, CDec(row("acpMoney")))
        ' The mark date's leading 114 is read as a year 1911 below the calendar year, so it comes
        ' back in 2025.
        Assert.Equal(New Date(2025, 5, 21), CDate(row("acpMarkDate")))
        ' Only parAcpCreateUser was given, so the insert stores the creator as the modifier too.
        Assert.Equal({"沖銷預付款", "子摘要", "王小明", "1", "陳審核"}, {row("acpMemo"), row("acpSubMemo"), row("acpModifyUser"), row("acpPassFlag"), row("acpPassUser")})
        Assert.Equal(3, CInt(row("acpPassBat")))
        ' With pass flag "1", the pass date is set to the current day.
        Assert.Equal(Today, CDate(row("acpPassDate")))

        ' A flag other than "1" clears the pass columns.
        Assert.Equal("Y", DML.EditActPay1Data(114, 5101, 114, 1, 1, 114, 6, 15, "2025/06/15", parAcpMoney:=2000, parAcpMemo:="改列",
                                              parAcpModifyUser:="李會計", paracpPassFlag:="0"))
        row = DQL.GetActPay1DT(114, 5101, parAcpPayYear:=114, parAcpPayNo:=1).Rows(0)
        Assert.Equal(2000D, CDec(row("acpMoney")))
        Assert.Equal({"改列", "李會計", "0"}, {row("acpMemo"), row("acpModifyUser"), row("acpPassFlag")})
        Assert.Equal(6, CInt(row("acpPayMonth")))
        Assert.True(IsDBNull(row("acpPassUser")) AndAlso IsDBNull(row("acpPassDate")) AndAlso IsDBNull(row("acpPassBat")))
        ' The edit leaves the create user as the insert stored it.
        Assert.Equal("王小明", row("acpCreateUser"))

        ' After this delete, no header of case 5101 is left.
        Assert.Equal("Y", DML.DeleteActPay1Data(114, 5101, 0, 114, 1, 1, "李會計"))
        Assert.Equal(0, DQL.GetActPay1DT(114, 5101).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertEditDeleteOffSetLines()
        Assert.Equal("Y", DML.InsertActPayVisa1Data(114, 5102, 114, 1, 1, 0, 0, 0, 0, 1, 5102, 1, 1, parAcvPlanCode:="P5102", parAcvOutlayYear:=114,
                                                    parAcvOutlayCode:="O5102", parAcvAccKind:="1", parAcvPrePayFlag:="1", parAcvMoney:=3000,
                                                    parAcvMemo:="第一筆", parAcvBgtKindSet:="A", parAcvBgtDepCode:="D5102", parAcvDesc:="預付沖銷"))
        ' The carry-over insert adds the budget-kind amount.
        Assert.Equal("Y", DML.InsertActPayVisa1DataForCarryOver(114, 5102, 114, 1, 2, 0, 0, 0, 0, 1, 5102, 1, 1, parAcvPrePayFlag:="Y", parAcvMoney:=800,
                                                                parAcvBgtKindMoney:=700))
        ' Each read adds the acvNo to this prefix.
        Dim lineSql As String = "SELECT * FROM actPayVisa1 WHERE acmYear = 114 AND acmNo = 5102 AND acvNo = "
        Dim line As DataRow = Row(lineSql & "1")
        Assert.Equal(3000D, CDec(line("acvMoney")))
        Assert.Equal({"第一筆", "1", "預付沖銷", "A", "D5102"}, {line("acvMemo"), line("acvPrePayFlag"), line("acvDesc"), line("acvBgtKindSet"), line("acvBgtDepCode")})
        Assert.Equal(114, CInt(line("acvOutlayYear")))
        ' An adjustment that was not given is stored as NULL, not 0.
        Assert.True(IsDBNull(line("acvAdjustMoney")))
        line = Row(lineSql & "2")
        Assert.Equal(700D, CDec(line("acvBgtKindMoney")))
        Assert.Equal("0", line("acvPrePayFlag"))

        ' The visa amount 3000, amount 2500, adjustment -100 and pass amount 2400 are written as
        ' given.
        DML.EditActPayVisa1Data(114, 5102, 114, 1, 1, 0, 0, 0, 0, 1, 5102, 1, 1, parAcvPlanCode:="P5102", parAcvOutlayYear:=114, parAcvPrePayFlag:="1",
                                parAcvVisaMoney:=3000, parAcvMoney:=2500, parAcvMemo:="改為二千五", parAcvAdjustMoney:=-100, parAcvPassMoney:=2400)
        line = Row(lineSql & "1")
        Assert.Equal({2500D, 3000D, -100D, 2400D}, {CDec(line("acvMoney")), CDec(line("acvVisaMoney")), CDec(line("acvAdjustMoney")), CDec(line("acvPassMoney"))})
        Assert.Equal("改為二千五", line("acvMemo"))

        ' Both lines carry off-set 1, so deleting off-set 1 removes every line of the case.
        Assert.Equal("Y", DML.DeleteActPayVisa1Data(114, 5102, 114, 1, 1))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actPayVisa1 WHERE acmYear = 114 AND acmNo = 5102")))
    End Sub

    <Fact>
    Public Sub InsertReadDeleteGbaLines()
        ' These code rows supply the names that the GBA read returns as PlanName and accKindName.
        Db.Exec("INSERT INTO codPlanCode (plnPlanCode, codCodeVer, plnPlanName) VALUES ('P5103', '114', N'一般行政')")
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('K5103', N'經常門')")
        ' Two lines of case 5199 are both booked to case 5103. They differ in acvNo and in the
        ' off-set number, 1 and 2, given as the eleventh argument.
        Assert.Equal("Y", DML.InsertPayVisa1GBAData(114, 5199, 1, 0, 0, 0, 0, 114, 1, 1, 1, 1, 5103, "P5103", "114", "O5103", "S1", "K5103", "1"))
        Assert.Equal("Y", DML.InsertPayVisa1GBAData(114, 5199, 2, 0, 0, 0, 0, 114, 1, 1, 2, 1, 5103, "P5103", "114", "O5103", "S1", "K5103", "0"))

        ' Read by the case the lines are booked to (acmNoPrv), not by their own acmNo.
        Dim dt As DataTable = DQL.GetActPayVisa1GBADT(114, 5103)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({"一般行政", "經常門", "5199", "114"}, {dt.Rows(0)("PlanName"), dt.Rows(0)("accKindName"), CStr(dt.Rows(0)("acmNo")), CStr(dt.Rows(0)("acvOutlayYear"))})

        ' Only the lines of off-set 1 go.
        Assert.Equal("Y", DML.DeleteActPayVisa1GBAData(114, 5103, 114, 1, 1))
        dt = DQL.GetActPayVisa1GBADT(114, 5103)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(2, CInt(dt.Rows(0)("acpPayNo1")))
    End Sub

    <Fact>
    Public Sub CarryOverCopiesTheBudgetKindSetOnce()
        ' The source line in actPayVisa carries budget-kind set B2.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvBgtKindSet) VALUES (114, 5104, 114, 1, 1, 0, 0, 0, 0, 1, 'B2')")
        AddPayVisa1(5104, 1, 1, 500)
        ' The off-set line starts with a different set, A1, so the copy can be seen.
        Db.Exec("UPDATE actPayVisa1 SET acvBgtKindSet = 'A1' WHERE acmYear = 114 AND acmNo = 5104")

        CarryOverFun.UpdateAcvBgtKindSetByActPayVisa1(114, 5104, 114, 1, 1)
        ' The copied set and acvAutoTRFlag "1" are checked in one value. Under SQL Server's
        ' default null handling, a NULL in either part makes the whole concatenation NULL.
        Assert.Equal("B2|1", Db.Value("SELECT acvBgtKindSet + '|' + acvAutoTRFlag FROM actPayVisa1 WHERE acmYear = 114 AND acmNo = 5104"))

        ' A line already carried over is left alone.
        Db.Exec("UPDATE actPayVisa SET acvBgtKindSet = 'C3' WHERE acmYear = 114 AND acmNo = 5104")
        ' The rerun comes after the source has changed to C3.
        CarryOverFun.UpdateAcvBgtKindSetByActPayVisa1(114, 5104, 114, 1, 1)
        Assert.Equal("B2", Db.Value("SELECT acvBgtKindSet FROM actPayVisa1 WHERE acmYear = 114 AND acmNo = 5104"))
    End Sub

    <Fact>
    Public Sub PrepaymentsToOffSet()
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D5105', N'總務科')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum, acmWorkUnitNo, acmMoney, acmMemo) VALUES " &
                "(114, 5105, 'K5105', '11405105', 'D5105', 9000, N'案摘要'), (114, 5106, 'K5106', '11405106', 'D5105', 100, NULL), (114, 5107, 'K5105', '11405107', 'D5105', 100, NULL)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMoney, acpMemo, acpModifyUser) VALUES " &
                "(114, 5105, 114, 1, 5000, N'預付款', N'王小明'), (114, 5106, 114, 1, 100, NULL, N'王小明'), (114, 5107, 114, 1, 100, NULL, N'王小明')")
        ' 5107 has no prepaid line, so it has nothing to off-set.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag) VALUES " &
                "(114, 5105, 114, 1, 1, 0, 0, 0, 0, 1, '1'), (114, 5105, 114, 1, 2, 0, 0, 0, 0, 1, '1'), (114, 5106, 114, 1, 1, 0, 0, 0, 0, 1, '1'), (114, 5107, 114, 1, 1, 0, 0, 0, 0, 1, '0')")
        ' The last one to touch its off-sets is shown as the modifier.
        AddPay1(5105, 1)
        ' The modifier is changed on actPay1 alone, so the listing's acpModifyUser is seen to come
        ' from the off-set header.
        Db.Exec("UPDATE actPay1 SET acpModifyUser = N'李會計' WHERE acmYear = 114 AND acmNo = 5105")

        ' Kind K5105 matches cases 5105 and 5107, but only 5105 has a prepaid visa line.
        Dim dt As DataTable = DQL.GetActPayDT(114, parAcmKidNum:="K5105")
        Assert.Equal(1, dt.Rows.Count)
        Dim row As DataRow = dt.Rows(0)
        Assert.Equal(5105, CInt(row("acmNo")))
        Assert.Equal(5000D, CDec(row("acpMoney")))
        ' acmMemo carries the pay memo, not the case memo. WorkDepName is the codDepartName name
        ' of unit D5105.
        Assert.Equal({"李會計", "總務科", "預付款", "11405105"}, {row("acpModifyUser"), row("WorkDepName"), row("acmMemo"), row("acmWordNum")})

        ' Without a kind number every kind is listed; the second form leaves out the kinds it is given.
        Assert.Equal(1, DQL.GetActPayDT(114, parAcmNoPrv:=5106).Rows.Count)
        ' parAcmKidNumNot takes a comma list of kinds to leave out. The where text uses the
        ' query's alias P to keep cases 5105 to 5107, so only 5106, of kind K5106, remains.
        dt = DQL.GetActPayDT2(114, parAcmKidNumNot:="K5105,K9", parWhereTxt:=" And P.acmNo Between 5105 And 5107")
        Assert.Equal({5106}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub VisaLinesWithWhatIsLeftToOffSet()
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D5108', N'會計室')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmWorkUnitNo) VALUES (114, 5108, 3, 'D5108')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear) VALUES (114, 5108, 1, 113)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMarkUnitNo) VALUES (114, 5108, 114, 1, 'D5108')")
        ' The visa line of case 5108 has 10000 to off-set.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (114, 5108, 114, 1, 1, 0, 0, 0, 0, 1, '1', 10000)")
        AddPayVisa1(5108, 1, 1, 3000)
        ' Off-set 2 on the same visa line has amount 2000 with adjustment 500.
        AddPayVisa1(5108, 1, 2, 2000, 500)

        Dim dt As DataTable = DQL.GetActPayVisaDT(114, 5108, 0, 114, 1, parAcpPayNo1:=2)
        Assert.Equal(1, dt.Rows.Count)
        Dim row As DataRow = dt.Rows(0)
        ' 10000 less off-set 1's 3000, less this off-set's 2000 plus 500, leaves 4500.
        Assert.Equal(4500D, CDec(row("VisaMoneyLeft")))
        ' This off-set's amount plus its adjustment: 2000 + 500.
        Assert.Equal(2500D, CDec(row("TotalPayThisTime")))
        ' The budget year 113 comes from actVisa and the month 3 from actMain.
        Assert.Equal({113, 3}, {CInt(row("acvBgtYear")), CInt(row("acvBgtMonth"))})
        ' All four unit values trace back to the case's work unit D5108, named through
        ' codDepartName.
        Assert.Equal({"D5108", "會計室", "會計室", "D5108"}, {row("acvBgtDepCode"), row("acvBgtDepName"), row("BgtDepName"), row("acmBgtUnitNo")})
        ' With only the year given, the lines of every case of that year are listed.
        Assert.Contains(DQL.GetActPayVisaDT(114).Rows.Cast(Of DataRow), Function(r) CInt(r("acmNo")) = 5108)
    End Sub

    <Fact>
    Public Sub OffSetHeadersAndLines()
        Db.Exec("INSERT INTO codPlanCode (plnPlanCode, codCodeVer, plnPlanName) VALUES ('P5109', '114', N'業務推展')")
        ' Header 2 is inserted first, passed, with amount 800. Header 1 has month 4 and amount
        ' 300.
        AddPay1(5109, 2, money:=800, passFlag:="1")
        AddPay1(5109, 1, money:=300, month:=4)
        AddPayVisa1(5109, 1, 1, 300, planCode:="P5109")
        AddPayVisa1(5109, 1, 2, 800, planCode:="P5109")
        ' Only off-set 2's line gets the GBC columns. The stale acvExchNo 'OLD' shows which column
        ' the read uses.
        Db.Exec("UPDATE actPayVisa1 SET acvWTranBNo = 'B1', acvWExchNo = 'X77', acvExchNo = 'OLD' WHERE acmYear = 114 AND acmNo = 5109 AND acpPayNo1 = 2")

        Dim heads As DataTable = DQL.GetActPay1DT(114, 5109, parAcpPayYear:=114, parAcpPayNo:=1)
        ' The headers come back in off-set order even though header 2 was inserted first.
        Assert.Equal({1, 2}, heads.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpPayNo1"))).ToArray())
        ' The month filter keeps only header 1, the one with month 4.
        Assert.Equal(1, DQL.GetActPay1DT(114, 5109, parAcpPayMonth:=4).Rows.Count)

        Dim lines As DataTable = DQL.GetActPayVisa1DT(114, 5109, 0, 1, parAcpPayNo1:=2)
        Assert.Equal(1, lines.Rows.Count)
        Dim row As DataRow = lines.Rows(0)
        ' After year 104 the voucher number comes from the GBC columns.
        Assert.Equal({"X77", "1", "業務推展", "1", "陳審核"}, {row("acvExchNo"), row("EditFlag"), row("PlanName"), row("acpPassFlag"), row("acpPassUser")})
        ' acpMoney is the header's amount 800.
        Assert.Equal(800D, CDec(row("acpMoney")))
        ' Off-set 1, whose header was inserted without a pass flag, gives EditFlag "0".
        Assert.Equal("0", DQL.GetActPayVisa1DT(114, 5109, 0, 1, parAcpPayNo1:=1).Rows(0)("EditFlag"))
    End Sub

    <Fact>
    Public Sub PayNo1ValuesInUse()
        AddPay1(5110, 1)
        AddPay1(5110, 2)
        AddPay1(5110, 3, payKind:="1")
        ' Off-set 3 has pay kind "1" and is left out. The others come back highest first.
        Dim dt As DataTable = DQL.GetAllPayNo1ValDT(114, "5110", "114", 1)
        Assert.Equal({2, 1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpPayNo1"))).ToArray())
        ' With a fifth argument of 2, one row remains.
        Assert.Equal(1, DQL.GetAllPayNo1ValDT(114, "5110", "114", 1, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub EditingALineLeavesTheSameLineOfAnotherOffSetAlone()
        AddPayVisa1(5112, 1, 1, 300)
        AddPayVisa1(5112, 1, 2, 800)

        ' The edit is keyed by acvNo 1 and off-set 1, the twelfth argument.
        DML.EditActPayVisa1Data(114, 5112, 114, 1, 1, 0, 0, 0, 0, 1, 5112, 1, 1, parAcvOutlayYear:=114, parAcvPrePayFlag:="1", parAcvMoney:=350,
                                parAcvMemo:="改為三五零")
        Dim lineSql As String = "SELECT * FROM actPayVisa1 WHERE acmYear = 114 AND acmNo = 5112 AND acvNo = 1 AND acpPayNo1 = "
        Dim line As DataRow = Row(lineSql & "1")
        Assert.Equal(350D, CDec(line("acvMoney")))
        Assert.Equal("改為三五零", line("acvMemo"))
        line = Row(lineSql & "2")
        Assert.Equal(800D, CDec(line("acvMoney")))
        Assert.True(IsDBNull(line("acvMemo")))
    End Sub

    <Fact>
    Public Sub ADuplicateHeaderIsShownOrThrownToTheCallersTransaction()
        ' The web context gives the insert a response to write its message to.
        Dim page As Web.HttpContext = WebContext.Open()
        AddPay1(5111, 1)
        ' Its own transaction: rolled back, shown to the user, "N".
        Assert.Equal("N", DML.InsertActPay1Data(114, 5111, 114, 1, 1, 114, 5, 10, Nothing, parAcpCreateUser:="王小明"))
        ' Flushing moves the buffered response into WebContext.Output for the check.
        page.Response.Flush()
        Assert.Contains("<script>alert(", WebContext.Output.ToString())

        ' The caller's transaction: thrown back to the caller, which rolls back.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The command shares the connection and transaction, so the inserts run inside it.
            Dim cm As New SqlCommand() With {.Connection = cn, .Transaction = trans}
            ' A new off-set 2 succeeds inside the caller's transaction.
            Assert.Equal("Y", DML.InsertActPay1Data(114, 5111, 114, 1, 2, 114, 5, 10, Nothing, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            Assert.Throws(Of SqlException)(Function() DML.InsertActPay1Data(114, 5111, 114, 1, 1, 114, 5, 10, Nothing, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            ' Rolling back also undoes off-set 2.
            trans.Rollback()
        End Using
        ' Only the helper's off-set 1 remains.
        Assert.Equal({1}, DQL.GetAllPayNo1ValDT(114, "5111", "114", 1).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpPayNo1"))).ToArray())
    End Sub
End Class
