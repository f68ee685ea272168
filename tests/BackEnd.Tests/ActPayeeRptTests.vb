Imports DB.ActPayeeRpt.DAT
Imports MyDBTools

' Part 004 (payee-batch reports). Its main class is ReportFun, a name that 014, 016, 044 and 045
' use too, so the file is named after the part.
<Collection("Database")>
Public Class ActPayeeRptTests
    ''' <summary>
    ''' Seeds the organisation row only when basBaseData is empty and each payee kind only when its
    ''' code is missing, so every test can call this again without creating duplicates. The first
    ''' test expects the organisation name as AgentName.
    ''' </summary>
    Private Shared Sub AddKinds()
        Db.Exec("INSERT INTO basBaseData (sysName, sysOrgName) SELECT 'BackEnd', N'測試機關' WHERE NOT EXISTS (SELECT 1 FROM basBaseData)")
        Db.Exec("INSERT INTO codActPayeeKind (pekCode, pekName) SELECT k, n FROM (SELECT '4A' AS k, N'差旅費' AS n UNION ALL SELECT '4A1', N'國內出差' UNION ALL SELECT '4A2', N'平日加班') x " &
                "WHERE NOT EXISTS (SELECT 1 FROM codActPayeeKind c WHERE c.pekCode = x.k)")
    End Sub

    ''' <summary>
    ''' The year is always 113, the word number is "P" plus the batch number, and the end date is 20
    ''' days after the start. For example, batch 4001 gets "P4001", which the reports show as 批號.
    ''' </summary>
    Private Shared Sub AddBatch(ByVal aceNo As Integer, ByVal kind As String, ByVal sDate As Date)
        Db.Exec("INSERT INTO actPayeeMain (aceYear, aceNo, aceWordNum, aceKind, aceSDate, aceEDate) VALUES (113, @p0, @p1, @p2, @p3, @p4)",
                aceNo, "P" & aceNo, kind, sDate, sDate.AddDays(20))
    End Sub

    Private Shared Sub AddDetail(ByVal aceNo As Integer, ByVal acdNo As Integer, ByVal empCode As String, ByVal empName As String, ByVal money As Decimal,
                                 Optional ByVal sourKeys As String = Nothing, Optional ByVal rejectFlag As String = Nothing, Optional ByVal subKind As String = "4A1",
                                 Optional ByVal planCode As String = Nothing, Optional ByVal outlayCode As String = Nothing)
        ' @p2 and @p3 appear twice, so the pay code and depositor copy the employee code and name.
        ' The outlay year is fixed at 113, and the sub-kind defaults to 4A1.
        Db.Exec("INSERT INTO actPayeeDtl (aceYear, aceNo, acdNo, acnEmpCode, acnEmpName, acnPayCode, acnDepositor, acnMoney, acnSourKeys, acnRejectFlag, acnSubKind, acvOutlayYear, acvPlanCode, acvOutlayCode) " &
                "VALUES (113, @p0, @p1, @p2, @p3, @p2, @p3, @p4, @p5, @p6, @p7, 113, @p8, @p9)",
                aceNo, acdNo, empCode, empName, money, sourKeys, rejectFlag, subKind, planCode, outlayCode)
    End Sub

    ''' <summary>
    ''' Turns DBNull into Nothing, so expected arrays can hold Nothing for empty cells and be
    ''' compared element by element.
    ''' </summary>
    Private Shared Function Values(ByVal dt As DataTable, ByVal column As String) As Object()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(column)), Nothing, r(column))).ToArray()
    End Function

    <Fact>
    Public Sub EmployeeListHasOneRowPerDetailAndAGrandTotal()
        AddKinds()
        AddBatch(4001, "4A", New Date(2024, 3, 1))
        ' Line 1 is paid by visa line 113/4001; line 2 by a visa line carried over from case 4003,
        ' so its trip dates are those of 4003; line 3 is rejected; line 4 has no visa line.
        AddDetail(4001, 1, "E4001", "王小明", 1200, "113:4001:1:0:0:0:0:113:1:1:0:0:0")
        ' The last key field, 4003, matches acmNoPrv on the second visa row, which ties this line
        ' to case 4003's trip dates.
        AddDetail(4001, 2, "E4002", "李小華", 800, "113:4002:1:0:0:0:0:113:1:1:0:0:4003", "0")
        AddDetail(4001, 3, "E4003", "陳大同", 500, Nothing, "1")
        AddDetail(4001, 4, "E4001", "王小明", 300)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv) VALUES " &
                "(113, 4001, 113, 1, 1, 0, 0, 0, 0, 1, NULL), (113, 4002, 113, 1, 1, 0, 0, 0, 0, 1, 4003)")
        Db.Exec("INSERT INTO actPayDtlTrl (acmYear, acpTrlNo, acmTrlNo, acdNo, acmNo, acdTrlDate) VALUES " &
                "(113, 4001, 1, 1, 4001, '2024-03-05'), (113, 4001, 1, 2, 4001, '2024-03-12'), (113, 4003, 1, 1, 4003, '2024-03-20')")

        Dim dt As DataTable = ReportFun.GetActPayeeEmpListDT(113, 4001)

        Assert.Equal({"王小明", "李小華", "王小明", "總計：3 名"}, Values(dt, "員工姓名"))
        Assert.Equal({"E4001", "E4002", "E4001", Nothing}, Values(dt, "員工代碼"))
        ' The total is 1200 + 800 + 300 = 2300; the rejected 500 is left out of it.
        Assert.Equal({1200D, 800D, 300D, 2300D}, Values(dt, "金額").Select(Function(v) CDec(v)).ToArray())
        Assert.Equal({"3/5,3/12", "3/20", Nothing, ""}, Values(dt, "備註"))
        Dim first As DataRow = dt.Rows(0)
        Assert.Equal(Db.Value("SELECT TOP 1 sysOrgName FROM basBaseData"), first("AgentName"))
        ' The month, 3, comes from the batch start date of 2024-03-01. 年度月份 stays empty for this
        ' travel batch.
        Assert.Equal({"113", "3", "P4001", "差旅費", "0", ""}, {first("年度"), first("月份"), first("批號"), first("費用種類"), first("所得稅"), first("年度月份")}.Select(Function(v) CStr(v)).ToArray())
        ' AgentName is filled on detail rows and left null on the total row.
        Assert.True(IsDBNull(dt.Rows(3)("AgentName")))
    End Sub

    <Fact>
    Public Sub OvertimeNotesNameTheMonthAndTheSubKind()
        AddKinds()
        ' Kind "2" is the overtime case. The note joins the start month (5) with the name of
        ' sub-kind 4A2.
        AddBatch(4004, "2", New Date(2024, 5, 2))
        AddDetail(4004, 1, "E4001", "王小明", 600, subKind:="4A2")

        Dim dt As DataTable = ReportFun.GetActPayeeEmpListDT(113, 4004)

        Assert.Equal({"5月份平日加班", ""}, Values(dt, "備註"))
        Assert.Equal({600D, 600D}, Values(dt, "金額").Select(Function(v) CDec(v)).ToArray())
    End Sub

    <Fact>
    Public Sub SubjectSummaryRollsTheDetailsUpByPlanAndOutlay()
        AddKinds()
        ' The test expects the level 3 plan shown with plnAliasNo (A41) and the level 4 plan with
        ' plnAliasNo1 (B411), not its A411 alias.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnAliasNo, plnAliasNo1, plnAliasNo2) VALUES " &
                "('113', 'Z4P01', N'一般行政', 3, 'A41', NULL, NULL), ('113', 'Z4P0101', N'基本行政', 4, 'A411', 'B411', NULL)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES " &
                "('113', 'Z4O', N'業務費', 2), ('113', 'Z4O01', N'國內旅費', 3), ('113', 'Z4O02', N'國外旅費', 3)")
        AddBatch(4002, "4A", New Date(2024, 4, 10))
        AddDetail(4002, 1, "E4001", "王小明", 1000, planCode:="Z4P0101", outlayCode:="Z4O01")
        AddDetail(4002, 2, "E4002", "李小華", 500, planCode:="Z4P0101", outlayCode:="Z4O01")
        AddDetail(4002, 3, "E4003", "陳大同", 200, planCode:="Z4P0101", outlayCode:="Z4O02")
        ' This rejected 9999 must not count. The rest sum to 1000 + 500 + 200 = 1700, split 1500
        ' on Z4O01 and 200 on Z4O02.
        AddDetail(4002, 4, "E4004", "林美玲", 9999, rejectFlag:="1", planCode:="Z4P0101", outlayCode:="Z4O01")

        Dim dt As DataTable = ReportFun.GetActPayeeSubjectListDT(113, 4002)

        ' The level 3 plan, the level 4 plan with the blank outlay, each outlay level under it, the total.
        Assert.Equal({"A41 一般行政", "B411 基本行政", "Z4O 業務費", "Z4O01 國內旅費", "Z4O02 國外旅費", "總計"}, Values(dt, "摘要"))
        Assert.Equal({1700D, 1700D, 1700D, 1500D, 200D, 1700D}, Values(dt, "金額").Select(Function(v) CDec(v)).ToArray())
        ' Levels 0 and 1 are the two plan rows, 3 is the level 2 outlay, and 4 is used for both
        ' level 3 outlays and the total.
        Assert.Equal({0, 1, 3, 4, 4, 4}, Values(dt, "DataLevel").Select(Function(v) CInt(v)).ToArray())
        ' 2024 less 1911 gives year 113, hence 中華民國113/04/10 taken from the batch start date. The
        ' total row has no date.
        Assert.Equal({"中華民國113/04/10", Nothing}, {dt.Rows(0)("DataDate"), dt.Rows(5)("DataDate")}.Select(Function(v) If(IsDBNull(v), Nothing, v)).ToArray())
        Assert.Equal("P4002", dt.Rows(0)("批號"))
    End Sub

    <Fact>
    Public Sub ReportMenuListsTheTwoReportsOfTheBatch()
        ' No AddKinds is needed here; the menu only needs the batch row with its kind.
        AddBatch(4003, "4A", New Date(2024, 6, 1))
        Dim dt As DataTable = ReportMenu.GetReportMenu(113, 4003)
        Assert.Equal({"Bat01.xls", "Bat02.xls"}, Values(dt, "rptFileName"))
        Assert.Equal({"差旅印領清冊", "差旅費清單"}, Values(dt, "rptTitleName"))
    End Sub

    <Fact>
    Public Sub ReportMenuNamesOvertimeBatchesAndNothingForAnUnknownBatch()
        AddBatch(4005, "2", New Date(2024, 6, 1))
        Assert.Equal({"加班印領清冊", "加班費清單"}, Values(ReportMenu.GetReportMenu(113, 4005), "rptTitleName"))
        ' Batch 4999 was never inserted, so the menu returns an empty table rather than failing.
        Assert.Equal(0, ReportMenu.GetReportMenu(113, 4999).Rows.Count)
    End Sub

    <Fact>
    Public Sub BatchDetailSqlReadsTheLinesWithTheirKindsAndSubjects()
        AddKinds()
        AddBatch(4006, "4A", New Date(2024, 7, 1))
        ' Line 1 has its own subject; line 2 takes it from its visa line.
        AddDetail(4006, 1, "E4001", "王小明", 700, planCode:="Z4P0101", outlayCode:="Z4O01")
        AddDetail(4006, 2, "E4002", "李小華", 900, "113:4006:1:0:0:0:0:113:1:1:0:0:0")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvOutlayYear, acvPlanCode, acvOutlayCode) VALUES " &
                "(113, 4006, 113, 1, 1, 0, 0, 0, 0, 1, 113, 'Z4P01', 'Z4O02')")
        Dim params As New DBBaseTool.ParameterCollection()
        ' The parameter names and types must match what GetBaseSql's text refers to.
        params.Add(DBSQLTool.GetSqlParameter("@parAceYear", 113, SqlDbType.SmallInt))
        params.Add(DBSQLTool.GetSqlParameter("@parAceNo", 4006, SqlDbType.Int))

        Dim dt As DataTable = DBSQLTool.GetDBTable(SearchFun.GetBaseSql(), params)
        ' The base SQL's row order is not relied on. Sorting the view and copying it with ToTable
        ' fixes the order for index-based asserts.
        dt.DefaultView.Sort = "明細號"
        dt = dt.DefaultView.ToTable()

        Assert.Equal({1, 2}, Values(dt, "明細號").Select(Function(v) CInt(v)).ToArray())
        Assert.Equal({"Z4P0101", "Z4P01"}, Values(dt, "會科代碼"))
        Assert.Equal({"Z4O01", "Z4O02"}, Values(dt, "用途別代碼"))
        Assert.Equal({700D, 900D}, Values(dt, "應付金額").Select(Function(v) CDec(v)).ToArray())
        Assert.Equal({"差旅費", "國內出差", "李小華"}, {dt.Rows(0)("費用種類名稱"), dt.Rows(0)("費用子類名稱"), dt.Rows(1)("員工姓名")})
    End Sub
End Class
