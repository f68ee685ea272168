Imports DB.SystemData.DAT
Imports MyDBTools
Imports MyDBTools.DBBaseTool

''' <summary>
''' In the database collection, the server is running before these tests, and they do not run
''' alongside the other database tests.
''' </summary>
<Collection("Database")>
Public Class SysDataDTTests
    Private Shared Sub AddUser(ByVal no As Integer, ByVal name As String, Optional ByVal payCode As String = Nothing, Optional ByVal usrAlias As String = Nothing,
                               Optional ByVal pwd As String = Nothing, Optional ByVal userID As String = Nothing)
        ' Writes a user row directly with positional parameters @p0 to @p5; the optional columns
        ' are passed as Nothing when left out.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrName, payCode, usrAlias, usrPwd, usrUserID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", no, name, payCode, usrAlias, pwd, userID)
    End Sub

    Private Shared Function Column(ByVal dt As DataTable, ByVal name As String) As Object()
        ' Returns the values of one column in row order, for comparing with an array.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub MembershipInsertReadUpdateDelete()
        AddUser(6001, "甲") : AddUser(6002, "乙")
        Dim power As New BLLsysUserPower
        ' The arguments are user, group, editor name and edit time, so users 6001 and 6002 both
        ' join group 6001.
        Assert.Equal("Y", power.InsertData(6001, 6001, "管理員", "2024/05/20 10:30:00"))
        Assert.Equal("Y", power.InsertData(6002, 6001, "管理員", "2024/05/20 10:30:00"))

        ' Read by user and group, one membership row comes back with the written editor and time.
        Dim dt As DataTable = power.GetSelectData(6001, 6001)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("管理員", dt.Rows(0)("powEditName"))
        Assert.Equal(New Date(2024, 5, 20, 10, 30, 0), CDate(dt.Rows(0)("powEditDTime")))

        ' The old key names the row, so the update moves user 6001 to group 6002.
        Assert.Equal("Y", power.UpdateData(6001, 6002, "王小明", "2024/06/01", parOldPK_usrNo:=6001, parOldPK_grpNo:=6001))
        ' After the update, the row is no longer under group 6001 but under group 6002.
        Assert.Equal(0, power.GetSelectData(6001, 6001).Rows.Count)
        Assert.Equal("王小明", power.GetSelectData(6001, 6002).Rows(0)("powEditName"))

        ' The delete takes the whole group out, whatever user is given.
        Assert.Equal("Y", power.DeleteData(6001, 6002))
        ' Before the delete, group 6001 held user 6002 and group 6002 held user 6001. Afterwards
        ' group 6001 is empty and group 6002 keeps its row, so the first argument 6001 was taken
        ' as the group. A user number of 0 reads the whole group.
        Assert.Equal(0, power.GetSelectData(0, 6001).Rows.Count)
        Assert.Equal(1, power.GetSelectData(0, 6002).Rows.Count)
        ' With one argument, the remaining group 6002 is emptied.
        Assert.Equal("Y", power.DeleteData(6002))
        Assert.Equal(0, power.GetSelectData(0, 6002).Rows.Count)
    End Sub

    <Fact>
    Public Sub UsersInAndOutOfAGroup()
        AddUser(6011, "甲") : AddUser(6012, "乙") : AddUser(6013, "丙")
        Dim power As New BLLsysUserPower
        ' User 6012 joins group 6011 before user 6011 does, and user 6013 joins group 6012.
        power.InsertData(6012, 6011) : power.InsertData(6011, 6011) : power.InsertData(6013, 6012)

        Dim inGroup As DataTable = power.LoadSelectData(parPK_grpNo:=6011)
        ' Members come back in user-number order with each user's name joined in, even though 6012
        ' was added first.
        Assert.Equal({6011, 6012}, Column(inGroup, "PK_usrNo").Select(Function(v) CInt(v)).ToArray())
        Assert.Equal({"甲", "乙"}, Column(inGroup, "usrName"))

        ' Lists the users outside group 6011. The filter refers to the user table by the query's
        ' alias B and limits the list to this test's users, which leaves 6013.
        Dim outOfGroup As DataTable = power.LoadUnSelectData(parPK_grpNo:=6011, parWhereTxt:=" And B.PK_usrNo Between 6011 And 6019")
        Assert.Equal({6013}, Column(outOfGroup, "PK_usrNo").Select(Function(v) CInt(v)).ToArray())
        Assert.Equal("丙", outOfGroup.Rows(0)("usrName"))
    End Sub

    <Fact>
    Public Sub GroupNameSqlInsertReadUpdateDelete()
        ' The parameter names carry no @ and match the columns of the insert SQL; the group number
        ' is SmallInt.
        Dim pars As New ParameterCollection From {
            DBSQLTool.GetSqlParameter("PK_grpNo", 6021, SqlDbType.SmallInt), DBSQLTool.GetSqlParameter("grpName", "會計組", SqlDbType.NVarChar),
            DBSQLTool.GetSqlParameter("grpEditName", "王小明", SqlDbType.NVarChar), DBSQLTool.GetSqlParameter("grpEditDTime", New Date(2024, 5, 20), SqlDbType.DateTime)}
        ' The generated SQL runs as it is, and one inserted row is expected.
        Assert.Equal(1, DBSQLTool.GetDBExec(DALsysGroupName.GetInsertSql(), pars))

        Dim key As New ParameterCollection From {DBSQLTool.GetSqlParameter("PK_grpNo", 6021, SqlDbType.SmallInt)}
        ' The select SQL still reads the group number from a parameter, so the key collection is
        ' passed with it.
        Dim dt As DataTable = DBSQLTool.GetDBTable(DALsysGroupName.GetSelectSql(6021), key)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"會計組", "王小明"}, {dt.Rows(0)("grpName"), dt.Rows(0)("grpEditName")})
        Assert.Equal(New Date(2024, 5, 20), CDate(dt.Rows(0)("grpEditDTime")))

        ' The old key names the row, so the update may give the group a new number.
        Dim edit As New ParameterCollection From {
            DBSQLTool.GetSqlParameter("PK_grpNo", 6022, SqlDbType.SmallInt), DBSQLTool.GetSqlParameter("grpName", "出納組", SqlDbType.NVarChar),
            DBSQLTool.GetSqlParameter("grpEditName", "李小華", SqlDbType.NVarChar), DBSQLTool.GetSqlParameter("grpEditDTime", New Date(2024, 6, 1), SqlDbType.DateTime),
            DBSQLTool.GetSqlParameter("OldPK_grpNo", 6021, SqlDbType.SmallInt)}
        ' The edit SQL finds the row by OldPK_grpNo and writes 6022 to PK_grpNo, along with the
        ' other columns.
        Assert.Equal(1, DBSQLTool.GetDBExec(DALsysGroupName.GetEditSql(), edit))
        Assert.Equal(0, DBSQLTool.GetDBTable(DALsysGroupName.GetSelectSql(6021), key).Rows.Count)
        Dim moved As New ParameterCollection From {DBSQLTool.GetSqlParameter("PK_grpNo", 6022, SqlDbType.SmallInt)}
        Assert.Equal("出納組", DBSQLTool.GetDBTable(DALsysGroupName.GetSelectSql(6022), moved).Rows(0)("grpName"))

        ' The delete SQL takes its key from the PK_grpNo parameter, so the collection holding 6022
        ' is passed.
        Assert.Equal(1, DBSQLTool.GetDBExec(DALsysGroupName.GetDeleteSql(), moved))
        Assert.Equal(0, DBSQLTool.GetDBTable(DALsysGroupName.GetSelectSql(6022), moved).Rows.Count)
    End Sub

    <Fact>
    Public Sub SystemUserMenuAndGroupLookups()
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('T6031', N'第一組')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D6031', N'會計室')")
        Db.Exec("INSERT INTO basPayName (payCode, PayName) VALUES ('P6031', N'王小明')")
        Db.Exec("INSERT INTO ebsAgent (ageAgentNo, ageAgentName, ageSysName) VALUES (6031, N'主計處', N'會計')")
        AddUser(6032, "代理人")
        ' User 6031 points to agent user 6032, team T6031, department D6031, pay code P6031 and
        ' agent organisation 6031, so every joined name has a row.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrName, usrAlias, payCode, usrTeamCode, depCode, usrAgentUsrNo, ageAgentNo) VALUES (6031, N'王小明', 'wang6031', 'P6031', 'T6031', 'D6031', 6032, 6031)")
        Db.Exec("INSERT INTO sysGroupName (PK_grpNo, grpName) VALUES (6031, N'主計組6031')")
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('6031', N'基本資料', NULL, NULL), ('603101', N'使用者', 'User.aspx', 'mode=1')")
        ' Menu 7031 has no row in sysMenuBase, so group 6031 holds one menu with data and one
        ' without.
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo) VALUES (6031, '603101'), (6031, '7031')")

        ' basBaseData holds the one row of the system's settings that other parts read with TOP 1: this row stays only for the test.
        Db.Exec("INSERT INTO basBaseData (sysName, sysOrgName, sysDefYear, teaCode, sysTaxRate) VALUES (N'系統6031', N'某某機關', 113, 'T6031', 0.05)")
        Try
            ' The settings row is found by system name, and the team name comes from codTeamName
            ' through teaCode.
            Dim sys As DataRow = SysDataDT.GetSysDataDT("系統6031").Rows(0)
            Assert.Equal({"某某機關", "第一組"}, {sys("OrgName"), sys("TeamName")})
            Assert.Equal(113, CInt(sys("DefYear")))
            Assert.Equal(0.05, CDbl(sys("Tax")))
        Finally
            Db.Exec("DELETE FROM basBaseData WHERE sysName = N'系統6031'")
        End Try

        Dim user As DataTable = SysDataDT.GetBaseUserDT(parUserNo:="6031")
        Assert.Equal(1, user.Rows.Count)
        ' AgentName is the name of agent user 6032. ageAgentName joins the organisation name with
        ' its system name in brackets, so 主計處 and 會計 give 主計處(會計).
        Assert.Equal({"代理人", "第一組", "會計室", "王小明", "主計處(會計)"},
                     {user.Rows(0)("AgentName"), user.Rows(0)("TeamName"), user.Rows(0)("DepName"), user.Rows(0)("payName"), user.Rows(0)("ageAgentName")})
        ' parUserID is matched against the user's alias.
        Assert.Equal(6031, CInt(SysDataDT.GetBaseUserDT(parUserID:="wang6031").Rows(0)("PK_usrNo")))

        ' parName matches part of the menu name: "使用" finds 使用者 but not 基本資料.
        Assert.Equal({"603101"}, Column(SysDataDT.GetMenuBaseDT(parName:="使用", parWhereTxt:=" And PK_MnuNo Like '6031%'"), "PK_MnuNo"))
        Assert.Equal("主計組6031", SysDataDT.GetSysGroupNameDT(parID:="6031").Rows(0)("grpName"))

        ' The menu number filter takes the menus under the given one.
        Dim menus As DataTable = SysDataDT.GetSysGroupDataDT(parGroupID:="6031", parUnitID:="6031")
        ' The menu name comes back prefixed with its number and a dash.
        Assert.Equal({"603101-使用者"}, Column(menus, "mnuName"))
        ' Without the menu filter, both group rows are counted, including 7031, which has no menu
        ' row.
        Assert.Equal(2, SysDataDT.GetSysGroupDataDT(parGroupID:="6031").Rows.Count)
    End Sub

    <Fact>
    Public Sub UserPowerTakesTheStaffStillOnDutyInTheMonth()
        ' Staff S6051 is on duty; S6052 left at the end of 2000.
        AddUser(6051, "甲", payCode:="S6051") : AddUser(6052, "乙", payCode:="S6052")
        Dim power As New BLLsysUserPower
        power.InsertData(6051, 6051) : power.InsertData(6052, 6051)
        ' S6051 has end flag N and no end date; S6052 has end flag Y and an end date.
        Db.Exec("INSERT INTO BWKM (BWENO, BWDPT, BWSDT, BWEND, BWEDT) VALUES ('S6051', 'D6051', '2000/01/01', 'N', NULL), ('S6052', 'D6051', '2000/01/01', 'Y', '2000/12/31')")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名) VALUES ('S6051', N'王小明'), ('S6052', N'李小華')")
        ' Staff and department names are looked up in these two tables.
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱) VALUES ('D6051', N'會計室')")

        Dim all As DataTable = SysDataDT.GetUserPowerDT(parGroupID:="6051")
        ' AccountID joins department, staff code and user number with dashes. StaffName is the
        ' staff code, the name, and the department in brackets.
        Assert.Equal({"D6051-S6051-6051", "D6051-S6052-6052"}, Column(all, "AccountID"))
        Assert.Equal("S6051 王小明 (會計室)", all.Rows(0)("StaffName"))

        Dim inMonth As DataTable = SysDataDT.GetUserPowerDT(parMonth:="05", parGroupID:="6051")
        ' Given a month, only staff still on duty remain, so S6052, which has left, drops out.
        Assert.Equal({"D6051-S6051-6051"}, Column(inMonth, "AccountID"))
    End Sub

    <Fact>
    Public Sub MenuOfAUserAndTheModeOfAMenu()
        AddUser(6041, "甲")
        ' Call runs InsertData on a new object that is not kept; user 6041 joins group 6041.
        Call New BLLsysUserPower().InsertData(6041, 6041)
        Db.Exec("INSERT INTO sysGroupName (PK_grpNo, grpName) VALUES (6041, N'出納組6041')")
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('6041', N'出納', NULL, NULL), ('604101', N'付款', 'Pay.aspx', 'mode=2'), ('604102', N'查詢', 'Query.aspx', NULL)")
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo) VALUES (6041, '6041'), (6041, '604101'), (6041, '604102')")

        Dim menu As DataTable = SysDataDT.GetMenuDT(parLoginID:="6041")
        ' The user's menus come from the groups the user belongs to, in menu-number order.
        Assert.Equal({"6041", "604101", "604102"}, Column(menu, "PK_mnuNo"))
        ' The URL is built as mnuUrl + "?mnuID=" + menu number, with "&" + mode added when a mode
        ' is set. Pay.aspx, 604101 and mode=2 give Pay.aspx?mnuID=604101&mode=2, and a NULL URL
        ' gives an empty string.
        Assert.Equal({"", "Pay.aspx?mnuID=604101&mode=2", "Query.aspx?mnuID=604102"}, Column(menu, "mnuUrl"))

        ' GetMenuModeDT returns a single row, indexed here by column name.
        Assert.Equal("付款", SysDataDT.GetMenuModeDT("604101")("mnuName"))
        Assert.Equal("mode=2", SysDataDT.GetMenuModeValue("604101"))
        ' A menu whose mode is NULL gives an empty string.
        Assert.Equal("", SysDataDT.GetMenuModeValue("604102"))
        ' A menu number that is not there has no mode.
        Assert.Null(SysDataDT.GetMenuModeValue("609999"))
    End Sub

    <Fact>
    Public Sub LoginChecksThePasswordOfTheUserNamedByTheKind()
        Db.Exec("INSERT INTO codTeamName (teaCode, teaName) VALUES ('T6061', N'第二組')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D6061', N'總務處')")
        ' User 6061 can be named by user ID, by alias or by pay code.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrName, usrAlias, usrUserID, payCode, usrPwd, usrTeamCode, depCode) VALUES (6061, N'王小明', 'wang6061', 'A123456061', 'P6061', 'secret', 'T6061', 'D6061')")

        ' With no kind given, the name is checked against the user ID together with the password,
        ' and the team and department names are joined in.
        Dim byUserID As DataTable = SysDataDT.CheckLogin("A123456061", "secret")
        Assert.Equal(1, byUserID.Rows.Count)
        Assert.Equal({"王小明", "第二組", "總務處"}, {byUserID.Rows(0)("usrName"), byUserID.Rows(0)("teaName"), byUserID.Rows(0)("DepName")})
        ' Kind "0" checks the name against the alias.
        Assert.Equal(6061, CInt(SysDataDT.CheckLogin("wang6061", "secret", "0").Rows(0)("PK_usrNo")))

        ' A wrong password, or a name of another kind, finds no user; without the password check the payee code alone does.
        Assert.Equal(0, SysDataDT.CheckLogin("A123456061", "wrong").Rows.Count)
        Assert.Equal(0, SysDataDT.CheckLogin("wang6061", "secret", "1").Rows.Count)
        Assert.Equal(6061, CInt(SysDataDT.CheckLogin("P6061", "", "2", False).Rows(0)("PK_usrNo")))
    End Sub
End Class
