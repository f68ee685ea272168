Imports DB.ObbeNor.DAT

''' <summary>
''' The xUnit "Database" collection keeps this class's facts from running in parallel with the other
''' classes in that collection, since they all write rows to one shared database. Every case number
''' used here is in the 43000s.
''' </summary>
<Collection("Database")>
Public Class CoreFunTests
    ''' <summary>
    ''' Builds one case of year 113: an actMain head and its single sub-case 1 in actMain1. The head
    ''' and the sub-case carry different months (3 and 5) and different units (U43M against U43A and
    ''' B43A), so the values a lookup hands back show which row it read.
    ''' </summary>
    Private Shared Sub AddCase(ByVal no As Integer, ByVal wordNum As String, ByVal unitPass As String)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMonth, acmBgtKind, acmWorkUnitNo, acmWorkUserNo, acmUnitPassFlag) VALUES (113, @p0, @p1, 'K43A', 3, '0', 'U43M', 'E43A', '0')", no, wordNum)
        ' Only the sub-case's unit-pass flag varies between callers. Under mod flag "2" it decides
        ' whether the case is found without parShowNotUnitPass.
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMonth, acmWorkUnitNo, acmBgtUnitNo, acmWorkUserNo, acmUnitPassFlag) VALUES (113, @p0, 1, 5, 'U43A', 'B43A', 'E43A', @p1)", no, unitPass)
    End Sub

    ''' <summary>
    ''' Gives case no one counted pay row and one pay1 row carrying the given flags. It also adds an
    ''' automatic prepayment whose '0' flags would make the pay rows disagree if that row were
    ''' counted.
    ''' </summary>
    Private Shared Sub AddPay(ByVal no As Integer, ByVal payFlag As String, ByVal pay1Flag As String)
        ' Pay 1 takes payFlag for both its general and its unit pass flag, so these two flags
        ' cannot be told apart through this helper. The fact about mod flags outside 2 and 3
        ' writes them separately.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPayNoPrv, acpPassFlag, acpUnitPassFlag) VALUES (113, @p0, 113, 1, 1, 1, @p1, @p1)", no, payFlag)
        ' An automatic prepayment is not counted.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPayNoPrv, acpPassFlag, acpUnitPassFlag, acpAutoPrePayFlag) VALUES (113, @p0, 113, 2, 1, 2, '0', '0', '1')", no)
        ' The pay1 row points back to pay 1 through acpPayNoPrv 1. Its acpPassFlag is the other
        ' end compared with pay 1's flag.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acmNo1, acpPayNoPrv, acpPassFlag) VALUES (113, @p0, 113, 1, 1, 1, 1, @p1)", no, pay1Flag)
    End Sub

    <Fact>
    Public Sub AWordNumberGivesTheSortUnitMonthAndPassFlagOfItsCase()
        AddCase(43001, "W43001", "1")
        AddPay(43001, "1", "1")
        ' The sort unit, month and pass flag come back through ByRef arguments, which start as
        ' Nothing and 0.
        Dim dep As String = Nothing, month As Integer, flag As String = Nothing
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W43001", 0, "2", "", "", "0", parSortDepCode:=dep, parSortMonth:=month, parSortPassFlag:=flag))
        ' U43A and 5 are the sub-case's work unit and month, not the head's U43M and 3. The flag
        ' is "1" because pay 1 and its pay1 row both say "1", and the automatic prepayment's '0'
        ' is ignored.
        Assert.Equal({"U43A", "5", "1"}, {dep, CStr(month), flag})
    End Sub

    <Fact>
    Public Sub UnitPassBudgetKindCategoryAndPayFlagsDecideTheAnswer()
        ' Case 43002 has passed its unit and all its pay flags are "1". Case 43003 has not passed
        ' its unit, and its pay row says "1" while its pay1 row says "0".
        AddCase(43002, "W43002", "1")
        AddPay(43002, "1", "1")
        AddCase(43003, "W43003", "0")
        AddPay(43003, "1", "0")
        ' The kind name stored here is the one the redirect message shows for K43A when the
        ' category list leaves that kind out.
        Db.Exec("INSERT INTO actKind (kidNum, kidName) VALUES ('K43A', N'差旅費43')")
        Dim dep As String = Nothing, month As Integer, flag As String = Nothing

        ' An unknown word number gives the not-found message with that number put into it.
        Assert.Equal("找不到 W43999 該筆資料。", CoreFun.ChkSearchAcmWordNumP(113, "W43999", 0, "2", "", "", "0"))
        ' Under mod flag "2" a case that has not passed its unit is found only when asked for.
        Assert.Equal("找不到 W43003 該筆資料。", CoreFun.ChkSearchAcmWordNumP(113, "W43003", 0, "2", "", "", "0"))
        ' Asking for cases that have not passed their unit finds 43003, and it fills the sort
        ' values.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W43003", 0, "2", "", "", "0", parShowNotUnitPass:="1", parSortDepCode:=dep, parSortMonth:=month, parSortPassFlag:=flag))
        ' Pay rows that disagree give no pass flag.
        Assert.Equal("", flag)

        ' With the last argument "1", a found case is turned away with a fixed message that names
        ' another unit in place of "OK".
        Assert.Equal("動支編號：W43002 是《財物請購請示作業》資料，請至該單元尋找。", CoreFun.ChkSearchAcmWordNumP(113, "W43002", 0, "2", "", "", "1"))
        ' K43A is not in the list "K43B,K43C", so the answer names the case's kind by its actKind
        ' name and points to that unit.
        Assert.Equal("動支編號：W43002 是《差旅費43》的資料，請至該單元尋找。", CoreFun.ChkSearchAcmWordNumP(113, "W43002", 0, "2", "", "K43B,K43C", "0"))
        ' Categories compare without case; the sort unit follows parLoadSortDepFlag.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W43002", 1, "2", "", "k43b,k43a", "0", parLoadSortDepFlag:="1", parSortDepCode:=dep, parSortMonth:=month, parSortPassFlag:=flag))
        ' The list "k43b,k43a" matches K43A once case is ignored. With parLoadSortDepFlag "1" the
        ' sort unit is the budget unit B43A, not the work unit U43A, while the month and flag stay
        ' as before.
        Assert.Equal({"B43A", "5", "1"}, {dep, CStr(month), flag})
    End Sub

    <Fact>
    Public Sub OutsideModFlags2And3BothEndsOfThePayFlagsReadTheUnitPassFlag()
        ' Case 43005 has passed its unit; its pay rows are written by hand so the general and unit
        ' flags can differ.
        AddCase(43005, "W43005", "1")
        ' Passed in general but not by the unit; the other-part row agrees with the unit flag.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPayNoPrv, acpPassFlag, acpUnitPassFlag) VALUES (113, 43005, 113, 1, 1, 1, '1', '0')")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acmNo1, acpPayNoPrv, acpPassFlag) VALUES (113, 43005, 113, 1, 1, 1, 1, '0')")
        Dim flag As String = Nothing
        ' Mod flag "1" is outside the flags 2 and 3.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W43005", 0, "1", "", "", "0", parSortPassFlag:=flag))
        ' Pay 1's unit flag '0' agrees with the pay1 row's '0', giving "0". Had the general flag
        ' '1' been read, the two ends would disagree and the flag would be "", as with case 43003.
        Assert.Equal("0", flag)
    End Sub

    <Fact>
    Public Sub TheHistoryListFindsOnlyTheSignedInUsersOwnOrAssignedCases()
        ' Case 43004 is worked by E43A, as AddCase sets it, and is assigned to E43B through
        ' actMain1Ass with no unit.
        AddCase(43004, "W43004", "1")
        Db.Exec("INSERT INTO actMain1Ass (acmYear, acmNo, acmNo1, assNo, assWorkUnitNo, assWorkUserNo) VALUES (113, 43004, 1, 1, NULL, 'E43B')")
        For Each user In {"E43A", "E43B"}
            ' Opens a web context carrying the given Default_UserName and Default_UnitNo, which
            ' the history-list search (parHisListFlag "9") goes by.
            WebContext.Open(New Dictionary(Of String, Object) From {{"Default_UserName", user}, {"Default_UnitNo", "U43A"}})
            Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W43004", 0, "1", "", "", "0", parHisListFlag:="9"))
        Next
        ' E43C shares unit U43A with the other two but neither works the case nor is assigned it.
        ' Sharing the unit alone does not find the case.
        WebContext.Open(New Dictionary(Of String, Object) From {{"Default_UserName", "E43C"}, {"Default_UnitNo", "U43A"}})
        Assert.Equal("找不到 W43004 該筆資料。", CoreFun.ChkSearchAcmWordNumP(113, "W43004", 0, "1", "", "", "0", parHisListFlag:="9"))
    End Sub

    <Fact>
    Public Sub APaymentIsLinkedToOneAbsenceNumberAndUnlinkedAgain()
        ' The visa line of case 43010, sub-case 1, pay 2 supplies the plan and outlay codes that
        ' the link copies.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayCode) VALUES (113, 43010, 113, 2, 1, 1, 0, 0, 0, 0, 'P43A', 'O43A')")
        relActTrlDataFun.UpdateRelActTrlData(113, 43010, 1, 113, 2, 0, "ABS43010", True)
        ' Linking the same six keys a second time still leaves a single row for ABS43010.
        relActTrlDataFun.UpdateRelActTrlData(113, 43010, 1, 113, 2, 0, "ABS43010", True)
        Dim rows As DataTable = DAL.RelActTrlData.GetSelectData("ABS43010")
        Assert.Equal(1, rows.Rows.Count)
        ' ActKeys joins the six keys with colons in argument order: 113, 43010, 1, 113, 2, 0 give
        ' "113:43010:1:113:2:0".
        Assert.Equal({"113:43010:1:113:2:0", "P43A", "O43A"}, {rows.Rows(0)("ActKeys"), rows.Rows(0)("acvPlanCode"), rows.Rows(0)("acvOutlayCode")})
        Assert.Equal("ABS43010", relActTrlDataFun.GetAbsenceNo(113, 43010, 1, 113, 2, 0))

        ' Passing False removes the link. After it, GetAbsenceNo gives "" and the absence number
        ' has no rows.
        relActTrlDataFun.UpdateRelActTrlData(113, 43010, 1, 113, 2, 0, "ABS43010", False)
        Assert.Equal("", relActTrlDataFun.GetAbsenceNo(113, 43010, 1, 113, 2, 0))
        Assert.Equal(0, DAL.RelActTrlData.GetSelectData("ABS43010").Rows.Count)
    End Sub

    <Fact>
    Public Sub AnEarlierPayNumberTakesTheCodesFromThePayItemLinesOfAnySubCase()
        ' The only visa1 line sits under sub-case 2, pay 3, with earlier pay number 1.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acpPayNoPrv, acvPlanCode, acvOutlayCode) VALUES (113, 43011, 113, 3, 1, 2, 0, 0, 0, 0, 1, 0, 1, 'P43B', 'O43B')")
        ' Called for sub-case 1 with earlier pay number 1 as the sixth key, the link still takes
        ' P43B and O43B from that sub-case-2 line.
        relActTrlDataFun.UpdateRelActTrlData(113, 43011, 1, 113, 3, 1, "ABS43011", True)
        Dim row As DataRow = DAL.RelActTrlData.GetSelectData("ABS43011").Rows(0)
        Assert.Equal({"113:43011:1:113:3:1", "P43B", "O43B"}, {row("ActKeys"), row("acvPlanCode"), row("acvOutlayCode")})
        Assert.Equal("ABS43011", relActTrlDataFun.GetAbsenceNo(113, 43011, 1, 113, 3, 1))
    End Sub

    <Fact>
    Public Sub TravelPaymentHeaderInsertReadUpdateDelete()
        ' The date and date-time strings are stored as dates and read back as Date values below.
        ' The amount 2350.5 comes back as a decimal.
        Assert.Equal("Y", DAL.ActPayTrl.InsertData(113, 43001, 1, parAcpTrlMonth:=4, parAcpTrlKind:="1", parAcpTrlMemo:="赴臺中開會", parAcpTrlMoney:=2350.5,
                                                   parAcpTrlCreateDTime:="2024/04/10 09:15:00", parAcmNo:=43020, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNo:=1, parAcpPayNoPrv:=1,
                                                   parAcpTrlStartDate:="2024/04/08", parAcpTrlRankLevelCode:="L09", parAcpTrlRankLevelName:="薦任第九職等", parAcpTrlEmpName:="李大同"))
        Assert.Equal("Y", DAL.ActPayTrl.InsertData(113, 43001, 2, parAcmNo:=43020, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNoPrv:=1))
        ' With headers 1 and 2 stored under 113/43001, the next number is the highest plus one,
        ' "3".
        Assert.Equal("3", DAL.ActPayTrl.GetMaxPKCode(113, 43001))

        Dim head As DataRow = DAL.ActPayTrl.GetSelectData(113, 43001, 1).Rows(0)
        Assert.Equal({"赴臺中開會", "L09", "薦任第九職等", "李大同"}, {head("acpTrlMemo"), head("acpTrlRankLevelCode"), head("acpTrlRankLevelName"), head("acpTrlEmpName")})
        Assert.Equal(2350.5D, CDec(head("acpTrlMoney")))
        Assert.Equal(New Date(2024, 4, 10, 9, 15, 0), CDate(head("acpTrlCreateDTime")))
        Assert.Equal(New Date(2024, 4, 8), CDate(head("acpTrlStartDate")))
        Assert.Equal(4, CInt(head("acpTrlMonth")))
        ' A column left out of the insert, here the bill count, is stored as NULL.
        Assert.Equal(DBNull.Value, head("acpTrlBillCnt"))

        ' The update writes every column. acpTrlEmpName, not passed here, is cleared to NULL.
        Assert.Equal("Y", DAL.ActPayTrl.UpdateData(113, 43001, 1, parAcpTrlMonth:=5, parAcpTrlMemo:="改赴臺南", parAcpTrlMoney:=1800, parAcpTrlRankLevelCode:="L08",
                                                   parAcpTrlRankLevelName:="薦任第八職等", parAcmNo:=43020, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNoPrv:=1))
        head = DAL.ActPayTrl.GetSelectData(113, 43001, 1).Rows(0)
        Assert.Equal({"改赴臺南", "L08", "薦任第八職等"}, {head("acpTrlMemo"), head("acpTrlRankLevelCode"), head("acpTrlRankLevelName")})
        Assert.Equal(1800D, CDec(head("acpTrlMoney")))
        Assert.Equal(DBNull.Value, head("acpTrlEmpName"))

        ' The delete takes every header of the payment.
        Assert.Equal("Y", DAL.ActPayTrl.DeleteData(113, 43020, 1, 113, 1, parAcpTrlModifyUser:="李大同"))
        Assert.Equal(0, DAL.ActPayTrl.GetSelectData(113, 43001).Rows.Count)
    End Sub

    <Fact>
    Public Sub TravelDetailLinesInsertReadUpdateDelete()
        Assert.Equal("Y", DAL.ActPayDtlTrl.InsertData(113, 43001, 1, 1, parAcdTrlDate:="2024/04/08", parAcdTrlAddrS:="臺北", parAcdTrlAddrE:="臺中",
                                                      parAcdTrlTRail:=375, parAcdTrlStay:=1600, parAcdTrlLivingCostRate:=0.5, parAcdMoney:=1975,
                                                      parAcmNo:=43020, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNo:=1, parAcpPayNoPrv:=1))
        ' Line 2 has no sub-case number: acmNo1 is stored as NULL.
        Assert.Equal("Y", DAL.ActPayDtlTrl.InsertData(113, 43001, 1, 2, parAcdMoney:=500, parAcmNo:=43020, parAcpPayYear:=113, parAcpPayNo:=1, parAcpPayNoPrv:=1))
        Assert.Equal("3", DAL.ActPayDtlTrl.GetMaxPKCode(113, 43001, 1))

        Dim line As DataRow = DAL.ActPayDtlTrl.GetSelectData(113, 43001, 1, 1).Rows(0)
        Assert.Equal({"臺北", "臺中"}, {line("acdTrlAddrS"), line("acdTrlAddrE")})
        Assert.Equal(New Date(2024, 4, 8), CDate(line("acdTrlDate")))
        Assert.Equal({375D, 1600D, 1975D}, {CDec(line("acdTrlTRail")), CDec(line("acdTrlStay")), CDec(line("acdMoney"))})
        ' The living-cost rate keeps its fraction and is read back as a Double.
        Assert.Equal(0.5, CDbl(line("acdTrlLivingCostRate")))
        Assert.Equal(DBNull.Value, line("acdTrlTAir"))

        Assert.Equal("Y", DAL.ActPayDtlTrl.UpdateData(113, 43001, 1, 1, parAcdTrlDate:="2024/04/09", parAcdTrlAddrS:="臺北", parAcdTrlAddrE:="臺南",
                                                      parAcdTrlTRail:=700, parAcdMoney:=2300, parAcdMemo:="改搭高鐵",
                                                      parAcmNo:=43020, parAcmNo1:=1, parAcpPayYear:=113, parAcpPayNo:=1, parAcpPayNoPrv:=1))
        line = DAL.ActPayDtlTrl.GetSelectData(113, 43001, 1, 1).Rows(0)
        Assert.Equal({"臺南", "改搭高鐵"}, {line("acdTrlAddrE"), line("acdMemo")})
        Assert.Equal({700D, 2300D}, {CDec(line("acdTrlTRail")), CDec(line("acdMoney"))})
        ' As with the header, a column left out of the update, here the stay amount, becomes NULL.
        Assert.Equal(DBNull.Value, line("acdTrlStay"))

        ' The delete by pay number reads a NULL sub-case as 0; the mix-pay delete goes by the earlier pay number.
        DAL.ActPayDtlTrl.DeleteData(113, 43020, 0, 113, 1)
        Assert.Equal({1}, DAL.ActPayDtlTrl.GetSelectData(113, 43001, 1).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acdNo"))).ToArray())
        DAL.ActPayDtlTrl.DeleteMixPayData(113, 43020, 1, 113, 1)
        Assert.Equal(0, DAL.ActPayDtlTrl.GetSelectData(113, 43001, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub AbsenceLinkRowsInsertReadUpdateDelete()
        ' The arguments are the absence number, ActKeys, outlay code, plan code and outlay year.
        ' The delete below needs the first four to find a row.
        Assert.Equal("Y", DAL.RelActTrlData.InsertData("ABS43030", "113:43030:1:113:1:0", "O43C", "P43C", 113))
        Dim row As DataRow = DAL.RelActTrlData.GetSelectData("ABS43030").Rows(0)
        Assert.Equal({"113:43030:1:113:1:0", "O43C", "P43C"}, {row("ActKeys"), row("acvOutlayCode"), row("acvPlanCode")})
        Assert.Equal(113, CInt(row("acvOutlayYear")))

        ' parOldAcvOutlayCode names the row to change, so the row moves from O43C to O43D and
        ' takes year 112.
        Assert.Equal("Y", DAL.RelActTrlData.UpdateData("ABS43030", "113:43030:1:113:1:0", "O43D", "P43C", 112, parOldAcvOutlayCode:="O43C"))
        Assert.Equal(0, DAL.RelActTrlData.GetPrimaryKeyDataDT("ABS43030", parAcvOutlayCode:="O43C").Rows.Count)
        row = DAL.RelActTrlData.GetSelectData("ABS43030", parAcvOutlayCode:="O43D").Rows(0)
        Assert.Equal(112, CInt(row("acvOutlayYear")))

        ' Rows put in a table of the same shape are written as they are.
        Dim dt As DataTable = DAL.RelActTrlData.GetEmptyDT()
        ' Values go in the empty table's column order, which matches the order of the insert
        ' arguments.
        dt.Rows.Add("ABS43030", "113:43030:1:113:2:0", "O43E", "P43E", 113)
        DAL.RelActTrlData.AutoUpdateDataToDBSrv(dt, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)
        ' Sorting by outlay code puts the moved row O43D before the bulk-inserted O43E.
        Assert.Equal({"O43D", "O43E"}, DAL.RelActTrlData.GetSelectDT("ABS43030", parOrderTxt:="acvOutlayCode").Rows.Cast(Of DataRow).Select(Function(r) r("acvOutlayCode")).ToArray())

        ' Both rows share ABS43030 but differ in ActKeys and codes, so each delete gives all four
        ' values.
        Assert.Equal("Y", DAL.RelActTrlData.DeleteData("ABS43030", "113:43030:1:113:1:0", "O43D", "P43C"))
        Assert.Equal("Y", DAL.RelActTrlData.DeleteData("ABS43030", "113:43030:1:113:2:0", "O43E", "P43E"))
        Assert.Equal(0, DAL.RelActTrlData.GetSelectData("ABS43030").Rows.Count)
    End Sub

    ''' <summary>
    ''' Wraps one NVarChar parameter in a collection for the parParams argument of the reads.
    ''' </summary>
    Private Shared Function Params(ByVal name As String, ByVal value As String) As MyDBTools.DBBaseTool.ParameterCollection
        Return New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter(name, value, SqlDbType.NVarChar)}
    End Function

    <Fact>
    Public Sub ReadsRunInsideTheCallersTransactionWithItsParameters()
        ' As a page does within one unit of work: write, read back on its connection and transaction
        ' with its own where parameter, then commit.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The header, one detail line and one absence link go in through the caller's
            ' connection and transaction and stay uncommitted.
            DAL.ActPayTrl.InsertData(113, 43040, 1, parAcpTrlMemo:="赴高雄開會", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.ActPayDtlTrl.InsertData(113, 43040, 1, 1, parAcdTrlAddrE:="高雄", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelActTrlData.InsertData("ABS43040", "113:43040:1:113:1:0", "O43F", "P43F", 113, parSqlCn:=cn, parSqlTrans:=trans)

            ' Each fragment starts with " And " so it can join the condition the method builds
            ' from its key arguments. Its named parameter comes through parParams.
            Dim memo As String = " And acpTrlMemo = @parMemo", addr As String = " And acdTrlAddrE = @parAddr", plan As String = " And acvPlanCode = @parPlan"
            ' Every read form of the three tables runs on cn and trans and sees the uncommitted
            ' row matched by its own parameter.
            Assert.Equal(1, DAL.ActPayTrl.GetSelectData(113, 43040, parWhereTxt:=memo, parParams:=Params("@parMemo", "赴高雄開會"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayTrl.GetSelectDT(113, 43040, parWhereTxt:=memo, parParams:=Params("@parMemo", "赴高雄開會"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayTrl.GetPrimaryKeyDataDT(113, 43040, parWhereTxt:=memo, parParams:=Params("@parMemo", "赴高雄開會"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayTrl.GetSelectDataForDDL(113, 43040, parWhereTxt:=memo, parParams:=Params("@parMemo", "赴高雄開會"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayDtlTrl.GetSelectData(113, 43040, parWhereTxt:=addr, parParams:=Params("@parAddr", "高雄"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayDtlTrl.GetSelectDT(113, 43040, parWhereTxt:=addr, parParams:=Params("@parAddr", "高雄"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayDtlTrl.GetPrimaryKeyDataDT(113, 43040, parWhereTxt:=addr, parParams:=Params("@parAddr", "高雄"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActPayDtlTrl.GetSelectDataForDDL(113, 43040, parWhereTxt:=addr, parParams:=Params("@parAddr", "高雄"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.RelActTrlData.GetSelectData("ABS43040", parWhereTxt:=plan, parParams:=Params("@parPlan", "P43F"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.RelActTrlData.GetSelectDT("ABS43040", parWhereTxt:=plan, parParams:=Params("@parPlan", "P43F"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.RelActTrlData.GetPrimaryKeyDataDT("ABS43040", parWhereTxt:=plan, parParams:=Params("@parPlan", "P43F"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.RelActTrlData.GetSelectDataForDDL("ABS43040", parWhereTxt:=plan, parParams:=Params("@parPlan", "P43F"), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            ' Committing makes the rows readable without the caller's connection, as the check
            ' after the Using block shows.
            trans.Commit()
        End Using
        ' This read is made after the connection is disposed, so it finds the detail line only
        ' because it was committed.
        Assert.Equal(1, DAL.ActPayDtlTrl.GetSelectData(113, 43040, 1, 1).Rows.Count)
    End Sub
End Class
