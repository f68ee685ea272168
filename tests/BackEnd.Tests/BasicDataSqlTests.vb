Imports DB.BgtBasicData.DAT

''' <summary>
''' Both data test classes sit in the Database collection, so xUnit runs them one at a time rather
''' than in parallel while they write to the same tables. Each test here uses its own code versions
''' (7011, 7012, 7021 and up) and agent numbers, so its rows fall outside the other tests' filters.
''' </summary>
<Collection("Database")>
Public Class BasicDataSqlTests
    ''' <summary>
    ''' Joins one column of every row with "|" in the table's own row order, so an assertion also
    ''' checks the order the query returned. A DBNull cell becomes an empty string through the &amp;
    ''' "" concatenation.
    ''' </summary>
    Private Shared Function Col(ByVal dt As DataTable, ByVal name As String) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name) & ""))
    End Function

    ''' <summary>The Code=Name pairs of a code list, in Code order.</summary>
    Private Shared Function Pairs(ByVal dt As DataTable) As String
        ' Sorting on the string Code column makes the result independent of the query's own order,
        ' e.g. "7041:71" sorts before "7041:7101".
        Return String.Join("|", dt.Select("", "Code").Select(Function(r) r("Code") & "=" & r("Name")))
    End Function

    <Fact>
    Public Sub LooksUpTheBudgetBasicCodes()
        ' Everything is keyed to code version 7011 and agent 7001. In the code tables each
        ' four-character level-2 code starts with its two-character level-1 code.
        Db.Exec("INSERT INTO codBgtOrigin (codCodeVer, orgCode, orgName) VALUES (7011, '71', N'中央'), (7011, '72', N'地方')")
        Db.Exec("INSERT INTO codBgtGroup (codCodeVer, grpCode, grpName) VALUES (7011, '71', N'一般'), (7011, '72', N'特別')")
        Db.Exec("INSERT INTO ebsAgent (ageAgentNo, ageAgentName, ageSysName, ageSysKind) VALUES (7001, N'測試機關', N'預算', '1')")
        Db.Exec("INSERT INTO codDepartName (ageAgentNo, dptCode, dptName, dptLevel) VALUES (7001, '7101', N'會計室', 1), (7001, '7102', N'人事室', 1)")
        Db.Exec("INSERT INTO ebsDataSour (dtsDataSourNo, dtsDataName) VALUES ('7001', N'預算資料')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (7011, '71', N'一般行政', 1), (7011, '7101', N'行政管理', 2)")
        Db.Exec("INSERT INTO codBgtPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (7011, '71', N'一般行政', 1), (7011, '7101', N'行政管理', 2)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (7011, '71', N'業務費', 1), (7011, '7101', N'旅費', 2)")
        ' The account code ties department 7101 (accTeaCode against dptCode), plan 7101 and outlay
        ' 7101 of version 7011 together; the lookups below follow these links to fetch names.
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode, accCreateDate) VALUES (7001, '7101', 7011, '7101', '7101', '2020-01-01')")
        Db.Exec("INSERT INTO estBgtMenu (ageAgentNo, pmuPageKind, pmuPageYear, pmuPageNo, pmuPageLevel, pmuPageName) VALUES (7001, '0', 7011, 'P1', 2, N'總表')")

        ' With the default join flag the origin code comes back in BgtOrgCode as version:code,
        ' here 7011:71 and 7011:72.
        Assert.Equal("7011:71|7011:72", Col(BasicDataDT.GetCodBgtOriginDT(7011), "BgtOrgCode"))
        Assert.Equal("特別", Col(BasicDataDT.GetCodBgtGroupDT(7011, parCode:="72"), "BgtGroupName"))
        ' The department rows come back with the agent's name joined on, so they carry
        ' ageAgentName as well as dptName.
        Dim deps As DataTable = BasicDataDT.GetDepDT("7001")
        Assert.Equal("會計室|人事室", Col(deps, "dptName"))
        Assert.Equal("測試機關", deps.Rows(0)("ageAgentName"))
        Assert.Equal("預算資料", Col(BasicDataDT.GetEbsDataSourceDT(parID:="7001"), "dtsDataName"))
        Assert.Equal("測試機關", Col(BasicDataDT.GetEbsAgentDT("7001"), "ageAgentName"))
        Assert.Equal("預算", Col(BasicDataDT.GetebgAgentDT(parAgentNo:="7001"), "ageSysName"))
        ' The outlay name is built from the level-1 and level-2 names joined by "---", while the
        ' department and plan names are returned as stored.
        Dim acc As DataTable = BasicDataDT.GetEstAccCodeDT("7001", parOulYear:=7011)
        Assert.Equal("會計室/行政管理/業務費---旅費", acc.Rows(0)("dptName") & "/" & acc.Rows(0)("plnPlanName") & "/" & acc.Rows(0)("oulOutlayName"))
        ' parSelectField replaces the column list of the query, so the result holds only the two
        ' named columns, read through the aliases A (account codes) and P (plan codes).
        Dim picked As DataTable = BasicDataDT.GetEstAccCodeDT1("7001", parOulYear:=7011, parSelectField:=" Select A.accPlanCode, P.plnPlanName ")
        Assert.Equal("2:行政管理", picked.Columns.Count & ":" & Col(picked, "plnPlanName"))
        ' The argument is a raw SQL condition starting with And, the same form that parWhereTxt
        ' takes in the other lookups.
        Assert.Equal("7011", Col(BasicDataDT.GetOulYearDT(" And codCodeVer = 7011"), "codCodeVer"))
        ' A level-2 menu page is returned in pmuPageFullName with one leading full-width space
        ' before its name.
        Assert.Equal("　總表", Col(BasicDataDT.GetReportIndexDT("7001", 7011), "pmuPageFullName"))
        ' With a join flag and parFullName the first plan row is 7101, keyed as 7011:7101, and its
        ' name is its level-1 parent's name, a full-width dash and its own name.
        Dim plan As DataTable = BasicDataDT.GetBgtPlanDT(Nothing, 7011, parJoinFlag:=":", parFullName:=True)
        Assert.Equal("7011:7101=一般行政－行政管理", plan.Rows(0)("plnPlanCode") & "=" & plan.Rows(0)("plnPlanName"))
    End Sub

    <Fact>
    Public Sub ADateLeavesOutCodesStoppedBeforeItAndNoJoinFlagGivesTheTableColumns()
        ' Three origins: 71 is active, 72 was stopped on 2024-03-01, and 73 was created on
        ' 2024-06-01.
        Db.Exec("INSERT INTO codBgtOrigin (codCodeVer, orgCode, orgName, orgCreateDate, orgStopFlag, orgStopDate) VALUES " &
                "(7012, '71', N'中央', '2020-01-01', '0', NULL), (7012, '72', N'地方', '2020-01-01', '1', '2024-03-01'), " &
                "(7012, '73', N'新設', '2024-06-01', '0', NULL)")
        ' The year/month/day date 113/05/20 falls after 72's stop date and before 73's create
        ' date, so only 71 is left; 113 lines up with 2024 here.
        Assert.Equal("7012:71", Col(BasicDataDT.GetCodBgtOriginDT(7012, parDate:="113/05/20"), "BgtOrgCode"))
        ' Passing Nothing as join flag returns the table's own columns, such as orgCode and
        ' orgStopFlag, instead of BgtOrgCode. Without a date the stopped row 72 stays in the list.
        Dim dt As DataTable = BasicDataDT.GetCodBgtOriginDT(7012, parJoinFlag:=Nothing)
        Assert.Equal("71|72|73", Col(dt, "orgCode"))
        Assert.Equal("1", dt.Rows(1)("orgStopFlag"))
    End Sub

    <Fact>
    Public Sub CopiesTheCodeTablesIntoTheNewYear()
        ' Source version 7021 mixes stopped and active rows so that the copy rules show up in
        ' version 7022.
        Db.Exec("INSERT INTO codBgtOrigin (codCodeVer, orgCode, orgName, orgStopFlag) VALUES (7021, '71', N'中央', '0'), (7021, '72', N'地方', '1')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulStopFlag) VALUES (7021, '71', N'業務費', 1, '1')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCodeType) VALUES (7021, '7101', N'行政管理', 2, '1')")
        Db.Exec("INSERT INTO codSumCode (codCodeVer, cscPlanCode, cscOutlayCode, cscValSign) VALUES (7021, '7101', '71', '+')")
        ' Agent 7002 has one active and one stopped account code, and agent 7003 has one more, to
        ' show which rows the agent-bound copy keeps.
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode, accStopFlag) VALUES " &
                "(7002, '7101', 7021, '7101', '71', '0'), (7002, '7102', 7021, '7102', '71', '1'), (7003, '7101', 7021, '7101', '71', '0')")

        ' Each import copies from the first version into the second and returns "OK" when it
        ' succeeds.
        Assert.Equal("OK", BasicDataSql.ImportBgtOriginData(7021, 7022))
        Assert.Equal("OK", BasicDataSql.ImportOutlayCodeData(7021, 7022))
        Assert.Equal("OK", BasicDataSql.ImportPlanCodeData(7021, 7022))
        Assert.Equal("OK", BasicDataSql.ImportSumCodeData(7021, 7022))
        Assert.Equal("OK", BasicDataSql.ImportAccCodeData(7021, 7022, "7002"))

        Assert.Equal("71:0:8933", Db.Value("SELECT orgCode + ':' + orgStopFlag + ':' + CONVERT(varchar, YEAR(orgCreateDate)) FROM codBgtOrigin WHERE codCodeVer = 7022"))
        ' The outlay row was stopped in 7021 but arrives in 7022 with stop flag 0, so the copy
        ' resets the flag rather than skipping the row.
        Assert.Equal("業務費:0", Db.Value("SELECT oulOutlayName + ':' + oulStopFlag FROM codOutlayCode WHERE codCodeVer = 7022"))
        ' The plan copy keeps plnCodeType and sets a create date in year 8933, as the origin copy
        ' does.
        Assert.Equal("行政管理:1:8933", Db.Value("SELECT plnPlanName + ':' + plnCodeType + ':' + CONVERT(varchar, YEAR(plnCreateDate)) FROM codPlanCode WHERE codCodeVer = 7022"))
        Assert.Equal("7101:71:+", Db.Value("SELECT cscPlanCode + ':' + cscOutlayCode + ':' + cscValSign FROM codSumCode WHERE codCodeVer = 7022"))
        ' HAVING COUNT(*) = 1 returns nothing unless exactly one row was copied. Agent 7002's
        ' stopped code 7102 and agent 7003's code are both left out.
        Assert.Equal("7002:7101", Db.Value("SELECT CONVERT(varchar, MIN(ageAgentNo)) + ':' + MIN(accTeaCode) FROM estAccCode WHERE accCodeVer = 7022 HAVING COUNT(*) = 1"))
    End Sub

    <Fact>
    Public Sub RefusesToCopyIntoAYearThatHasRows()
        ' Target version 7032 already holds outlay 72 before the copy is tried.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (7031, '71', N'業務費'), (7032, '72', N'維護費')")
        ' When the target version already has rows, the import returns a message instead of "OK".
        Assert.Contains("本年度資料已存在", BasicDataSql.ImportOutlayCodeData(7031, 7032))
        ' Version 7032 still holds exactly its own row 72, so nothing from 7031 was added.
        Assert.Equal("72", Db.Value("SELECT MIN(oulOutlayCode) FROM codOutlayCode WHERE codCodeVer = 7032 HAVING COUNT(*) = 1"))
    End Sub

    Private Shared Sub AddDepartmentCodes(ByVal year As Integer)
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (@p0, '71', N'一般行政', 1), (@p0, '7101', N'行政管理', 2), (@p0, '7102', N'資訊管理', 2)", year)
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (@p0, '71', N'業務費', 1), (@p0, '7101', N'旅費', 2), (@p0, '7102', N'郵電費', 2)", year)
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode) VALUES (7004, '7101', @p0, '7101', '7101'), (7004, '7102', @p0, '7102', '7102')", year)
    End Sub

    <Fact>
    Public Sub ListsThePlanAndOutlayCodesOfADepartment()
        AddDepartmentCodes(7041)
        ' Department 7101 gets plan 7101 and its level-1 parent 71 but not 7102. The Name column
        ' holds the code, a space and the name, and a level-2 name is prefixed with its parent's
        ' name and a full-width dash.
        Assert.Equal("7041:71=71 一般行政|7041:7101=7101 一般行政－行政管理", Pairs(AccCodeData.GetDepPlanDT(parOulYear:=7041, parDepCode:="7101", parJoinFlag:=":", parAgentNo:="7004")))
        ' The outlay list follows the same account rows, but its names carry no code prefix.
        Assert.Equal("7041:71=業務費|7041:7101=業務費－旅費", Pairs(AccCodeData.GetAccOutlayCodeDT("7101", oulYear:=7041)))
    End Sub

    <Fact>
    Public Sub ADepartmentWithoutAccountCodesGetsTheWholeCodeTable()
        AddDepartmentCodes(7042)
        ' Department 7199 has no account codes, so both lists fall back to every code of the
        ' version, 7102 included.
        Assert.Equal("7042:71|7042:7101|7042:7102", Col(AccCodeData.GetDepPlanDT(parOulYear:=7042, parDepCode:="7199", parJoinFlag:=":", parAgentNo:="7004"), "Code"))
        Assert.Equal("7042:71|7042:7101|7042:7102", Col(AccCodeData.GetAccOutlayCodeDT("7199", oulYear:=7042), "Code"))
        ' With OnlyAccPlanFlag the fallback is not taken and the list is empty.
        Assert.Equal(0, AccCodeData.GetDepPlanDT(parOulYear:=7042, parDepCode:="7199", parAgentNo:="7004", OnlyAccPlanFlag:=True).Rows.Count)
    End Sub

    <Fact>
    Public Sub WithoutAYearTheLatestCodeVersionUpToTheWorkYearIsUsed()
        ' Rows go into the work year's version and the version before it.
        Dim year As Integer = ToolsFun.WebDateFun.GetWorkCYear()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (@p0, '7051', N'新版', 1), (@p1, '7051', N'舊版', 1)", year, year - 1)
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (@p0, '7051', N'新計畫', 1), (@p1, '7051', N'舊計畫', 1)", year, year - 1)
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode) VALUES (7005, '7151', @p0, '7051', '7051'), (7005, '7151', @p1, '7051', '7051')", year, year - 1)
        ' With no year given, the version equal to the work year wins over the previous one, so
        ' the newer name comes back.
        Assert.Equal(year & ":7051=新版", Pairs(AccCodeData.GetAccOutlayCodeDT("7151")))
        Assert.Equal(year & ":7051=7051 新計畫", Pairs(AccCodeData.GetDepPlanDT(parDepCode:="7151", parJoinFlag:=":", parAgentNo:="7005")))
    End Sub

    <Fact>
    Public Sub TheDepartmentPlanListKeepsItsCodeTypeLevelAndOrder()
        ' Plan 7102 has code type 3, while 71 and 7101 have code type 1. Department 7161 has
        ' account codes for 7101 and 7102 with empty outlay codes.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCodeType) VALUES (7061, '71', N'一般行政', 1, '1'), (7061, '7101', N'行政管理', 2, '1'), (7061, '7102', N'資訊管理', 2, '3')")
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode) VALUES (7006, '7161', 7061, '7101', ''), (7006, '7161', 7061, '7102', '')")
        ' parGetFlag "2" with parCodeType "1" keeps 7101 and its parent 71 and drops 7102 because
        ' of its code type.
        Assert.Equal("7061:71|7061:7101", Col(AccCodeData.GetDepPlanDT(parOulYear:=7061, parDepCode:="7161", parJoinFlag:=":", parGetFlag:="2", parCodeType:="1", parAgentNo:="7006"), "Code"))
        ' parLevel "2" keeps only level-2 codes, and parOrderTxt "1 DESC" sorts on the first
        ' column descending, so 7102 comes before 7101.
        Assert.Equal("7061:7102|7061:7101", Col(AccCodeData.GetDepPlanDT(parOulYear:=7061, parDepCode:="7161", parJoinFlag:=":", parLevel:="2", parOrderTxt:="1 DESC", parAgentNo:="7006"), "Code"))
        ' The same level and order options apply when department 7199 falls back to the whole code
        ' table.
        Assert.Equal("7061:7102|7061:7101", Col(AccCodeData.GetDepPlanDT(parOulYear:=7061, parDepCode:="7199", parJoinFlag:=":", parLevel:="2", parOrderTxt:="1 DESC", parAgentNo:="7006"), "Code"))
    End Sub

    <Fact>
    Public Sub TheDepartmentOutlayListKeepsItsTeamKindWhereTextAndOrder()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (7062, '71', N'業務費', 1), (7062, '7101', N'旅費', 2), (7062, '7102', N'郵電費', 2)")
        ' Outlay 7101 is tied to team kind 1 and outlay 7102 to team kind 2; the plan codes are
        ' empty.
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accOutlayCode, polTeamKind) VALUES (7006, '7162', 7062, '', '7101', '1'), (7006, '7162', 7062, '', '7102', '2')")
        ' TeamKind "1" keeps 7101 together with its parent 71 and drops 7102.
        Assert.Equal("7062:71=業務費|7062:7101=業務費－旅費", Pairs(AccCodeData.GetAccOutlayCodeDT("7162", TeamKind:="1", oulYear:=7062)))
        ' parWhereTxt is added as raw SQL on the outlay table aliased A, here keeping level 2
        ' only.
        Assert.Equal("7062:7102|7062:7101", Col(AccCodeData.GetAccOutlayCodeDT("7162", oulYear:=7062, parWhereTxt:=" And A.oulLevel = 2", parOrderTxt:="1 DESC"), "Code"))
    End Sub

    <Fact>
    Public Sub TheAccountCodesOfAnAgentShowTheMappedPlanName()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (7063, '7101', N'行政管理', 2), (7063, '7102', N'資訊管理', 2)")
        ' Account code 7163 maps plan 7101 onto 7102 through accMapPlanCode; account code 7164 has
        ' an empty map code.
        Db.Exec("INSERT INTO estAccCode (ageAgentNo, accTeaCode, accCodeVer, accPlanCode, accMapPlanCode, accOutlayCode) VALUES (7007, '7163', 7063, '7101', '7102', '71'), (7007, '7164', 7063, '7102', '', '71')")
        ' GetEstAccCodeSql1 only builds the SQL text, and MsDbFun.GetDbTable runs it.
        Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(BasicDataSql.GetEstAccCodeSql1("7007", parOulYear:=7063, parOrderTxt:="accTeaCode DESC"))
        Assert.Equal("7164|7163", Col(dt, "accTeaCode"))
        ' MapPlanName is the name of the mapped plan, and an empty map code yields an empty value.
        Assert.Equal("|資訊管理", Col(dt, "MapPlanName"))
        ' The where text applies to the account code table aliased A.
        Assert.Equal("7164", Col(BasicDataDT.GetEstAccCodeDT1("7007", parOulYear:=7063, parWhereTxt:=" And A.accTeaCode = '7164'"), "accTeaCode"))
    End Sub

    <Fact>
    Public Sub AnOriginOrGroupCodeWithALeadingZeroIsFound()
        ' Codes '01' and '1' exist side by side in both tables.
        Db.Exec("INSERT INTO codBgtOrigin (codCodeVer, orgCode, orgName) VALUES (7064, '01', N'中央'), (7064, '1', N'地方')")
        Db.Exec("INSERT INTO codBgtGroup (codCodeVer, grpCode, grpName) VALUES (7064, '01', N'一般'), (7064, '1', N'特別')")
        ' Asking for "01" returns only that row, so codes are compared as text, not as numbers.
        Assert.Equal("中央", Col(BasicDataDT.GetCodBgtOriginDT(7064, parCode:="01"), "BgtOrgName"))
        Assert.Equal("一般", Col(BasicDataDT.GetCodBgtGroupDT(7064, parCode:="01"), "BgtGroupName"))
    End Sub
End Class
