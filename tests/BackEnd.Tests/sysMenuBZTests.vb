Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.UI
Imports DB.sysMenu.DAT

''' <summary>
''' Part 053: sign-in, agents, menus and page permissions. User and group numbers are 5301..5399 (the
''' part's range scaled down: the code binds a user number as smallint); menu numbers start with 53.
''' </summary>
<Collection("Database")>
Public Class sysMenuBZTests
    ''' <summary>A page of the web program: it runs the work in its Load, as the pages call these jobs.</summary>
    Private Class JobPage
        Inherits Page
        ''' <summary>
        ''' Action run during the page's Load; OnPage sets it before the page is processed.
        ''' </summary>
        Public Work As Action
        ''' <summary>
        ''' Holds whatever Work threw, so the page lifecycle can finish before OnPage rethrows it.
        ''' </summary>
        Public Failure As Exception

        ''' <summary>
        ''' Work runs after the base Load handling. Its exception is caught rather than left to
        ''' escape ProcessRequest, so the caller sees the original exception type.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Try
                Work()
            Catch ex As Exception
                Failure = ex
            End Try
        End Sub
    End Class

    ''' <summary>Runs the work in a request for default.aspx whose page has two top-level controls; the response is flushed to WebContext.Output.</summary>
    Private Shared Function OnPage(ByVal work As Action, Optional ByVal session As IDictionary(Of String, Object) = Nothing) As HttpContext
        ' The request context comes from WebContext.Open, seeded with the given session items;
        ' when session is Nothing it is passed on as Nothing.
        Dim ctx As HttpContext = WebContext.Open(session)
        Dim page As New JobPage With {.Work = work}
        ' Both controls are added before ProcessRequest so the control tree already exists when
        ' Work runs inside Load.
        page.Controls.Add(New LiteralControl(""))
        page.Controls.Add(New Control)
        ' Pointing the context's Handler at this page lets code that reaches the page through the
        ' current context find it.
        ctx.Handler = page
        ' ProcessRequest drives the whole page lifecycle, so Work runs inside a real request with
        ' session, request and response available.
        page.ProcessRequest(ctx)
        ' ExceptionDispatchInfo rethrows the captured exception with its original stack trace. The
        ' response is then not flushed, and the context is not returned.
        If page.Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(page.Failure).Throw()
        ' Flushing pushes buffered output to WebContext.Output, which later assertions read as
        ' text.
        ctx.Response.Flush()
        Return ctx
    End Function

    ''' <summary>
    ''' Copies the request's session items into a new dictionary, so a later OnPage call can start
    ''' another request carrying the same session.
    ''' </summary>
    Private Shared Function SessionOf(ByVal ctx As HttpContext) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For Each key As String In ctx.Session.Keys
            d(key) = ctx.Session(key)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Returns one column as text in row order; a DBNull value turns into an empty string through
    ''' ToString, which is how root parents compare equal to "".
    ''' </summary>
    Private Shared Function Column(ByVal dt As DataTable, ByVal name As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()).ToArray()
    End Function

    ''' <summary>
    ''' Reads every logWhoRec row written for one LogUser, ordered by LogNo so rows come back in
    ''' insertion order.
    ''' </summary>
    Private Shared Function LogRows(ByVal logUser As String) As DataTable
        Dim dt As New DataTable
        Using cn = Db.Connection(), da As New SqlDataAdapter("SELECT * FROM logWhoRec WHERE LogUser = @p0 ORDER BY LogNo", cn)
            da.SelectCommand.Parameters.AddWithValue("@p0", logUser)
            ' Fill opens and closes the connection itself; the Using block disposes both the
            ' connection and the adapter.
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' ---- 1. login user lookup

    <Fact>
    Public Sub LoginUserIsFoundByAliasAndPassword()
        ' The password is stored as plain text, so the default check and NoEncCheck both compare
        ' it as given.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrPwd, usrUserID) VALUES (5301, 'u5301', N'王小明', 'pw5301', 'A5301')")
        Dim dt As DataTable = sysMenuDT.GetLoginDT("u5301", "pw5301")
        Assert.Equal(1, dt.Rows.Count)
        ' The found row carries the user's number, name and usrUserID.
        Assert.Equal({"5301", "王小明", "A5301"}, {dt.Rows(0)("PK_usrNo").ToString(), dt.Rows(0)("usrName"), dt.Rows(0)("usrUserID")})
        ' A wrong password yields an empty table, not an exception.
        Assert.Equal(0, sysMenuDT.GetLoginDT("u5301", "wrong").Rows.Count)
        ' The old flag value -1 (a True) checks the password as given too.
        Assert.Equal(1, sysMenuDT.GetLoginDT("u5301", "pw5301", sysMenuDT.ChkPwdType.NoEncCheck).Rows.Count)
        ' NoEncCheck still rejects a wrong password; it only skips encryption, not the comparison.
        Assert.Equal(0, sysMenuDT.GetLoginDT("u5301", "wrong", sysMenuDT.ChkPwdType.NoEncCheck).Rows.Count)
    End Sub

    <Fact>
    Public Sub TheFirstCharacterPicksTheLoginColumnAndTheFlagPicksThePasswordCheck()
        ' Only user 5302 has an encrypted password (EncryptStr of pw5302), so the encrypted check
        ' must be requested to match it.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrPwd, usrUserID, payKind, payCode) VALUES (5302, 'u5302', @p0, 'A5302', '2', 'P5302')", ToolsFun.StrFun.EncryptStr("pw5302"))
        ' usrStateKind '1' marks 5303 as stopped, which the final assertion relies on.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrPwd, usrStateKind) VALUES (5303, 'u5303', 'pw5303', '1')")
        Dim enc = sysMenuDT.ChkPwdType.EncCheck, def = sysMenuDT.ChkIDType.ChkDef
        ' # usrUserID, @ PK_usrNo, $ payKind:payCode or payCode, else the alias.
        For Each user In {"#A5302", "@5302", "$2:P5302", "$P5302", "u5302"}
            ' Each of the five sign-in forms must resolve to the same single user 5302.
            Dim dt As DataTable = sysMenuDT.GetLoginDT(user, "pw5302", enc, def)
            Assert.Equal({"5302"}, Column(dt, "PK_usrNo"))
        Next
        ' The stored payKind is '2', so the prefix 1: fails even though payCode matches.
        Assert.Equal(0, sysMenuDT.GetLoginDT("$1:P5302", "pw5302", enc, def).Rows.Count)
        ' The stored password is encrypted, so a plain check fails and no check passes.
        Assert.Equal(0, sysMenuDT.GetLoginDT("u5302", "pw5302", sysMenuDT.ChkPwdType.DoCheck).Rows.Count)
        ' NoCheck ignores the password entirely, so any text finds the user.
        Assert.Equal(1, sysMenuDT.GetLoginDT("u5302", "any", sysMenuDT.ChkPwdType.NoCheck).Rows.Count)
        ' A stopped user (usrStateKind 1) is not found.
        Assert.Equal(0, sysMenuDT.GetLoginDT("u5303", "pw5303").Rows.Count)
    End Sub

    ' ---- 2. user agents lookup

    <Fact>
    Public Sub AgentsOfAUserInTheMonth()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName) VALUES (5311, 'u5311', N'甲')")
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrAgentUsrNo, usrAgentSDate, usrAgentEDate) VALUES " &
                "(5312, 'u5312', N'乙', 5311, '2024/05/10', '2024/06/30'), (5313, 'u5313', N'丙', 5311, '2024/01/01', '2024/04/30')")
        ' The user comes first, then the agents whose period meets May 2024.
        Dim dt As DataTable = sysMenuDT.GetAgentDT("u5311", "113/05/20")
        ' At 113/05/20 only 5312's period (2024/05/10 to 2024/06/30) applies, so 5313 is left out.
        Assert.Equal({"5311", "5312"}, Column(dt, "PK_usrNo"))
        ' A third argument narrows the result to that one agent; the user's own row is then not
        ' returned.
        Assert.Equal({"5312"}, Column(sysMenuDT.GetAgentDT("u5311", "113/05/20", "u5312"), "PK_usrNo"))
        ' 5313's period ended 2024/04/30, so asking for it in May finds nothing.
        Assert.Equal(0, sysMenuDT.GetAgentDT("u5311", "113/05/20", "u5313").Rows.Count)
        Dim def = sysMenuDT.ChkIDType.ChkDef
        ' With ChkDef for both the user and the agent, the @ prefix selects by PK_usrNo on each
        ' side.
        Assert.Equal({"5312"}, Column(sysMenuDT.GetAgentDT("@5311", "113/05/20", "@5312", def, def), "PK_usrNo"))
        ' At 113/04/01 the April-ending period of 5313 applies and 5312, starting 2024/05/10, does
        ' not.
        Assert.Equal({"5311", "5313"}, Column(sysMenuDT.GetAgentDT("u5311", "113/04/01"), "PK_usrNo"))

        ' Only default_UserSysNo is set; FindAgentIdx reads it when no number is passed.
        WebContext.Open(New Dictionary(Of String, Object) From {{"default_UserSysNo", 5312}})
        ' Without a number the session's 5312 is searched, which is the second row, index 1.
        Assert.Equal(1, sysMenuBZ.FindAgentIdx(dt))
        Assert.Equal(0, sysMenuBZ.FindAgentIdx(dt, 5311))
        ' A number absent from the table gives -1.
        Assert.Equal(-1, sysMenuBZ.FindAgentIdx(dt, 5313))
    End Sub

    ' ---- 3. user menu tree

    <Fact>
    Public Sub MenuTreeOfTheActingUser()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias) VALUES (5321, 'u5321')")
        Db.Exec("INSERT INTO sysGroupName (PK_grpNo, grpName) VALUES (5321, N'會計組5321')")
        Db.Exec("INSERT INTO sysUserPower (PK_usrNo, PK_grpNo) VALUES (5321, 5321)")
        ' Menu numbers nest by prefix: 5321 holds 532101, which holds 53210101. The ParentPK_MnuNo
        ' values checked below follow that nesting.
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuName, mnuUrl) VALUES ('5321', N'帳務', NULL), ('532101', N'請購', 'Act/Buy.aspx?PW='), ('53210101', N'明細', 'Act/Dtl.aspx')")
        ' The root menu's flags are all NULL; 532101 has mixed flags and 53210101 has all flags
        ' set.
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo, grpdAdd, grpdModify, grpdDel, grpdSeek, grpdPower1) VALUES (5321, '5321', NULL, NULL, NULL, NULL, NULL), " &
                "(5321, '532101', '1', '0', '1', '1', '0'), (5321, '53210101', '1', '1', '1', '1', '1')")
        ' GetMenuDT without arguments takes the acting user, level and group from these session
        ' items.
        WebContext.Open(New Dictionary(Of String, Object) From {{"default_UserSysNo", 5321}, {"default_Level", 2}, {"default_Group", "A"}})

        ' Rows come back parent first, in menu-number order.
        Dim tree As DataTable = sysMenuDT.GetMenuDT()
        Assert.Equal({"5321", "532101", "53210101"}, Column(tree, "PK_MnuNo"))
        Assert.Equal({"", "5321", "532101"}, Column(tree, "ParentPK_MnuNo"))
        ' With PWFlag a url ending in PW= gets the nine permission flags of the group.
        Dim pw As DataTable = sysMenuDT.GetMenuDT(PWFlag:=True)
        ' The nine flags follow the order Add, Modify, Del, Seek, Prn, Power1 to Power4, and a
        ' NULL flag becomes *. For 532101 this gives 1,0,1,1 then * for the missing grpdPrn, 0 for
        ' Power1 and * for Power2 to Power4, so 1011*0***. A NULL url becomes "", and a url
        ' without PW= is unchanged.
        Assert.Equal({"", "Act/Buy.aspx?PW=1011*0***", "Act/Dtl.aspx"}, Column(pw, "mnuUrl_PW"))

        ' GetMenuNoPowerDT returns the group-data row of that menu for the acting user's groups.
        Dim power As DataTable = sysMenuDT.GetMenuNoPowerDT("532101")
        Assert.Equal(1, power.Rows.Count)
        Assert.Equal({"1", "0", "1"}, {power.Rows(0)("grpdAdd"), power.Rows(0)("grpdModify"), power.Rows(0)("grpdDel")})
    End Sub

    <Fact>
    Public Sub MenusAreFilteredByLevelGroupAndHiddenLevelAndFallBackToTheDefaultGroup()
        ' Group 5323 is the group named 預設, which users without any group fall back to.
        Db.Exec("INSERT INTO sysGroupName (PK_grpNo, grpName) VALUES (5322, N'業務組5322'), (5323, N'預設')")
        Db.Exec("INSERT INTO sysUserPower (PK_usrNo, PK_grpNo) VALUES (5322, 5322)")
        ' 532201 no level; 532202 below level 2; 532203 level -2 (shown to level 2 only); 532204 only for group B;
        ' 532205 group B without "!"; 532206 level -95 (hidden unless HideLevel is 0).
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuLevel, mnuGroup) VALUES ('532201', NULL, NULL), ('532202', 1, NULL), ('532203', -2, NULL), " &
                "('532204', NULL, '!B'), ('532205', NULL, 'B'), ('532206', -95, NULL), ('532301', NULL, NULL)")
        ' Every 5322 menu is granted to group 5322, so only the level, group and hidden-level
        ' rules decide which ones show.
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo) VALUES (5322, '532201'), (5322, '532202'), (5322, '532203'), (5322, '532204'), (5322, '532205'), (5322, '532206'), (5323, '532301')")

        ' Level 2, group A: 532202 is dropped for its level 1; 532204 is dropped by !B; 532206 is
        ' hidden by its -95 level. The plain B on 532205 does not keep group A out.
        Assert.Equal({"532201", "532203", "532205"}, Column(sysMenuDT.GetMenuDT(5322, 2, "A", False), "PK_MnuNo"))
        ' Group B admits 532204, and HideLevel 0 lets the -95 menu 532206 through.
        Assert.Equal({"532201", "532203", "532204", "532205", "532206"}, Column(sysMenuDT.GetMenuDT(5322, 2, "B", False, HideLevel:=0), "PK_MnuNo"))
        ' Level 0 and an empty group drop no menu for level or group; only the hidden 532206 stays
        ' out.
        Assert.Equal({"532201", "532202", "532203", "532204", "532205"}, Column(sysMenuDT.GetMenuDT(5322, 0, "", False), "PK_MnuNo"))
        ' A user without groups gets the menus of the group named 預設; -98 gives every menu.
        Assert.Equal({"532301"}, Column(sysMenuDT.GetMenuDT(5324, 0, ""), "PK_MnuNo"))
        Dim all As DataTable = sysMenuDT.GetMenuDT(-98, 0, "")
        ' The result is narrowed to this part's prefixes because the table may hold other menus.
        ' 532206 is still missing, so -98 keeps the hidden-level rule.
        Assert.Equal({"532201", "532202", "532203", "532204", "532205", "532301"}, Column(all, "PK_MnuNo").Where(Function(m) m.StartsWith("5322") OrElse m.StartsWith("5323")).ToArray())
    End Sub

    ' ---- 4. login/logout stamps

    <Fact>
    Public Sub SignInAndOutTimesAndAUserField()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrTel) VALUES (5331, 'u5331', N'王小明', '1234')")
        ' Stamps the sign-in time and IP for the given user number and returns the time it wrote.
        Dim inAt As Date = sysMenuDT.SetWorkTime(True, 5331, "10.1.2.3")
        ' The sign-out stamp and field changes below take the user from login_UserSysNo in this
        ' session.
        WebContext.Open(New Dictionary(Of String, Object) From {{"login_UserSysNo", 5331}})
        Dim outAt As Date = sysMenuDT.SetWorkTime(False)
        ' Returns True once the named column of the signed-in user is updated.
        Assert.True(sysMenuDT.ChageUserField("usrName", "李小華", SqlDbType.NVarChar))
        ' Passing Nothing stores NULL, as the DBNull check on usrTel shows.
        Assert.True(sysMenuDT.ChageUserField("usrTel", Nothing))

        Dim row As Object() = {Db.Value("SELECT usrLoginDTime FROM sysBaseUser WHERE PK_usrNo = 5331"), Db.Value("SELECT usrLogoutDTime FROM sysBaseUser WHERE PK_usrNo = 5331"),
                               Db.Value("SELECT usrLoginIP FROM sysBaseUser WHERE PK_usrNo = 5331"), Db.Value("SELECT usrName FROM sysBaseUser WHERE PK_usrNo = 5331"),
                               Db.Value("SELECT usrTel FROM sysBaseUser WHERE PK_usrNo = 5331")}
        ' Stored times keep whole seconds, so the expected value drops the sub-second ticks. For
        ' example, 10:30:05.7 compares as 10:30:05.
        Assert.Equal(inAt.AddTicks(-(inAt.Ticks Mod TimeSpan.TicksPerSecond)), CDate(row(0)))
        Assert.Equal(outAt.AddTicks(-(outAt.Ticks Mod TimeSpan.TicksPerSecond)), CDate(row(1)))
        Assert.Equal({"10.1.2.3", "李小華"}, {row(2), row(3)})
        Assert.IsType(Of DBNull)(row(4))

        ' Without a signed-in user nothing is stamped or changed.
        WebContext.Open()
        ' With no session user, SetWorkTime returns the default Date instead of stamping.
        Assert.Equal(Nothing, sysMenuDT.SetWorkTime(True))
        Assert.False(sysMenuDT.ChageUserField("usrName", "x"))
    End Sub

    ' ---- 5. work log

    <Fact>
    Public Sub WorkLogRowOfThePage()
        Dim at As Date
        ' Both names are set so the log can show which one it records: default_UserName.
        Dim session As New Dictionary(Of String, Object) From {{"login_UserName", "李四"}, {"default_UserName", "張三"}}
        ' The date argument is left out, so the log takes the current time, which WriteWorkLog
        ' also returns.
        OnPage(Sub() at = sysMenuDT.WriteWorkLog("Test", "說明5341", 35, , "u5341", "Src"), session)
        ' Above the WorkLogLevel setting (49) nothing is written.
        OnPage(Sub() sysMenuDT.WriteWorkLog("Test", "不寫", 50, , "u5341"), session)

        Dim log As DataTable = LogRows("u5341")
        Assert.Equal(1, log.Rows.Count)
        Dim r As DataRow = log.Rows(0)
        ' LogUser holds the passed user, while LogWorkUser takes default_UserName. IP, page and
        ' system come from the request to default.aspx, and LogWork is empty.
        Assert.Equal({"127.0.0.1", "Test", "default.aspx", "", "說明5341", "張三", "35", "Src", "default.aspx"},
                     {r("LogIP"), r("LogMod"), r("LogPage"), r("LogWork"), r("LogMemo"), r("LogWorkUser"), r("LogLevel").ToString(), r("LogLink"), r("LogSys")})
        Assert.Equal(at.AddTicks(-(at.Ticks Mod TimeSpan.TicksPerSecond)), CDate(r("LogDate")))
    End Sub

    <Fact>
    Public Sub WorkLogCreatesItsTableWhenItIsMissing()
        ' With the table gone, WriteWorkLog has to create logWhoRec before inserting.
        Db.Exec("DROP TABLE logWhoRec")
        ' An explicit date text is stored as that time instead of the current one.
        OnPage(Sub() sysMenuDT.WriteWorkLog("Test", "建表", 40, "2024/05/20 10:30:00", "u5342"))
        Dim log As DataTable = LogRows("u5342")
        Assert.Equal(1, log.Rows.Count)
        ' No session is given, so LogWorkUser falls back to the passed user u5342.
        Assert.Equal({"建表", "u5342", "40"}, {log.Rows(0)("LogMemo"), log.Rows(0)("LogWorkUser"), log.Rows(0)("LogLevel").ToString()})
        Assert.Equal(New Date(2024, 5, 20, 10, 30, 0), CDate(log.Rows(0)("LogDate")))
    End Sub

    ' ---- 6. login, logout, password

    <Fact>
    Public Sub SignInThenSignOut()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrPwd, usrLevel, usrGroup, payCode, usrDefYear, usrDefMonth) " &
                "VALUES (5351, 'u5351', N'王五', 'pw5351', 3, 'A', 'P5351', 113, 5)")
        ' Val of the text treats a missing WebLoginCnt as 0, so the counter can be compared across
        ' sign-ins.
        Dim before As Double = Val(WebContext.Open().Application("WebLoginCnt") & "")
        Dim no As Integer
        ' Login returns the signed-in user's number, or a negative code on refusal.
        Dim ctx As HttpContext = OnPage(Sub() no = sysMenuBZ.Login("u5351", "pw5351"))
        Assert.Equal(5351, no)
        ' Both the login_ and default_ keys are filled, so the user starts out acting for himself.
        ' Work_LoginUrl records the requested page.
        Assert.Equal({"5351", "5351", "王五", "王五", "3", "3", "A", "P5351", "113", "5", "/default.aspx"},
                     {"login_UserSysNo", "default_UserSysNo", "login_UserName", "default_UserName", "login_Level", "default_Level", "default_Group", "default_UserNo",
                      "default_Year", "default_Month", "Work_LoginUrl"}.Select(Function(k) ctx.Session(k) & "").ToArray())
        ' Login goes on to the DefaultUrl setting.
        Assert.Equal("/Main.aspx", ctx.Response.RedirectLocation)
        Assert.Equal("127.0.0.1", Db.Value("SELECT usrLoginIP FROM sysBaseUser WHERE PK_usrNo = 5351"))
        Assert.IsType(Of Date)(Db.Value("SELECT usrLoginDTime FROM sysBaseUser WHERE PK_usrNo = 5351"))
        ' Each sign-in adds one to the application counter and records the user's name.
        Assert.Equal(before + 1, Val(ctx.Application("WebLoginCnt") & ""))
        Assert.Equal("王五", ctx.Application("WebLoginUser"))

        ' Logout runs with a copy of the signed-in session, as a later request would.
        Dim out As HttpContext = OnPage(Sub() sysMenuBZ.Logout(), SessionOf(ctx))
        ' Sign-out clears the whole session, redirects to the LoginUrl setting and takes one off
        ' the counter.
        Assert.Equal(0, out.Session.Count)
        Assert.Equal("/Login.aspx", out.Response.RedirectLocation)
        Assert.IsType(Of Date)(Db.Value("SELECT usrLogoutDTime FROM sysBaseUser WHERE PK_usrNo = 5351"))
        Assert.Equal(before, Val(out.Application("WebLoginCnt") & ""))
        ' The sign-in log is filed under the alias typed, while the sign-out log below is filed
        ' under the user's name.
        Assert.Equal({"Login"}, Column(LogRows("u5351"), "LogMod"))
        Assert.Equal({"成功"}, Column(LogRows("u5351"), "LogMemo"))
        Assert.Equal({"Logout"}, Column(LogRows("王五"), "LogMod"))
    End Sub

    <Fact>
    Public Sub SignInIsRefusedForAWrongPasswordOrABarredLevel()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrPwd, usrUserID, usrLevel) VALUES (5352, 'u5352', N'林六', 'pw5352', 'A5352', 3)")
        Dim no As Integer
        ' A wrong password signs out whoever was signed in on the session.
        Dim ctx As HttpContext = OnPage(Sub() no = sysMenuBZ.Login("u5352", "wrong"), New Dictionary(Of String, Object) From {{"login_UserSysNo", 5301}, {"default_UserSysNo", 5301}})
        Assert.Equal(-1, no)
        Assert.Null(ctx.Session("default_UserSysNo"))
        Assert.Equal({"失敗"}, Column(LogRows("u5352"), "LogMemo"))

        ' With the sign-in limited to levels 1 and 2, a level-3 user is refused.
        OnPage(Sub() sysMenuBZ.SetOpenLevel(2))
        Try
            ' GoDefFlag False keeps Login from redirecting, so only the return code and the
            ' session are checked.
            ctx = OnPage(Sub() no = sysMenuBZ.Login("u5352", "pw5352", GoDefFlag:=False))
            Assert.Equal(-2, no)
            Assert.Null(ctx.Session("login_UserSysNo"))
        Finally
            OnPage(Sub() sysMenuBZ.SetOpenLevel(0))
        End Try

        ' UseDefSetFlag takes the check kinds from the settings ChkIDType=0 (# for usrUserID) and ChkPwdType=1.
        ctx = OnPage(Sub() no = sysMenuBZ.Login("#A5352", "pw5352", sysMenuDT.ChkPwdType.NoCheck, UseDefSetFlag:=True, GoDefFlag:=False))
        Assert.Equal(5352, no)
        ' Without GoDefFlag no redirect is set.
        Assert.Null(ctx.Response.RedirectLocation)
        ' Under the settings' password check a wrong password is refused despite the NoCheck
        ' argument.
        OnPage(Sub() no = sysMenuBZ.Login("#A5352", "wrong", sysMenuDT.ChkPwdType.NoCheck, UseDefSetFlag:=True, GoDefFlag:=False))
        Assert.Equal(-1, no)
    End Sub

    <Fact>
    Public Sub PasswordIsChangedAfterTheOldOneIsChecked()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrPwd) VALUES (5355, 'u5355', 'old5355')")
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrPwd) VALUES (5356, 'u5356', @p0)", ToolsFun.StrFun.EncryptStr("old5356"))
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrPwd) VALUES (5357, 'u5357', 'old5357')")
        ' All four changes run in one request and their return codes are collected in call order.
        Dim results As New List(Of Integer)
        OnPage(Sub()
                   ' A wrong old password returns -1 and leaves the stored one in place.
                   results.Add(sysMenuBZ.ChangePwd("new5355", "u5355", "wrong"))
                   results.Add(sysMenuBZ.ChangePwd("new5355", "u5355", "old5355"))
                   ' EncCheck compares the old password encrypted, since 5356 stores it encrypted.
                   results.Add(sysMenuBZ.ChangePwd("new5356", "u5356", "old5356", sysMenuDT.ChkPwdType.EncCheck))
                   results.Add(sysMenuBZ.ChangePwd("new5357", "u5357", "old5357", sysMenuDT.ChkPwdType.NoEncCheck))
               End Sub)
        ' Only the first call fails; each of the others returns 1.
        Assert.Equal({-1, 1, 1, 1}, results)
        Assert.Equal("new5355", Db.Value("SELECT usrPwd FROM sysBaseUser WHERE PK_usrNo = 5355"))
        ' EncCheck stores the new password encrypted.
        Assert.Equal(ToolsFun.StrFun.EncryptStr("new5356"), Db.Value("SELECT usrPwd FROM sysBaseUser WHERE PK_usrNo = 5356"))
        ' The encrypted new password still signs in under EncCheck.
        Assert.Equal(1, sysMenuDT.GetLoginDT("u5356", "new5356", sysMenuDT.ChkPwdType.EncCheck).Rows.Count)
        ' The old flag value -1 stores it as given, as its sign-in checks it.
        Assert.Equal("new5357", Db.Value("SELECT usrPwd FROM sysBaseUser WHERE PK_usrNo = 5357"))
        ' NoEncCheck stores and checks the password as given, so sign-in matches plain text.
        Assert.Equal(1, sysMenuDT.GetLoginDT("u5357", "new5357", sysMenuDT.ChkPwdType.NoEncCheck).Rows.Count)
    End Sub

    ' ---- 7. page permission checks

    Private Shared Sub AddPermissionRows(ByVal no As Integer)
        ' The user, group and menu all share the given number; the menu key is its text form.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName) VALUES (@p0, @p1, N'周八')", no, "u" & no)
        ' Group-level grpPrn and grpPower3 are '1', standing behind the NULL grpdPrn and
        ' grpdPower3 of the group-menu row. grpMode adds Kind and Grp.
        Db.Exec("INSERT INTO sysGroupName (PK_grpNo, grpName, grpLevel, grpPrn, grpPower3, grpMode) VALUES (@p0, N'出納組', 1, '1', '1', 'Kind=G&Grp=1')", no)
        Db.Exec("INSERT INTO sysUserPower (PK_usrNo, PK_grpNo) VALUES (@p0, @p0)", no)
        ' The menu mode supplies Kind=A and Year=113, before the group and group-menu modes are
        ' merged over it.
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuUrl, mnuMode) VALUES (@p0, 'Pay/default.aspx', 'Kind=A&Year=113')", no.ToString())
        ' Group-menu flags are 1,0,1,1,NULL,0,1,NULL,0, and its mode Kind=B is merged last.
        Db.Exec("INSERT INTO sysGroupData (PK_grpNo, PK_MnuNo, grpdAdd, grpdModify, grpdDel, grpdSeek, grpdPrn, grpdPower1, grpdPower2, grpdPower3, grpdPower4, grpdMode) " &
                "VALUES (@p0, @p1, '1', '0', '1', '1', NULL, '0', '1', NULL, '0', 'Kind=B')", no, no.ToString())
    End Sub

    <Fact>
    Public Sub PagePermissionsOfTheActingUser()
        AddPermissionRows(5371)
        ' Level 0 and an empty group keep the level and group rules from hiding the menu.
        Dim session As New Dictionary(Of String, Object) From {{"login_UserSysNo", 5371}, {"default_UserSysNo", 5371}, {"default_Level", 0}, {"default_Group", ""}}
        Dim got As New List(Of Object)
        Dim ctx As HttpContext = OnPage(Sub()
                                            ' The flag string uses only the group-menu row, so
                                            ' NULL Prn and Power3 stay * here, unlike in
                                            ' Work_MenuParam.
                                            got.Add(sysMenuBZ.GetMenuNoPowerStr("5371"))
                                            ' The answer 0 matches the second flag of that string,
                                            ' grpdModify.
                                            got.Add(sysMenuBZ.GetMenuNoPowerStr("5371", PowerNo:=2))
                                            got.Add(sysMenuBZ.CheckLogin())
                                            got.Add(sysMenuBZ.GetMenuIDRow("5371").Length)
                                            got.Add(sysMenuBZ.CheckMenuID("5371"))
                                            ' Request reads the merged menu parameters: Kind is B
                                            ' after the later modes override A.
                                            got.Add(sysMenuBZ.Request("Kind"))
                                            got.Add(sysMenuBZ.Request("Year"))
                                        End Sub, session)
        Assert.Equal(New Object() {"1011*01*0", "0", True, 1, True, "B", "113"}, got.ToArray())
        ' Menu modes, then group mode, then group-menu mode; each flag from the group-menu row, else from the group.
        Dim param As NameValueCollection = ctx.Session("Work_MenuParam")
        ' Kind=B wins as the last mode merged, Year comes from the menu and Grp from the group.
        ' _Prn and _Power3 fall back to the group's '1' because the group-menu values are NULL.
        Assert.Equal("Kind=B&Year=113&Grp=1&_Add=1&_Modify=0&_Seek=1&_Prn=1&_Power1=0&_Power2=1&_Power3=1&_Power4=0",
                     String.Join("&", {"Kind", "Year", "Grp", "_Add", "_Modify", "_Seek", "_Prn", "_Power1", "_Power2", "_Power3", "_Power4"}.Select(Function(k) k & "=" & param(k))))
    End Sub

    <Fact>
    Public Sub PagePermissionIsRefusedForAMenuOutsideTheGroupsOrWithoutSignIn()
        AddPermissionRows(5372)
        ' Menu 5373 is in no group of user 5372, so access to it is refused.
        Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuUrl) VALUES ('5373', 'Pay/default.aspx')")
        ' Work_MenuParam is preset so its removal on refusal can be seen.
        Dim session As New Dictionary(Of String, Object) From {{"login_UserSysNo", 5372}, {"default_UserSysNo", 5372}, {"login_UserName", "u5372log"}, {"Work_MenuParam", New NameValueCollection}}
        Dim got As New List(Of Object)
        Dim ctx As HttpContext = OnPage(Sub()
                                            got.Add(sysMenuBZ.CheckMenuID("5373"))
                                            got.Add(sysMenuBZ.GetMenuNoPowerStr("5373"))
                                        End Sub, session)
        ' A refused menu gives nine * flags.
        Assert.Equal(New Object() {False, "*********"}, got.ToArray())
        Assert.Null(ctx.Session("Work_MenuParam"))
        ' The refusal writes its message into the response, which shows up in the flushed output.
        Assert.Contains("您沒有權限進入此單元", WebContext.Output.ToString())
        ' The refusal is logged under login_UserName with the memo 無權.
        Assert.Equal({"無權"}, Column(LogRows("u5372log"), "LogMemo"))

        ' Not signed in: None only answers False; the default exit signs out to the LoginUrl setting.
        OnPage(Sub() got.Add(sysMenuBZ.CheckLogin(AutoExitKind:=sysMenuBZ.AutoExitType.None)))
        ' default_UserSysNo is missing, so the check fails, the session is cleared and the request
        ' goes to the LoginUrl setting.
        ctx = OnPage(Sub() got.Add(sysMenuBZ.CheckLogin()), New Dictionary(Of String, Object) From {{"login_UserSysNo", 5372}})
        ' The first two answers belong to the earlier request, so only the last two are checked.
        Assert.Equal(New Object() {False, False}, got.Skip(2).ToArray())
        Assert.Equal("/Login.aspx", ctx.Response.RedirectLocation)
        Assert.Equal(0, ctx.Session.Count)
    End Sub

    ' ---- 8. session handling

    <Fact>
    Public Sub KeptSessionOfAnAgentIsRestoredAfterSignInAgain()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrLevel) VALUES (5381, 'u5381', N'趙六', 2)")
        ' usrAgentUsrNo 5381 lets the signed-in 5381 act for 5382, whose level is 4 and group B.
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrName, usrLevel, usrGroup, usrAgentUsrNo) VALUES (5382, 'u5382', N'錢七', 4, 'B', 5381)")
        Dim session As New Dictionary(Of String, Object) From {{"login_UserSysNo", 5381}, {"login_UserName", "趙六"}, {"login_Level", 2}, {"default_UserSysNo", 5381}}
        Dim kept As SortedList = Nothing, created, registered As Boolean
        Dim ctx As HttpContext = OnPage(Sub()
                                            ' The signed-in user acts for the user he is agent of.
                                            Dim agent As DataRow = sysMenuDT.GetAgentDT("@5381", "", "@5382", sysMenuDT.ChkIDType.ChkDef, sysMenuDT.ChkIDType.ChkDef).Rows(0)
                                            ' SetDefaultInfo switches only the default_ keys to
                                            ' the agent row; the login_ keys stay those of 5381.
                                            sysMenuBZ.SetDefaultInfo(agent)
                                            created = sysMenuBZ.KeepSession(False)
                                            ' The kept list holds the acting and signed-in numbers
                                            ' plus the _KeepSubSession_ marker, in SortedList key
                                            ' order.
                                            kept = sysMenuBZ.GetKeepSession()
                                            ' RegWork records the current request's url and method
                                            ' as work to replay later.
                                            registered = sysMenuBZ.RegWork(sysMenuBZ.AutoExitType.ReWorkSession)
                                        End Sub, session)
        Assert.True(created And registered)
        Assert.Equal({"5381", "5382", "錢七", "4", "B", "趙六"},
                     {"login_UserSysNo", "default_UserSysNo", "default_UserName", "default_Level", "default_Group", "login_UserName"}.Select(Function(k) ctx.Session(k) & "").ToArray())
        Assert.Equal({"_KeepSubSession_", "default_UserSysNo", "login_UserSysNo"}, kept.Keys.Cast(Of String).ToArray())
        Assert.Equal({"5382", "5381"}, {kept("default_UserSysNo").ToString(), kept("login_UserSysNo").ToString()})
        Assert.Equal({"/default.aspx", "GET"}, {ctx.Session("ReWork_Url"), ctx.Session("ReWork_Method")})

        ' Signed in again, the user acts for himself; the replay brings back the agent and goes to the page.
        Dim again As Dictionary(Of String, Object) = SessionOf(ctx)
        ' Acting for himself again, 5381 must have the agent brought back by the replay.
        again("default_UserSysNo") = 5381
        Dim replayed, pending As Boolean
        ctx = OnPage(Sub()
                         ' The kept session restores default_UserSysNo to 5382, and the GET replay
                         ' becomes a redirect to the saved url.
                         replayed = sysMenuBZ.ReWork()
                         ' After replaying, no pending work remains.
                         pending = sysMenuBZ.HaveReWork()
                     End Sub, again)
        Assert.True(replayed)
        Assert.False(pending)
        Assert.Equal("5382", ctx.Session("default_UserSysNo") & "")
        Assert.Equal("/default.aspx", ctx.Response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub ReplayPostsTheParametersAgainOnlyForAnAgentOfTheSignedInUser()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias) VALUES (5385, 'u5385'), (5387, 'u5387')")
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, usrAlias, usrAgentUsrNo) VALUES (5386, 'u5386', 5385)")
        ' Builds a session with a pending POST and its parameters; only the acting number kept for
        ' the replay varies.
        Dim pending As Func(Of Integer, Dictionary(Of String, Object)) =
            Function(actingNo) New Dictionary(Of String, Object) From {
                {"login_UserSysNo", 5385}, {"default_UserSysNo", 5385}, {"ReWork_Url", "/Act/Edit.aspx?id=1"}, {"ReWork_Method", "POST"},
                {"ReWork_Param", New NameValueCollection From {{"memo", "<a&b>"}, {"acmNo", "53001"}}},
                {"ReWork_Session", New SortedList From {{"_KeepSubSession_", True}, {"login_UserSysNo", 5385}, {"default_UserSysNo", actingNo}}}}
        Dim replayed As Boolean
        ' 5387 is no agent of 5385: nothing is replayed and the pending work is dropped.
        Dim ctx As HttpContext = OnPage(Sub() replayed = sysMenuBZ.ReWork(), pending(5387))
        Assert.False(replayed)
        ' On refusal the acting user stays 5385 and ReWork_Url is cleared.
        Assert.Equal({"5385", ""}, {ctx.Session("default_UserSysNo") & "", ctx.Session("ReWork_Url") & ""})

        ctx = OnPage(Sub() replayed = sysMenuBZ.ReWork(), pending(5386))
        ' 5386 names 5385 as its agent, so the replay goes ahead and 5386 becomes the acting user.
        Assert.True(replayed)
        Assert.Equal("5386", ctx.Session("default_UserSysNo") & "")
        ' A POST replay writes a self-submitting form instead of redirecting. Each parameter
        ' becomes an HTML-encoded hidden input, so <a&b> is written as &lt;a&amp;b&gt;, and the
        ' saved url and method set the form's action and method.
        Assert.Equal("<html><title>wait...</title><body>wait...<form method=""post"" id=""myform"" name=""myform"">" &
                     "<input type=""hidden"" name=""memo"" VALUE=""&lt;a&amp;b&gt;"" /><input type=""hidden"" name=""acmNo"" VALUE=""53001"" />" &
                     "</form><script language=""javascript"">myform.action=""/Act/Edit.aspx?id=1"";myform.method=""POST"";myform.submit();</script></body></html>",
                     WebContext.Output.ToString())
    End Sub
End Class
