Imports DB.BasicData.DAT

''' <summary>
''' This class shares the Database collection with the other data tests, so the two never run in
''' parallel. Codes here start with X1 and versions with 100, apart from the other class's 70-range
''' values.
''' </summary>
<Collection("Database")>
Public Class BasicDataTests
    ''' <summary>
    ''' Joins one column's values with "|" in row order, turning DBNull into an empty string.
    ''' </summary>
    Private Shared Function Col(ByVal dt As DataTable, ByVal name As String) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name) & ""))
    End Function

    <Fact>
    Public Sub LooksUpTheCodeTablesOfAYear()
        ' Plan X10 is level 1 with no dates, X1001 is an active level-2 code, and X1002 was
        ' stopped on 2024-03-01.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCreateDate, plnStopFlag, plnStopDate) VALUES " &
                "(10011, 'X10', N'行政', 1, NULL, NULL, NULL), (10011, 'X1001', N'管理', 2, '2020-01-01', '0', NULL), (10011, 'X1002', N'舊案', 2, '2020-01-01', '1', '2024-03-01')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (10011, 'X10', N'業務費', 1), (10011, 'X1001', N'旅費', 2)")
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('X101', N'經常'), ('X102', N'資本')")
        Db.Exec("INSERT INTO codBgtOrigin (codCodeVer, orgCode, orgName) VALUES (10011, 'X10', N'中央')")
        Db.Exec("INSERT INTO codBizName (codCodeVer, BizCode, bizName) VALUES (10011, 'X1A', N'會計'), (10011, 'X1B', N'出納')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptLevel) VALUES ('X1001', N'主計室', 2)")
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('X10T', N'第一組')")
        ' Department X1001 owns work unit X1A, department X1002 controls X1B, and team X10T is
        ' tied to X1B.
        Db.Exec("INSERT INTO codDepBiz (codCodeVer, dpzDepCode, dpzBizCode) VALUES (10011, 'X1001', 'X1A')")
        Db.Exec("INSERT INTO codCtrlDepBiz (codCodeVer, dpzDepCode, dpzBizCode) VALUES (10011, 'X1002', 'X1B')")
        Db.Exec("INSERT INTO codTeamBiz (codCodeVer, dpzDepCode, dpzBizCode) VALUES (10011, 'X10T', 'X1B')")
        Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatName) VALUES (10011, 'X1S', N'補助')")

        ' GetPlanDT returns only level-2 plans, so X10 is missing. Each name is its parent's name,
        ' a full-width dash and its own name, and each code is version:code.
        Dim plan As DataTable = BasicDataDT.GetPlanDT(Nothing, 10011, parJoinFlag:=":", parFullName:=True)
        Assert.Equal("10011:X1001=行政－管理|10011:X1002=行政－舊案", String.Join("|", plan.Rows.Cast(Of DataRow)().Select(Function(r) r("plnPlanCode") & "=" & r("plnPlanName"))))
        ' The date 113/05, given as year and month only, drops X1002, which was stopped on
        ' 2024-03-01, and X10 stays out as a level-1 code.
        Assert.Equal("X1001", Col(BasicDataDT.GetPlanDT(Nothing, 10011, parDate:="113/05"), "plnPlanCode"))
        ' Of the two outlays, only the level-2 X1001 is listed.
        Assert.Equal("旅費", Col(BasicDataDT.GetOutlayDT(Nothing, 10011), "oulOutlayName"))
        ' The where text filters the kind table aliased A, and " 1 Desc" sorts on the first column
        ' descending.
        Assert.Equal("X102|X101", Col(BasicDataDT.GetAccKindDT(parWhereTxt:=" And A.accKind Like 'X10%'", parOrderTxt:=" 1 Desc"), "accKind"))
        Assert.Equal("中央", Col(BasicDataDT.GetBgtSourceDT(parCode:="X10"), "orgName"))
        ' The version may be passed as a string; with join flag ":" both work units come back as
        ' 10011:code.
        Assert.Equal("10011:X1A|10011:X1B", Col(BasicDataDT.GetBizNameDT(Nothing, "10011", parJoinFlag:=":"), "BizCode"))
        ' GetWorkUnitDT picks work unit X1B and joins version and code with "-".
        Assert.Equal("10011-X1B", Col(BasicDataDT.GetWorkUnitDT(Nothing, 10011, "X1B", parJoinFlag:="-"), "bizCode"))
        ' Department names and work unit names are joined onto the department-to-work-unit rows.
        Dim depBiz As DataTable = BasicDataDT.GetDepBizDT(Nothing, 10011)
        Assert.Equal("主計室/會計", Col(depBiz, "dptName") & "/" & Col(depBiz, "BizName"))
        ' Department X1002 has its own controlled row, so only X1B comes back.
        Assert.Equal("X1B", Col(BasicDataDT.GetCtrlDepBizDT(Nothing, 10011, "X1002"), "dpzBizCode"))
        ' A department with no rows of its own is offered every work unit of the year.
        Assert.Equal("10011:X1A|10011:X1B", Col(BasicDataDT.GetCtrlDepBizDT(Nothing, 10011, "X1001"), "BizCode"))
        ' Team names and work unit names are joined onto the team rows.
        Assert.Equal("第一組/出納", Col(BasicDataDT.GetTeamBizDT(Nothing, 10011), "teaName") & "/" & Col(BasicDataDT.GetTeamBizDT(Nothing, 10011), "BizName"))
        Assert.Equal("補助", Col(BasicDataDT.GetSubCatDT(10011), "SubCatName"))
    End Sub

    <Fact>
    Public Sub LooksUpDepartmentsStaffAndPhrases()
        ' X11 is the level-1 department with no dates, X1101 is active, and X1102 was stopped on
        ' 2024-01-01.
        Db.Exec("INSERT INTO codDepartName (ageAgentNo, dptCode, dptName, dptLevel, dptCreateDate, dptStopFlag, dptStopDate) VALUES " &
                "(10001, 'X11', N'總務處', 1, NULL, NULL, NULL), (10001, 'X1101', N'文書科', 2, '2020-01-01', '0', NULL), (10001, 'X1102', N'出納科', 2, '2020-01-01', '1', '2024-01-01')")
        ' Document 10001 of year 113 has main unit X1101 and assisting units X11 and X1102;
        ' document 10002 has no assisting units.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUnitNo, acmWordNum) VALUES (113, 10001, 'X1101', 'W10001'), (113, 10002, 'X1101', 'W10002')")
        Db.Exec("INSERT INTO actMainAss (acmYear, acmNo, assWorkUnitNo) VALUES (113, 10001, 'X11'), (113, 10001, 'X1102')")
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName, teaDptCode) VALUES ('X11T', N'採購組', 'X1101')")
        Db.Exec("INSERT INTO codRankName (ranCode, ranName) VALUES ('X11R', N'科員')")
        Db.Exec("INSERT INTO codDepWorkName (ageAgentNo, dptCode, dptwCode, dptwName) VALUES (10001, 'X1101', 'X11W', N'收發')")
        ' The staff tables and BWKM hold three assignments to X1101: two starting 2024/01/01 and
        ' an older one for staff X11001.
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名, 預設轉入銀行) VALUES ('X11001', N'王小明', '004'), ('X11002', N'李小華', '005')")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱) VALUES ('X1101', N'文書科')")
        Db.Exec("INSERT INTO 職別名稱 (職別代碼, 職別名稱) VALUES ('X11R', N'科員')")
        Db.Exec("INSERT INTO 工作站名稱 (部門代碼, 工作站代碼, 工作站名稱) VALUES ('X1101', 'X11W', N'收發')")
        Db.Exec("INSERT INTO BWKM (BWDPT, BWENO, BWAQN, BWNUM, BWSDT) VALUES ('X1101', 'X11001', 'X11R', 'X11W', '2024/01/01'), " &
                "('X1101', 'X11002', 'X11R', 'X11W', '2024/01/01'), ('X1101', 'X11001', 'X11R', 'X11W', '2023/01/01')")
        ' User 10001 belongs to department X11 and holds group 10001, which grants menu 10001;
        ' user 10002 holds no group.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrName, depCode) VALUES (10001, N'王小明', 'X11'), (10002, N'李小華', 'X1101')")
        Db.Exec("INSERT INTO sysUserPower (PK_usrNo, PK_grpNo) VALUES (10001, 10001)")
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo) VALUES (10001, 10001)")

        ' Date 113/05 drops X1102, which was stopped before it, while X11, with no dates, stays.
        Assert.Equal("X11|X1101", Col(BasicDataDT.GetDepDT(parWhereTxt:=" And A.dptCode Like 'X11%'", parDate:="113/05"), "dptCode"))
        ' Looking up by word number finds document 10001 and returns its assisting units X11 and
        ' X1102, not its main unit. The rows are sorted by dptCode here, so the query's own order
        ' is not tested.
        Assert.Equal("X11|X1102", String.Join("|", BasicDataDT.GetM1AssDepDT(113, parAcmWordNum:="W10001").Select("", "dptCode").Select(Function(r) r("dptCode"))))
        ' Document 10002 has no assisting rows, and its main unit X1101 is returned instead.
        Assert.Equal("文書科", Col(BasicDataDT.GetM1AssDepDT(113, 10002), "dptName"))
        ' The where text applies to the department table aliased A and keeps only the level-2
        ' assisting unit.
        Assert.Equal("X1102", Col(BasicDataDT.GetM1AssDepDT(113, 10001, parWhereTxt:=" And A.dptLevel = 2"), "dptCode"))
        ' The order text sets the sort, here dptCode descending.
        Assert.Equal("X1102|X11", Col(BasicDataDT.GetM1AssDepDT(113, 10001, parOrderTxt:=" A.dptCode Desc"), "dptCode"))
        ' The team's department name is looked up through teaDptCode.
        Assert.Equal("採購組/文書科", Col(BasicDataDT.GetTeamDT(parID:="X11T"), "teaName") & "/" & Col(BasicDataDT.GetTeamDT(parID:="X11T"), "dptName"))
        Assert.Equal("科員", Col(BasicDataDT.GetRankDT(parID:="X11R"), "ranName"))
        ' Staff rows expose the staff name as StaffName and the default bank as DefBank.
        Assert.Equal("王小明:004", Col(BasicDataDT.GetStaffDT(parID:="X11001"), "StaffName") & ":" & Col(BasicDataDT.GetStaffDT(parID:="X11001"), "DefBank"))
        ' The stations of X1101 carry the department name.
        Assert.Equal("收發/文書科", Col(BasicDataDT.GetStationDT(parDepID:="X1101"), "dptwName") & "/" & Col(BasicDataDT.GetStationDT(parDepID:="X1101"), "dptName"))
        ' parSDate keeps only assignments starting 2024/01/01, so the older row of X11001 is left
        ' out. Two staff remain, sorted by staff code descending.
        Dim staff As DataTable = BasicDataDT.GetDepStaffDT(parDepID:="X1101", parSDate:="2024/01/01", parOrderTxt:=" A.BWENO Desc")
        Assert.Equal("李小華|王小明", Col(staff, "StaffName"))
        ' DepName, RankName and StationName come from the department, rank and station name
        ' tables.
        Assert.Equal("文書科/科員/收發", staff.Rows(0)("DepName") & "/" & staff.Rows(0)("RankName") & "/" & staff.Rows(0)("StationName"))
        Assert.Equal("李小華", Col(BasicDataDT.GetDepStaffDT(parDepID:="X1101", parWhereTxt:=" And A.BWENO = 'X11002'"), "StaffName"))
        ' The user's own department and those under it, while a group of the user holds the power.
        Assert.Equal("X11|X1101|X1102", String.Join("|", BasicDataDT.GetActPowerDepDT(10001, 10001).Select("", "dptCode").Select(Function(r) r("dptCode"))))
        ' With 2024/05/20 as the date, X1102, which was stopped on 2024-01-01, is left out.
        Assert.Equal("X11|X1101", String.Join("|", BasicDataDT.GetActPowerDepDT(10001, 10001, "2024/05/20").Select("", "dptCode").Select(Function(r) r("dptCode"))))
        ' Changing the second number to 10002 matches no granted group, so nothing comes back.
        Assert.Equal(0, BasicDataDT.GetActPowerDepDT(10001, 10002).Rows.Count)
        ' Changing the first number to 10002 likewise gives no rows.
        Assert.Equal(0, BasicDataDT.GetActPowerDepDT(10002, 10001).Rows.Count)

        ' Phrases: the shared ones, the user's own, the team's and the department's.
        BaseicDataMDL.ChkPhraseCol()
        ' Share kinds are 2 for X11P1, 0 for X11P2 of user 10001, 1 for X11P3 of team X11T and 3
        ' for X11P4 of department X1101. X11P5 is kind 0 but belongs to user 10002.
        Db.Exec("INSERT INTO basPhrase (phaCode, phaData, phaShareKind, usrNo, teaCode, DepCode) VALUES " &
                "('X11P1', N'共用', '2', 10002, NULL, NULL), ('X11P2', N'自己', '0', 10001, NULL, NULL), ('X11P3', N'小組', '1', 10002, 'X11T', NULL), " &
                "('X11P4', N'部門', '3', 10002, NULL, 'X1101'), ('X11P5', N'別人', '0', 10002, 'X11T', 'X1101')")
        Dim phrases As DataTable = BasicDataDT.GetPhraseDT(parSysUserNo:="10001", parTeamCode:="X11T", parDepCode:="X1101", parWhereTxt:=" And A.phaCode Like 'X11P%'", parOrderTxt:=" phaCode")
        ' X11P5 is left out even though its team and department match, because a kind 0 row shows
        ' only for the user it belongs to.
        Assert.Equal("X11P1|X11P2|X11P3|X11P4", Col(phrases, "phaCode"))
        ' Row 1 carries the owning user's name, row 2 the team name and row 3 the department name.
        Assert.Equal("王小明/採購組/文書科", phrases.Rows(1)("usrName") & "/" & phrases.Rows(2)("teaName") & "/" & phrases.Rows(3)("dptName"))
    End Sub

    <Fact>
    Public Sub CopiesTheCodeTablesIntoAnEmptyYearAndRefusesOneWithRows()
        ' Source version 10021 has account, plan and outlay rows, and X1202 is stopped in both the
        ' account and plan tables.
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accPlanCode, accOutlayCode, accStopFlag) VALUES (10021, 'X1201', 'X12', '0'), (10021, 'X1202', 'X12', '1')")
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnStopFlag) VALUES (10021, 'X1201', N'管理', 2, NULL), (10021, 'X1202', N'舊案', 2, '1')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulStopFlag) VALUES (10021, 'X12', N'業務費', 1, '0')")

        ' Each import copies from 10021 into the empty version 10022 and returns "OK".
        Assert.Equal("OK", BaseicDataMDL.ImportAccCodeData(10021, 10022))
        Assert.Equal("OK", BaseicDataMDL.ImportPlanCodeData(10021, 10022))
        Assert.Equal("OK", BaseicDataMDL.ImportOutlayCodeData(10021, 10022))

        ' The copied account row has plan X1201 and outlay X12.
        Assert.Equal("X1201:X12", Db.Value("SELECT accPlanCode + ':' + accOutlayCode FROM actAccCode WHERE accCodeVer = 10022"))
        ' The copied plan row keeps its name and level.
        Assert.Equal("X1201:管理:2", Db.Value("SELECT plnPlanCode + ':' + plnPlanName + ':' + CONVERT(varchar, plnLevel) FROM codPlanCode WHERE codCodeVer = 10022"))
        Assert.Equal("X12:業務費", Db.Value("SELECT oulOutlayCode + ':' + oulOutlayName FROM codOutlayCode WHERE codCodeVer = 10022"))
        ' A second plan import into 10022, which now has rows, is refused with the full message
        ' text.
        Assert.Equal("本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。", BaseicDataMDL.ImportPlanCodeData(10021, 10022))
        ' The count of 1 shows that the refused import added nothing and that the first copy left
        ' out the stopped plan X1202.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM codPlanCode WHERE codCodeVer = 10022")))
    End Sub

    <Fact>
    Public Sub AddsThePhraseDepartmentColumnWhenItIsMissing()
        ' The first call adds the DepCode column to basPhrase if it is not there.
        BaseicDataMDL.ChkPhraseCol()
        Db.Exec("INSERT INTO basPhrase (phaCode, phaData, phaShareKind, DepCode) VALUES ('X13P1', N'部門', '3', 'X1301')")
        ' Once the column is there, another call leaves the table as it is.
        BaseicDataMDL.ChkPhraseCol()
        ' The row written between the two calls keeps its DepCode.
        Assert.Equal("X1301", Db.Value("SELECT DepCode FROM basPhrase WHERE phaCode = 'X13P1'"))
    End Sub

    <Fact>
    Public Sub PayeeInsertReadUpdateDelete()
        ' Department X14D, its work station X14W and rank X14R exist so that the payee read can
        ' join their names.
        Db.Exec("INSERT INTO codDepartName (ageAgentNo, dptCode, dptName) VALUES (10001, 'X14D', N'會計室')")
        Db.Exec("INSERT INTO codDepWorkName (ageAgentNo, dptCode, dptwCode, dptwName) VALUES (10001, 'X14D', 'X14W', N'審核組')")
        Db.Exec("INSERT INTO codRankName (ranCode, ranName) VALUES ('X14R', N'專員')")

        ' InsertData takes code, kind, ID and name by position and the rest by name, and returns
        ' "Y" on success.
        Assert.Equal("Y", New BLLbasPayName().InsertData("X14P1", 1, "0123-456", "王小明", parPayTel1:="02-2345", parPayEMail:="wang@example.org",
                                                         parPayCreateDTime:="2024/05/20 10:00:00", parDepCode:="X14D", parDepWorkCode:="X14W", parRankCode:="X14R", parPayAliasNo:="A-14"))
        Dim dt As DataTable = New BLLbasPayName().GetSelectData("X14P1")
        ' The read joins the department, work station and rank names onto the payee row.
        Assert.Equal("王小明/0123-456/會計室/審核組/專員", dt.Rows(0)("payName") & "/" & dt.Rows(0)("payID") & "/" & dt.Rows(0)("dptName") & "/" & dt.Rows(0)("dptwName") & "/" & dt.Rows(0)("ranName"))
        ' The create time string is stored as a date and time.
        Assert.Equal(New Date(2024, 5, 20, 10, 0, 0), dt.Rows(0)("payCreateDTime"))
        Assert.Equal("A-14", dt.Rows(0)("payAliasNo"))
        ' The list for kind 1 and department X14D shows each payee in payName as code, a space and
        ' name.
        Assert.Equal("X14P1 王小明", Col(BasicData.GetStaffDataForDDL(1, "X14D"), "payName"))

        ' parOldPayCode names the row to change, so the key moves from X14P1 to X14P2 and the kind
        ' from 1 to 2.
        Assert.Equal("Y", New BLLbasPayName().UpdateData("X14P2", 2, "0123-789", "王小明", parDepCode:="X14D", parOldPayCode:="X14P1"))
        Assert.Equal("X14P2:2:0123-789", Db.Value("SELECT payCode + ':' + CONVERT(varchar, payKind) + ':' + payID FROM basPayName WHERE dptCode = 'X14D'"))
        ' Now that it is kind 2, the payee no longer appears in the kind-1 list.
        Assert.Equal(0, BasicData.GetStaffDataForDDL(1, "X14D").Rows.Count)

        Assert.Equal("Y", New BLLbasPayName().DeleteData("X14P2"))
        ' Counting by department shows the row is gone.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM basPayName WHERE dptCode = 'X14D'")))
    End Sub

    <Fact>
    Public Sub PayeeReadLeavesTheCallersConnectionOpen()
        Assert.Equal("Y", New BLLbasPayName().InsertData("X17P1", 1, "0123-000", "陳小美"))
        ' An instance made on the caller's connection and transaction reads, and the caller goes on with both.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The read must not close the caller's connection or end its transaction, because the
            ' delete on the next line and the commit after it still use them.
            Assert.Equal("陳小美", Col(New BLLbasPayName(cn, trans).GetSelectData("X17P1"), "payName"))
            Assert.Equal("Y", New BLLbasPayName(cn, trans).DeleteData("X17P1", parSqlCn:=cn, parSqlTrans:=trans))
            trans.Commit()
        End Using
        ' The row is gone after the commit, so the delete ran inside the caller's transaction.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM basPayName WHERE payCode = 'X17P1'")))
    End Sub

    <Fact>
    Public Sub LocalAuditNameInsertReadUpdateDelete()
        ' The arguments are code, name, create date, stop flag, stop date (Nothing here), memo and
        ' description; "Y" means success.
        Assert.Equal("Y", DAL.CodLocalAuditName.InsertData("10001", "地方審計室", "2024/01/01", "0", Nothing, "備註", "說明"))
        Dim dt As DataTable = DAL.CodLocalAuditName.GetSelectDT("10001")
        Assert.Equal("地方審計室/備註/說明", dt.Rows(0)("laName") & "/" & dt.Rows(0)("laMemo") & "/" & dt.Rows(0)("laDesc"))
        ' The create date string is stored as a date.
        Assert.Equal(New Date(2024, 1, 1), dt.Rows(0)("laCreateDate"))

        ' parOldLaCode picks the row to change, so the key moves from 10001 to 10002 together with
        ' the new name, stop flag and stop date.
        Assert.Equal("Y", DAL.CodLocalAuditName.UpdateData("10002", "審計分室", "2024/01/01", "1", "2024/06/30", parOldLaCode:="10001"))
        Assert.Equal(0, DAL.CodLocalAuditName.GetPrimaryKeyDataDT("10001").Rows.Count)
        Assert.Equal("10002", Col(DAL.CodLocalAuditName.GetPrimaryKeyDataDT("10002"), "laCode"))
        Dim ddl As DataTable = DAL.CodLocalAuditName.GetSelectDTForDDL("10002")
        Assert.Equal("10002=審計分室", ddl.Rows(0)("laCode") & "=" & ddl.Rows(0)("laName"))
        ' The stop date is stored in laSoptDate and read back here in yyyy/mm/dd form (style 111).
        Assert.Equal("1:2024/06/30", Db.Value("SELECT laStopFlag + ':' + CONVERT(varchar, laSoptDate, 111) FROM codLocalAuditName WHERE laCode = '10002'"))
        ' Given 10002, the next code returned is 10003.
        Assert.Equal("10003", DAL.CodLocalAuditName.GetNewPKCode("10002"))

        Assert.Equal("Y", DAL.CodLocalAuditName.DeleteData("10002"))
        Assert.Equal(0, DAL.CodLocalAuditName.GetSelectDT("10002").Rows.Count)
    End Sub

    <Fact>
    Public Sub LocalAuditNameReadsWithTheCallersParametersAndTransaction()
        Assert.Equal("Y", DAL.CodLocalAuditName.InsertData("10031", "第三審計室", "2024/01/01", "0"))
        ' The parameter is named @parlaName, which the where text below refers to. The caller
        ' passes both, so the value is not written into the SQL text.
        Dim params As New MyDBTools.DBBaseTool.ParameterCollection
        params.Add(DataModule.codLocalAuditName.TableDBParameter.laName("第三審計室"))
        Dim where As String = " And laName = @parlaName"
        Assert.Equal("10031", Col(DAL.CodLocalAuditName.GetPrimaryKeyDataDT(parWhereTxt:=where, parParams:=params), "laCode"))
        Assert.Equal("10031", Col(DAL.CodLocalAuditName.GetSelectDTForDDL(parWhereTxt:=where, parParams:=params), "laCode"))

        ' Read inside the caller's transaction, given with or without its connection: the caller commits it afterwards.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("10031", Col(DAL.CodLocalAuditName.GetPrimaryKeyDataDT("10031", parSqlCn:=cn, parSqlTrans:=trans), "laCode"))
            ' Given only the transaction, the read still runs inside it.
            Assert.Equal("10031", Col(DAL.CodLocalAuditName.GetPrimaryKeyDataDT("10031", parSqlTrans:=trans), "laCode"))
            ' The delete stays uncommitted until trans.Commit.
            Assert.Equal("Y", DAL.CodLocalAuditName.DeleteData("10031", parSqlCn:=cn, parSqlTrans:=trans))
            trans.Commit()
        End Using
        Assert.Equal(0, DAL.CodLocalAuditName.GetSelectDT("10031").Rows.Count)
    End Sub

    <Fact>
    Public Sub SavesLocalAuditNamesFromADataSet()
        ' The empty table has every column typed as a string, and each Add fills the columns in
        ' order, with laCode first and laName third.
        Dim dt As DataTable = DAL.CodLocalAuditName.GetEmptyDTByStringType()
        dt.Rows.Add("10011", "", "第一審計室", "2024/01/01", "0", "", "", "")
        dt.Rows.Add("10012", "", "第二審計室", "2024/01/01", "0", "", "", "")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        ' Insert takes the whole DataSet and writes both rows.
        DAL.CodLocalAuditName.AutoUpdateDataToDBSrv(ds, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)
        Assert.Equal("第一審計室|第二審計室", Col(DAL.CodLocalAuditName.GetSelectDT(parWhereTxt:=" And laCode In ('10011', '10012')"), "laName"))

        dt.Rows(0)("laName") = "審計一室"
        ' Update takes a single DataTable and writes the changed name of 10011.
        DAL.CodLocalAuditName.AutoUpdateDataToDBSrv(dt, MyAutoUpdateDBData.EnumClass.SqlDMLType.Update)
        dt.Rows.RemoveAt(0)
        ' Del deletes the rows still in the table, so with 10011 removed from it, only 10012 is
        ' deleted.
        DAL.CodLocalAuditName.AutoUpdateDataToDBSrv(dt, MyAutoUpdateDBData.EnumClass.SqlDMLType.Del)
        ' Only 10011 remains, with its new name.
        Assert.Equal("10011=審計一室", Col(DAL.CodLocalAuditName.GetSelectDT(parWhereTxt:=" And laCode In ('10011', '10012')"), "laCode") & "=" &
                     Col(DAL.CodLocalAuditName.GetSelectDT("10011"), "laName"))
    End Sub

    <Fact>
    Public Sub ListsTheSmallCodeTables()
        ' X1601 is active in category A, X1602 of category A was stopped on 2024-03-01, and X1603
        ' is in category B.
        Db.Exec("INSERT INTO codVisaKind (vskCode, vskName, vskCate, vskCreateDate, vskStopFlag, vskStopDate) VALUES " &
                "('X1601', N'一般', 'A', '2020-01-01', '0', NULL), ('X1602', N'停用', 'A', '2020-01-01', '1', '2024-03-01'), ('X1603', N'其他', 'B', NULL, NULL, NULL)")
        Db.Exec("INSERT INTO codBaseItems (bakCode, baiCode, baiName) VALUES ('X16K', '01', N'現金'), ('X16K', '02', N'支票')")
        Db.Exec("INSERT INTO codProdCause (prcCode, prcName) VALUES ('X16C', N'汰舊換新')")
        Db.Exec("INSERT INTO codProdMethod (pcmCode, pcmName) VALUES ('X16M', N'公開招標'), ('X16N', N'限制性招標')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptLevel) VALUES ('X16', N'總務處', 1), ('X1601', N'文書科', 2), ('X1602', N'出納科', 2)")

        ' Category A with stop date 113/05/20 leaves only X1601.
        Assert.Equal("X1601", Col(codVisaKind.GetVisaKindDT(parVskCate:="A", parStopDate:="113/05/20", parWhereTxt:=" And vskCode Like 'X16%'"), "vskCode"))
        ' biaCode combines the item group and the item code as group:code.
        Assert.Equal("X16K:01|X16K:02", Col(codBaseItems.GetBaseItemsDT("X16K"), "biaCode"))
        ' The second argument picks item 02, and parSelectTxt replaces the column list.
        Assert.Equal("支票", Col(codBaseItems.GetBaseItemsDT("X16K", "02", parSelectTxt:="Select baiCode, baiName"), "baiName"))
        Assert.Equal("汰舊換新", Col(codProdCause.GetProdCauseDT("X16C"), "prcName"))
        ' parName "公開" picks X16M and not X16N, whose name does not contain it.
        Assert.Equal("X16M", Col(codProdMethod.GetProdMethodDT(parName:="公開", parWhereTxt:=" And pcmCode Like 'X16%'"), "pcmCode"))
        Dim where As String = " And D1.dptCode Like 'X16%'"
        ' The where text uses alias D1. Only X1601 and X1602 appear, and the default show type
        ' gives the last-level name alone.
        Assert.Equal("文書科|出納科", Col(codDepartName.GetUserDepNameDT(parWhereTxt:=where), "DepName"))
        ' LastLevelNameWithCode puts the code before the name.
        Assert.Equal("X1601文書科|X1602出納科", Col(codDepartName.GetUserDepNameDT(parWhereTxt:=where, parShowNameType:=codDepartName.ShowNameType.LastLevelNameWithCode), "DepName"))
        ' LastLevelNameWithUpLevelNameWithCode adds the upper level's name, with a "─" between it
        ' and the last-level name.
        Assert.Equal("X1601總務處─文書科|X1602總務處─出納科", Col(codDepartName.GetUserDepNameDT(parWhereTxt:=where, parShowNameType:=codDepartName.ShowNameType.LastLevelNameWithUpLevelNameWithCode), "DepName"))
    End Sub

    <Fact>
    Public Sub ReadsThePaymentMethodsInUseOnADay()
        ' Method 10001 is active, 10002 was stopped on 2024-03-01, and 10003 was created on
        ' 2024-06-15.
        Db.Exec("INSERT INTO codPaymentMethod (pmmCode, pmmName, pmmCreateDate, pmmStopFlag, pmmStopDate) VALUES " &
                "('10001', N'匯款', '2020-01-01', '0', NULL), ('10002', N'支票', '2020-01-01', '1', '2024-03-01'), ('10003', N'現金', '2024-06-15', '0', NULL)")
        Dim where As String = " And pmmCode Like '1000_'"
        ' With no code and no date, every payment method is listed.
        Assert.Equal("10001|10002|10003", Col(codPaymentMethod.GetSelectData(parWhereTxt:=where), "pmmCode"))
        ' Code 0 sets no code filter, and the date 113/05/20 leaves out 10002 (stopped before it)
        ' and 10003 (created after it).
        Assert.Equal("10001", Col(codPaymentMethod.GetSelectData(0, "113/05/20", parWhereTxt:=where), "pmmCode"))
        ' Without a date, the stopped 10002 is still found by its code.
        Assert.Equal("支票", Col(codPaymentMethod.GetSelectData(10002), "pmmName"))
    End Sub

    <Fact>
    Public Sub PayeeLineInsertUpdateDelete()
        ' These write payee lines of actPayName: document year and number, payment year and
        ' number, name line number, then the name and bank details, the amount and the payment
        ' method code.
        Assert.Equal("Y", codPaymentMethod.InsertData(113, 10001, 113, 1, 1, "王小明", "004", "臺灣銀行", "王小明", "123456", 1500, "10001"))
        Assert.Equal("Y", codPaymentMethod.InsertData(113, 10001, 113, 1, 2, "李小華", "005", "土地銀行", "李小華", "654321", 800, "10002"))
        Assert.Equal("1:王小明:臺灣銀行:1500:10001", Db.Value("SELECT CONVERT(varchar, acpPayNo) + ':' + acnPayName + ':' + acnBankName + ':' + CONVERT(varchar, CONVERT(int, acnMoney)) + ':' + acnPayMethod FROM actPayName WHERE acmYear = 113 AND acmNo = 10001 AND acnNameNo = 1"))

        ' The first name moves to payment 2 with another amount and payment method.
        Assert.Equal("Y", codPaymentMethod.UpdateData(113, 10001, 113, 2, 1, "王小明", "004", "臺灣銀行", "王小明", "123456", 1600, "10003",
                                                      parOldAcmYear:=113, parOldAcmNo:=10001, parOldAcpPayYear:=113, parOldAcpPayNo:=1))
        Assert.Equal("2:1600:10003", Db.Value("SELECT CONVERT(varchar, acpPayNo) + ':' + CONVERT(varchar, CONVERT(int, acnMoney)) + ':' + acnPayMethod FROM actPayName WHERE acmYear = 113 AND acmNo = 10001 AND acnNameNo = 1"))

        ' Deleting payment 1 now removes only the second name, because the first has moved to
        ' payment 2.
        Assert.Equal("Y", codPaymentMethod.DeleteData(113, 10001, 113, 1))
        ' One row remains, and it is on payment 2.
        Assert.Equal("1:2", Db.Value("SELECT CONVERT(varchar, COUNT(*)) + ':' + CONVERT(varchar, MIN(acpPayNo)) FROM actPayName WHERE acmYear = 113 AND acmNo = 10001"))
    End Sub
End Class
