Imports DB.TrlBatchRpt.DAT

' Part 045 (travel/overtime batch reports). Its classes ReportFun and ReportMenu share their names
' with other parts, so the file is named after the part. A batch csmYear:csmNo reaches its payee
' record through actPayeeMain.aceDataSourCode; the payee numbers differ from the batch numbers here.
<Collection("Database")>
Public Class TrlBatchRptTests
    ''' <summary>
    ''' Adds a year-113 payee record linked to a batch through aceDataSourCode; its word number is
    ''' "T" followed by aceNo, which the employee list later shows as 批號.
    ''' </summary>
    Private Shared Sub AddPayee(ByVal aceNo As Integer, ByVal kind As String, ByVal sourCode As String)
        Db.Exec("INSERT INTO actPayeeMain (aceYear, aceNo, aceWordNum, aceKind, aceSDate, aceEDate, aceDataSourCode) VALUES (113, @p0, @p1, @p2, '2024-04-10', '2024-04-30', @p3)",
                aceNo, "T" & aceNo, kind, sourCode)
    End Sub

    ''' <summary>
    ''' Reads one column from every row, in row order, and turns DBNull into Nothing so the
    ''' assertions can compare plain values.
    ''' </summary>
    Private Shared Function Values(ByVal dt As DataTable, ByVal column As String) As Object()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(column)), Nothing, r(column))).ToArray()
    End Function

    <Fact>
    Public Sub PayeeKeyIsTheRecordWhoseSourceIsTheBatch()
        ' The source "113:451010" begins with the text of "113:45101", so the lookup must match
        ' the whole source string and not just its start; only 45002 matches exactly.
        AddPayee(45001, "45A", "113:451010")
        AddPayee(45002, "45A", "113:45101")
        Dim aceYear, aceNo As Integer

        ' The payee keys come back through the ByRef arguments aceYear and aceNo.
        ReportFun.GetActPayeeKeyVal(113, 45101, aceYear, aceNo)

        Assert.Equal({113, 45002}, {aceYear, aceNo})
    End Sub

    <Fact>
    Public Sub PayeeListsOfTheBatchAreThoseOfItsPayeeRecord()
        ' Adds the organisation row only when the table is empty, so tests sharing the database
        ' don't add it twice.
        Db.Exec("INSERT INTO basBaseData (sysName, sysOrgName) SELECT 'BackEnd', N'測試機關' WHERE NOT EXISTS (SELECT 1 FROM basBaseData)")
        ' Adds each kind code only if it is missing, for the same reason.
        Db.Exec("INSERT INTO codActPayeeKind (pekCode, pekName) SELECT k, n FROM (SELECT '45A' AS k, N'差旅費' AS n UNION ALL SELECT '45A1', N'國內出差') x " &
                "WHERE NOT EXISTS (SELECT 1 FROM codActPayeeKind c WHERE c.pekCode = x.k)")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnAliasNo, plnAliasNo1) VALUES ('113', 'T45P0101', N'基本行政', 4, 'A451', 'B451')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES ('113', 'T45O01', N'國內旅費', 3)")
        AddPayee(45011, "45A", "113:45111")
        Db.Exec("INSERT INTO actPayeeDtl (aceYear, aceNo, acdNo, acnEmpCode, acnEmpName, acnPayCode, acnDepositor, acnMoney, acnRejectFlag, acnSubKind, acvOutlayYear, acvPlanCode, acvOutlayCode) VALUES " &
                "(113, 45011, 1, 'E45001', N'王小明', 'E45001', N'王小明', 1000, NULL, '45A1', 113, 'T45P0101', 'T45O01'), " &
                "(113, 45011, 2, 'E45002', N'李小華', 'E45002', N'李小華', 500, '0', '45A1', 113, 'T45P0101', 'T45O01'), " &
                "(113, 45011, 3, 'E45003', N'陳大同', 'E45003', N'陳大同', 700, '1', '45A1', 113, 'T45P0101', 'T45O01')")

        Dim emp As DataTable = ReportFun.GetActPayeeEmpListDT(113, 45111)
        Dim subj As DataTable = ReportFun.GetActPayeeSubjectListDT(113, 45111)

        ' The rejected line 3 is left out of both lists.
        Assert.Equal({"王小明", "李小華", "總計：2 名"}, Values(emp, "員工姓名"))
        ' The total row adds up the kept lines: 1000 + 500 = 1500.
        Assert.Equal({1000D, 500D, 1500D}, Values(emp, "金額").Select(Function(v) CDec(v)).ToArray())
        Assert.Equal({"T45011", "差旅費"}, {emp.Rows(0)("批號"), emp.Rows(0)("費用種類")})
        ' The plan row starts with plnAliasNo1 (B451), not plnAliasNo (A451), followed by the plan
        ' name; the outlay row shows its code and name.
        Assert.Equal({"B451 基本行政", "T45O01 國內旅費", "總計"}, Values(subj, "摘要"))
        ' All kept lines share one plan and one outlay code, so the plan, outlay and total rows
        ' each show 1500.
        Assert.Equal({1500D, 1500D, 1500D}, Values(subj, "金額").Select(Function(v) CDec(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ReportMenuListsTheTravelReportsOfTheBatch()
        AddPayee(45021, "45A", "113:45121")

        ' Payee kind "45A" gives the two travel report files.
        Dim dt As DataTable = ReportMenu.GetReportMenu(113, 45121)

        Assert.Equal({"Bat01.xls", "Bat02.xls"}, Values(dt, "rptFileName"))
        Assert.Equal({"差旅印領清冊", "差旅費清單"}, Values(dt, "rptTitleName"))
    End Sub

    <Fact>
    Public Sub OvertimeBatchesAreLabelledAndAnUnknownBatchFindsNothing()
        ' Payee kind "2" gives the overtime titles instead of the travel ones.
        AddPayee(45031, "2", "113:45131")
        Assert.Equal({"加班印領清冊", "加班費清單"}, Values(ReportMenu.GetReportMenu(113, 45131), "rptTitleName"))

        ' A batch with no payee record: an empty menu, and both payee keys 0.
        Assert.Equal(0, ReportMenu.GetReportMenu(113, 45199).Rows.Count)
        ' Both keys start at -1, so the assertion proves the lookup writes 0 when no record
        ' matches.
        Dim aceYear As Integer = -1, aceNo As Integer = -1
        ReportFun.GetActPayeeKeyVal(113, 45199, aceYear, aceNo)
        Assert.Equal({0, 0}, {aceYear, aceNo})
    End Sub
End Class
