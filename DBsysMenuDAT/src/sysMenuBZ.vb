' Manages web sign-in state for an ASP.NET site through session and application variables. Login
' checks credentials through sysMenuDT.GetLoginDT and applies an application-wide level limit. It
' then fills "login_" session keys through SetLoginInfo, copies them to "default_" keys through
' SetDefaultInfo, and counts sign-ins in application state; Logout lowers that count, clears the
' session and redirects. CheckLogin, CheckMenuID and RequestList guard pages and build the
' per-menu parameter collection cached in Session("Work_MenuParam"). RegWork, KeepSession,
' ReKeepSession and ReWork store a request's URL, parameters and session snapshot so GoDefault can
' replay them after the next sign-in. Nearly every method reads HttpContext.Current, so each needs
' a live request with session state.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.StrFun
Imports System.Web

''' <summary>
''' "login_" session keys describe the user who signed in and "default_" keys describe the identity
''' most checks act on. Login makes both sets equal, and ReKeepSession lets a restored
''' default_UserSysNo differ from login_UserSysNo only when GetAgentDT returns rows for that pair.
''' </summary>
Public Class sysMenuBZ

    ''' <summary>
    '''   登入
    ''' </summary>
    ''' <param name="User">登入者編號(可以0 +ID [數字都須大於等於5，非5個可用0取5個組成])</param>
    ''' <param name="Pwd">密碼</param>
    ''' <param name="CheckPwdFlag">密碼檢查方式</param>
    ''' <param name="CheckIDKind">登入者編號檢查方式</param>
    ''' <param name="UseDefSetFlag">是否使用參數設定(app.config)判斷檢查條件</param>
    ''' <param name="GoDefFlag">登入成功後，是否進入首頁</param>
    ''' <returns>使用者編號:成功 -1:失敗 -2:無權限登入維護單位</returns>
    ''' <history>
    '''  2005/07/19
    ''' </history>
    Public Shared Function Login(ByVal [User] As String, Optional ByVal [Pwd] As String = Nothing, _
                                 Optional ByVal [CheckPwdFlag] As sysMenuDT.ChkPwdType = sysMenuDT.ChkPwdType.DoCheck, _
                                 Optional ByVal [CheckIDKind] As sysMenuDT.ChkIDType = sysMenuDT.ChkIDType.ChkAlias, _
                                 Optional ByVal [UseDefSetFlag] As Boolean = False, _
                                 Optional ByVal [GoDefFlag] As Boolean = True, Optional ByRef retRow As DataRow = Nothing, _
                                 Optional ByRef [Call_LoginFun] As LoginFun = Nothing) As Integer
        ' The two empty positional arguments take GetLoginDT's own defaults. UseDefSetFlag is
        ' passed through so GetLoginDT can apply configured check modes itself.
        Dim MyTable As DataTable = sysMenuDT.GetLoginDT(User, Pwd, CheckPwdFlag, CheckIDKind, , , UseDefSetFlag)
        ' Exactly one matching row counts as success; no row and several rows both fall into the
        ' failure branch, which is why the Then part is empty.
        If Not MyTable Is Nothing AndAlso MyTable.Rows.Count = 1 Then
        Else
            sysMenuDT.WriteWorkLog("Login", "失敗", 45, , User)
            ' ClearLogin without AllFlag removes only the two user-number keys. A failed attempt
            ' therefore signs out any earlier user but keeps the rest of the session, including
            ' stored ReWork data.
            sysMenuBZ.ClearLogin()
            Return -1
        End If
        Dim OpenLevel, UserSysNo As Integer
        ' A missing or null usrLevel column leaves OpenLevel at 9, so such users are judged by the
        ' level limit as level 9.
        OpenLevel = 9 : If MyTable.Columns.Contains("usrLevel") AndAlso Not IsDBNull(MyTable.Rows(0)("usrLevel")) Then OpenLevel = atoi(MyTable.Rows(0)("usrLevel"))
        '限制開放等級
        If atoi(HttpContext.Current.Application("login_OpenLevel")) > 0 Then
            ' The user passes only when 1 <= OpenLevel <= the limit. With a limit of 3, a level 2
            ' user passes, while level 5 or level 0 gets -2. This return leaves the session as it
            ' was.
            If Not (OpenLevel > 0 AndAlso Not OpenLevel > HttpContext.Current.Application("login_OpenLevel")) Then
                sysMenuDT.WriteWorkLog("Login", "限制", 55, , User)
                Return -2
            End If
        End If
        ' PK_usrNo becomes both the session user number and the function's return value.
        UserSysNo = atoi(MyTable.Rows(0)("PK_usrNo"))
        HttpContext.Current.Session("login_Alias") = User
        HttpContext.Current.Session("login_Pwd") = Pwd
        HttpContext.Current.Session("login_UserSysNo") = UserSysNo
        HttpContext.Current.Session("login_Level") = OpenLevel
        ' SetLoginInfo fills the remaining login_ keys, and DefYearFlag defaults to True, so
        ' default_Year and default_Month come from this row too.
        SetLoginInfo(MyTable.Rows(0))
        ' The log call comes after SetLoginInfo so that Session("login_UserName") is already
        ' filled when it is passed in.
        sysMenuDT.WriteWorkLog("Login", "成功", 35, sysMenuDT.SetWorkTime(True, UserSysNo, HttpContext.Current.Request("REMOTE_ADDR")), User, , , , , _
                     HttpContext.Current.Session("login_UserName"))
        ' The lock makes the read, increment and write of WebLoginCnt one step, so concurrent
        ' sign-ins do not lose counts. Val of the value concatenated with "" gives 0 before the
        ' first sign-in.
        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application("WebLoginCnt") = Val(HttpContext.Current.Application("WebLoginCnt") & "") + 1
        HttpContext.Current.Application("WebLoginDate") = Now()
        HttpContext.Current.Application("WebLoginIP") = HttpContext.Current.Request("REMOTE_ADDR")
        HttpContext.Current.Application("WebLoginUser") = HttpContext.Current.Session("login_UserName") & ""
        HttpContext.Current.Application.UnLock()
        ' With no row, SetDefaultInfo copies every login_ key to its default_ key. This makes
        ' default_UserSysNo positive, which is what CheckLogin and Logout test.
        SetDefaultInfo()
        ' The path of the page that called Login is kept as the third fallback target in Logout.
        HttpContext.Current.Session("Work_LoginUrl") = HttpContext.Current.Request.Url.PathAndQuery
        'Login 成功
        retRow = MyTable.Rows(0)
        ' The callback runs after the session is filled and before GoDefault, because GoDefault
        ' ends the response.
        If Not Call_LoginFun Is Nothing Then Call_LoginFun(MyTable.Rows(0))
        ' GoDefault redirects and calls Response.End, so the Return below is reached only when
        ' GoDefFlag is False.
        If GoDefFlag Then GoDefault()
        Return UserSysNo
    End Function
    ''' <summary>登出程式</summary>
    ''' <param name="LoginUrl">登出後，要去的網址(為Nothing，則依序為Session("login_Url")、web.config-LoginUrl、Session("Work_LoginUrl")、Login.aspx)</param>
    ''' <history>
    '''  2009/08/26
    ''' </history>
    Public Shared Sub Logout(Optional ByVal LoginUrl As String = Nothing)
        ' Only a session with a positive default_UserSysNo was counted at sign-in, so only such a
        ' session is logged and subtracted here.
        If atoi(HttpContext.Current.Session("default_UserSysNo")) > 0 Then
            sysMenuDT.WriteWorkLog("Logout", , 35, sysMenuDT.SetWorkTime(False))
            HttpContext.Current.Application.Lock()
            ' The guard keeps WebLoginCnt from going below zero when the count and the sessions
            ' disagree.
            If Val(HttpContext.Current.Application("WebLoginCnt") & "") > 0 Then HttpContext.Current.Application("WebLoginCnt") = Val(HttpContext.Current.Application("WebLoginCnt") & "") - 1
            HttpContext.Current.Application.UnLock()
        End If
        ' VB's = Nothing test on a String is also true for "", so an empty setting at any step
        ' falls through to the next. Session("login_Url") must be read before ClearLogin(True)
        ' clears the session.
        If LoginUrl = Nothing Then LoginUrl = HttpContext.Current.Session("login_Url")
        If LoginUrl = Nothing Then LoginUrl = System.Configuration.ConfigurationSettings.AppSettings("LoginUrl")
        If LoginUrl = Nothing Then LoginUrl = HttpContext.Current.Session("Work_LoginUrl")
        If LoginUrl = Nothing Then LoginUrl = "Login.aspx"
        ' AllFlag=True clears the whole session, not just the user numbers.
        ClearLogin(True)
        If LoginUrl <> Nothing Then
            ' A target beginning with "@" shows its remaining text as an alert instead of
            ' redirecting; "@Bye" gives alert("Bye"). A lone "@" writes nothing. Backslashes are
            ' escaped first so the escapes added after them are not doubled.
            If LoginUrl.StartsWith("@") Then
                If LoginUrl.Length > 1 Then
                    HttpContext.Current.Response.Write("<script>self.alert(""" & Mid(LoginUrl, 2).Replace("\", "\\").Replace(vbCrLf, "\n").Replace("""", "\""").Replace("'", "\'") & """)</script>")
                End If
            Else
                ' When HaveReWork sees a stored ReWork_Url, ReChk=1 is appended with "?" or "&" as
                ' the URL requires, and never twice. "Login.aspx" becomes "Login.aspx?ReChk=1" and
                ' "Login.aspx?a=1" becomes "Login.aspx?a=1&ReChk=1".
                If HaveReWork() Then
                    If LoginUrl.IndexOf("?") >= 0 Then
                        If LoginUrl.IndexOf("?ReChk=1") < 0 AndAlso LoginUrl.IndexOf("&ReChk=1") < 0 _
                        Then LoginUrl &= "&ReChk=1"
                    Else
                        LoginUrl &= "?ReChk=1"
                    End If
                End If
                HttpContext.Current.Response.Redirect(LoginUrl)
            End If
        End If
        ' In the alert case this ends the request; the redirect branch has already ended it inside
        ' Response.Redirect.
        HttpContext.Current.Response.End()
    End Sub
    ''' <summary>限制開放等級，預設無等級</summary>
    ''' <param name="OpenLevel">欲開放的等級(為Nothing 或 0 則為Application("login_OpenLevel")或Session("login_Level")</param>
    ''' <remarks>
    ''' 設權限 (未來仍有改變的可能) 
    ''' 1、透過SetOpenLevel()鎖定(Application層)可登入的使用者(0=all 可登入,9=僅可以登入9等級)
    ''' 2、函式自動將Level透過Session("login_Level")得到使用者等級，檢查該使用者是否可登入
    ''' </remarks>
    Public Shared Sub SetOpenLevel(Optional ByVal OpenLevel As Integer = 0)
        ' Zero or negative removes the limit entirely. Login reads the missing value through atoi
        ' as 0 and then skips the level check.
        If OpenLevel <= 0 Then HttpContext.Current.Application.Remove("login_OpenLevel") Else HttpContext.Current.Application("login_OpenLevel") = OpenLevel
    End Sub
    ''' <param name="AgentDT">代理人表</param>
    ''' <param name="UserSysNo">代理人的使用者編號</param>
    ''' <history>
    '''   2009/08/24
    ''' </history>
    Public Shared Function FindAgentIdx(ByRef AgentDT As DataTable, Optional ByVal UserSysNo As Integer = -1) As Object
        ' Returns the zero-based index of the row whose PK_usrNo matches, or -1 when there is no
        ' table, no row or no match. The value is an Integer even though the declared type is
        ' Object.
        If AgentDT Is Nothing OrElse AgentDT.Rows.Count <= 0 Then Return -1
        ' Only -1 selects default_UserSysNo. Any value that is still non-positive afterwards, such
        ' as 0 passed in, uses login_UserSysNo instead.
        If UserSysNo = -1 Then UserSysNo = atoi(HttpContext.Current.Session("default_UserSysNo"))
        If UserSysNo <= 0 Then UserSysNo = atoi(HttpContext.Current.Session("login_UserSysNo"))
        Dim I As Integer, iRow As DataRow
        For I = 0 To AgentDT.Rows.Count - 1
            iRow = AgentDT.Rows(I)
            If UserSysNo = atoi(iRow("PK_usrNo")) Then Return I
        Next
        Return -1
    End Function
    ''' <summary>變更密碼</summary>
    ''' <param name="NewPwd">欲更新密碼</param>
    ''' <param name="User">登入者id(可以0+ID)</param>
    ''' <param name="OldPwd">舊密碼</param>
    ''' <param name="CheckPwdFlag">密碼檢查方式</param>
    ''' <param name="CheckIDKind">登入者編號檢查方式</param>
    ''' <param name="UseDefSetFlag">是否使用參數設定(app.config)判斷檢查條件</param>
    ''' <returns>1:更新成功 0:更新失敗 -1:登入失敗</returns>
    ''' <history>
    '''  2005/07/19
    ''' </history>
    Public Shared Function ChangePwd(ByVal [NewPwd] As String, ByVal [User] As String, Optional ByVal [OldPwd] As String = Nothing, _
                                     Optional ByVal [CheckPwdFlag] As sysMenuDT.ChkPwdType = sysMenuDT.ChkPwdType.DoCheck, _
                                     Optional ByVal [CheckIDKind] As sysMenuDT.ChkIDType = sysMenuDT.ChkIDType.ChkAlias, _
                                     Optional ByVal [UseDefSetFlag] As Boolean = False) As Integer

        ' With UseDefSetFlag, the ChkIDType and ChkPwdType app settings override the passed check
        ' modes. GetLoginDT below then gets False, so the settings are not applied a second time.
        If UseDefSetFlag Then
            Dim Val As String
            Val = System.Configuration.ConfigurationSettings.AppSettings("ChkIDType")
            If Not Val Is Nothing Then CheckIDKind = atoi(Val)
            Val = System.Configuration.ConfigurationSettings.AppSettings("ChkPwdType")
            If Not Val Is Nothing Then CheckPwdFlag = atoi(Val)
        End If
        ' The old password is verified exactly as Login verifies a password, and exactly one
        ' matching row is required.
        Dim MyTable As DataTable = sysMenuDT.GetLoginDT(User, OldPwd, CheckPwdFlag, CheckIDKind, , , False)
        If Not MyTable Is Nothing AndAlso MyTable.Rows.Count = 1 Then
        Else
            sysMenuDT.WriteWorkLog("ChPwd", "登入失敗", 45)
            Return -1
        End If
        ' The new password is encrypted only for EncCheck. Any other mode stores it
        ' as given, with Nothing turned into an empty string.
        If [CheckPwdFlag] = sysMenuDT.ChkPwdType.EncCheck Then [NewPwd] = ToolsFun.StrFun.EncryptStr([NewPwd]) Else [NewPwd] &= ""
        ' The new value is written to the usrPwd field of the user found by the old-password
        ' check, and the Boolean result selects 1 or 0.
        If sysMenuDT.ChageUserField("usrPwd", [NewPwd], SqlDbType.VarChar, atoi(MyTable.Rows(0)("PK_usrNo"))) Then
            sysMenuDT.WriteWorkLog("ChPwd", "成功", 35)
            Return 1
        Else
            sysMenuDT.WriteWorkLog("ChPwd", "失敗", 45)
            Return 0
        End If
    End Function
    ''' <summary>取得目前登入者，在某單元選取不到權限字串</summary>
    ''' <param name="MenuID">--單元號(為空則抓Request("MenuID"))</param>
    ''' <param name="UserSysNo">--要查詢的使用者編號(為 -1 則為 Session("default_UserSysNo")，但為 0 為表示顯示所有單元權限)</param>
    ''' <param name="NullStr">--沒有權限時，要給的字元(預設為"*")</param>
    ''' <param name="PowerNo">--欲取得第幾個字元(為0表示全取)</param>
    ''' <returns>傳回權限字串("1111"形式)，order by Level 取第一個權限字串</returns>
    ''' <history>
    '''   2005/07/20(Rewrite)
    ''' </history>
    Public Shared Function GetMenuNoPowerStr(Optional ByVal [MenuID] As String = Nothing, _
                                             Optional ByVal [UserSysNo] As Integer = -1, _
                                             Optional ByVal [PowerNo] As Integer = 0, _
                                             Optional ByVal [NullStr] As String = "*") As String
        ' -1 selects default_UserSysNo, while 0 is passed through unchanged to GetMenuNoPowerDT.
        If [UserSysNo] = -1 Then [UserSysNo] = atoi(HttpContext.Current.Session("default_UserSysNo"))
        If [MenuID] Is Nothing Then [MenuID] = HttpContext.Current.Request("MenuID")
        ' Both Nothing and "" reset NullStr to "*".
        If [NullStr] = Nothing Then [NullStr] = "*"
        Dim MyTable As DataTable = Nothing
        ' Without a MenuID no query runs, and the Else branch returns the no-permission string.
        If [MenuID] <> Nothing Then MyTable = sysMenuDT.GetMenuNoPowerDT([MenuID], [UserSysNo])
        If Not MyTable Is Nothing AndAlso MyTable.Rows.Count > 0 Then
            Dim msg As String
            With MyTable.Rows(0)
                ' Nine flags are joined in a fixed order: Add, Modify, Del, Seek, Prn, Power1 to
                ' Power4. Each passes through GetDef with NullStr as its fallback argument, and
                ' only the first row of the result is used.
                msg = GetDef(.Item("grpdAdd"), [NullStr]) & GetDef(.Item("grpdModify"), [NullStr]) & GetDef(.Item("grpdDel"), [NullStr]) & GetDef(.Item("grpdSeek"), [NullStr]) & _
                      GetDef(.Item("grpdPrn"), [NullStr]) & GetDef(.Item("grpdPower1"), [NullStr]) & GetDef(.Item("grpdPower2"), [NullStr]) & GetDef(.Item("grpdPower3"), [NullStr]) & _
                      GetDef(.Item("grpdPower4"), [NullStr])
            End With
            ' PowerNo is one-based. If msg is "110100000", PowerNo 3 returns "0" and PowerNo 10
            ' exceeds the length, so it returns NullStr.
            If [PowerNo] > 0 Then
                If [PowerNo] > msg.Length Then Return [NullStr] Else Return Mid(msg, [PowerNo], 1)
            Else
                Return msg
            End If
        Else
            ' StrDup repeats the first character of NullStr, one for each of the nine flags, so "*" gives "*********".
            If [PowerNo] > 0 Then Return [NullStr] Else Return StrDup(9, [NullStr])
        End If
    End Function

    ''' <summary>
    ''' CheckLogin compares these values with &gt;=, so their order matters. ShowMsg and above act
    ''' on a missing login, ReLogin and above sign out, and ReWorkParam and above also register the
    ''' current request first.
    ''' </summary>
    Public Enum AutoExitType As Integer
        None = 0
        ShowMsg
        ReLogin
        ReWorkParam
        ReWorkSession
        ReWorkAuto
    End Enum

    ''' <summary>
    ''' The default kind is ReWorkParam, so a page that calls CheckLogin() without arguments
    ''' registers its request and signs out when nobody is signed in.
    ''' </summary>
    Public Shared Function CheckLogin(Optional ByVal [UserSysNo] As Integer = -1, Optional ByVal [AutoExitKind] As AutoExitType = AutoExitType.ReWorkParam, Optional ByVal [AutoKeepFlag] As Boolean = True) As Boolean
        If [UserSysNo] = -1 Then [UserSysNo] = atoi(HttpContext.Current.Session("default_UserSysNo"))
        ' A non-positive user number means nobody is signed in; -1 has already been resolved from
        ' the session.
        If [UserSysNo] <= 0 Then
            If [AutoExitKind] >= AutoExitType.ShowMsg Then
                If [AutoExitKind] >= AutoExitType.ReLogin Then
                    ' RegWork receives the same kind, so ReWorkSession and ReWorkAuto need a kept
                    ' session snapshot on the page to register anything.
                    If [AutoExitKind] >= AutoExitType.ReWorkParam Then RegWork([AutoExitKind])
                    Logout() '此Logout有可能到登入前的頁面
                Else
                    ' ShowMsg only alerts and then ends the response without signing out.
                    HttpContext.Current.Response.Write("<script>self.alert('您已被登出或尚未登入，請重新登入')</script>")
                End If
                HttpContext.Current.Response.End()
            End If
            ' With None the method returns False quietly and the caller decides what to do.
            Return False
        Else
            ' Under ReWorkSession each successful check snapshots the whole session into the
            ' page's state control. A later RegWork can then find it through GetKeepSession.
            If [AutoKeepFlag] AndAlso [AutoExitKind] = sysMenuBZ.AutoExitType.ReWorkSession Then KeepSession(True) '自動保留Session
            Return True
        End If
    End Function

    Public Shared Function CheckMenuID(Optional ByVal [MenuID] As String = Nothing, Optional ByVal [UserSysNo] As Integer = -1, _
                                        Optional ByVal [AutoExitKind] As AutoExitType = AutoExitType.ReLogin) As Boolean
        If [UserSysNo] = -1 Then [UserSysNo] = atoi(HttpContext.Current.Session("default_UserSysNo"))
        ' GetMenuIDRow returns Nothing when the user number is not positive, and that counts as no
        ' access here.
        Dim oRows() As DataRow = sysMenuBZ.GetMenuIDRow([MenuID], [UserSysNo])
        ' Access also fails when the current page's file name, the last URL segment, is not found
        ' in mnuUrl. A request for /app/Emp.aspx passes when mnuUrl is "~/Emp.aspx?k=1".
        If oRows Is Nothing OrElse oRows.Length <= 0 _
        OrElse (oRows(0)("mnuUrl").ToString.IndexOf(HttpContext.Current.Request.Url.Segments(UBound(HttpContext.Current.Request.Url.Segments))) < 0) _
        Then
            ' Stale menu parameters are dropped so that Request cannot return values from a
            ' previously allowed menu.
            HttpContext.Current.Session.Remove("Work_MenuParam")
            sysMenuDT.WriteWorkLog("Use", "無權", 45)
            If [AutoExitKind] >= sysMenuBZ.AutoExitType.ShowMsg Then
                ' A user number of 0 is handed to CheckLogin, which signs out or alerts by kind.
                ' Any other number gets the no-permission alert.
                If [UserSysNo] <> 0 Then
                    HttpContext.Current.Response.Write("<script>self.alert('您沒有權限進入此單元')</script>")
                Else
                    Return sysMenuBZ.CheckLogin(UserSysNo, [AutoExitKind])
                End If
                HttpContext.Current.Response.End()
            End If
            Return False
        Else
            sysMenuDT.WriteWorkLog("Use", "進入", 85)
            If [AutoExitKind] = sysMenuBZ.AutoExitType.ReWorkSession Then KeepSession(True) '自動保留Session
            ' RequestList gets the rows already fetched and UseSessionFlag False, so it neither
            ' reads the cache nor stores its result. The collection is saved here instead, and a
            ' menu with an empty mnuMode removes the key.
            If GetDef(oRows(0)("mnuMode"), "") <> "" Then HttpContext.Current.Session("Work_MenuParam") = RequestList(False, [MenuID], [UserSysNo], oRows) Else HttpContext.Current.Session.Remove("Work_MenuParam")
            Return True
        End If
    End Function
    ''' <summary>
    ''' Values from the menu parameter collection win over the actual query string and form. The
    ''' real request is consulted only when the name is missing from the collection and CurParamFlag
    ''' is set.
    ''' </summary>
    Public Shared Function Request(ByVal Name As String, Optional ByVal [CurParamFlag] As Boolean = True) As Object
        Dim Result As Object = sysMenuBZ.RequestList()(Name)
        If Result Is Nothing AndAlso [CurParamFlag] Then Return HttpContext.Current.Request(Name) Else Return Result
    End Function

    ''' <summary>類似 Login 在成功登入後要做的事</summary>
    ''' <param name="Row">以 Login 成功後取得之 Row</param>
    ''' <history>
    '''  2008/11/04
    ''' </history>
    Public Shared Sub SetLoginInfo(ByVal [Row] As DataRow, Optional ByVal [DefYearFlag] As Boolean = True)
        ' With no row, this copies the default_ keys back into the login_ keys, the reverse of
        ' SetDefaultInfo(Nothing).
        If [Row] Is Nothing Then
            HttpContext.Current.Session("login_UserSysNo") = HttpContext.Current.Session("default_UserSysNo")
            HttpContext.Current.Session("login_UserAlias") = HttpContext.Current.Session("default_UserAlias")
            HttpContext.Current.Session("login_UserName") = HttpContext.Current.Session("default_UserName")
            HttpContext.Current.Session("login_UserID") = HttpContext.Current.Session("default_UserID")
            HttpContext.Current.Session("login_UserKind") = HttpContext.Current.Session("default_UserKind")
            HttpContext.Current.Session("login_UserNo") = HttpContext.Current.Session("default_UserNo")
            HttpContext.Current.Session("login_TeamNo") = HttpContext.Current.Session("default_TeamNo")
            HttpContext.Current.Session("login_Level") = HttpContext.Current.Session("default_Level")
            HttpContext.Current.Session("login_Group") = HttpContext.Current.Session("default_Group")
        Else
            ' Each key is set only when its column exists, so a row from a narrower query leaves
            ' the other keys as they were. login_UserSysNo and login_Level are not taken from the
            ' row; Login sets them itself.
            If [Row].Table.Columns.Contains("usrAlias") Then HttpContext.Current.Session("login_UserAlias") = GetDef([Row]("usrAlias"), "")
            If [Row].Table.Columns.Contains("usrName") Then HttpContext.Current.Session("login_UserName") = GetDef([Row]("usrName"), "")
            If [Row].Table.Columns.Contains("usrUserID") Then HttpContext.Current.Session("login_UserID") = GetDef([Row]("usrUserID"), "")
            If [Row].Table.Columns.Contains("payKind") Then HttpContext.Current.Session("login_UserKind") = GetDef([Row]("payKind"), "")
            If [Row].Table.Columns.Contains("payCode") Then HttpContext.Current.Session("login_UserNo") = GetDef([Row]("payCode"), "")
            If [Row].Table.Columns.Contains("usrTeamCode") Then HttpContext.Current.Session("login_TeamNo") = GetDef([Row]("usrTeamCode"), "")
            If [Row].Table.Columns.Contains("usrGroup") Then HttpContext.Current.Session("login_Group") = GetDef([Row]("usrGroup"), "")
            ' The year and month are read from the first row of the row's table and are set only
            ' when DefYearFlag is True, which is the default here.
            If [DefYearFlag] AndAlso [Row].Table.Columns.Contains("usrDefYear") Then HttpContext.Current.Session("default_Year") = GetDef([Row].Table.Rows(0)("usrDefYear"), Today.Year - 1911)
            If [DefYearFlag] AndAlso [Row].Table.Columns.Contains("usrDefMonth") Then HttpContext.Current.Session("default_Month") = GetDef([Row].Table.Rows(0)("usrDefMonth"), Today.Month)
            '若要取其他辨識方式，則自行新增寫程式於此
        End If
    End Sub
    ''' <summary>類似 Login 成功後要儲存的資料</summary>
    ''' <param name="Row">以 Login 成功後取得之 Row</param>
    ''' <history>
    '''  2008/11/04
    ''' </history>
    Public Shared Sub SetDefaultInfo(Optional ByVal [Row] As DataRow = Nothing, Optional ByVal [DefYearFlag] As Boolean = False)
        ' Login calls this with no row, which makes default_ match login_ key by key.
        If [Row] Is Nothing Then
            HttpContext.Current.Session("default_UserSysNo") = HttpContext.Current.Session("login_UserSysNo")
            HttpContext.Current.Session("default_UserAlias") = HttpContext.Current.Session("login_UserAlias")
            HttpContext.Current.Session("default_UserName") = HttpContext.Current.Session("login_UserName")
            HttpContext.Current.Session("default_UserID") = HttpContext.Current.Session("login_UserID")
            HttpContext.Current.Session("default_UserKind") = HttpContext.Current.Session("login_UserKind")
            HttpContext.Current.Session("default_UserNo") = HttpContext.Current.Session("login_UserNo")
            HttpContext.Current.Session("default_TeamNo") = HttpContext.Current.Session("login_TeamNo")
            HttpContext.Current.Session("default_Level") = HttpContext.Current.Session("login_Level")
            HttpContext.Current.Session("default_Group") = HttpContext.Current.Session("login_Group")
        Else
            ' Unlike SetLoginInfo, a row here also sets the user number and level, both converted
            ' through atoi.
            If [Row].Table.Columns.Contains("PK_usrNo") Then HttpContext.Current.Session("default_UserSysNo") = atoi([Row]("PK_usrNo"))
            If [Row].Table.Columns.Contains("usrAlias") Then HttpContext.Current.Session("default_UserAlias") = GetDef([Row]("usrAlias"), "")
            If [Row].Table.Columns.Contains("usrName") Then HttpContext.Current.Session("default_UserName") = GetDef([Row]("usrName"), "")
            If [Row].Table.Columns.Contains("usrUserID") Then HttpContext.Current.Session("default_UserID") = GetDef([Row]("usrUserID"), "")
            If [Row].Table.Columns.Contains("payKind") Then HttpContext.Current.Session("default_UserKind") = GetDef([Row]("payKind"), "")
            If [Row].Table.Columns.Contains("payCode") Then HttpContext.Current.Session("default_UserNo") = GetDef([Row]("payCode"), "")
            If [Row].Table.Columns.Contains("usrTeamCode") Then HttpContext.Current.Session("default_TeamNo") = GetDef([Row]("usrTeamCode"), "")
            If [Row].Table.Columns.Contains("usrLevel") Then HttpContext.Current.Session("default_Level") = atoi([Row]("usrLevel"))
            If [Row].Table.Columns.Contains("usrGroup") Then HttpContext.Current.Session("default_Group") = GetDef([Row]("usrGroup"), "")
            ' DefYearFlag defaults to False in this method, so the year and month change only when
            ' asked.
            If [DefYearFlag] AndAlso [Row].Table.Columns.Contains("usrDefYear") Then HttpContext.Current.Session("default_Year") = GetDef([Row].Table.Rows(0)("usrDefYear"), Today.Year - 1911)
            If [DefYearFlag] AndAlso [Row].Table.Columns.Contains("usrDefMonth") Then HttpContext.Current.Session("default_Month") = GetDef([Row].Table.Rows(0)("usrDefMonth"), Today.Month)
            '若要取其他辨識方式，則自行新增寫程式於此
        End If
    End Sub
    ''' <summary>導至預設頁面</summary>
    ''' <param name="DefaultUrl">導至哪頁面(為 Nothing 則為 web.config-DefaultUrl，再為 ~/Default.aspx)</param>
    ''' <returns>只有當輸出 HTML 或 View 時，才使用，其他皆使用 Response.End()</returns>
    ''' <history>
    '''  2008/04/14
    ''' </history>
    Public Shared Function GoDefault(Optional ByVal [DefaultUrl] As String = Nothing) As Object
        ' If a request was registered and its snapshot matches the new login, ReWork replays it
        ' and ends the response, so the default page is never reached.
        ReWork() '可能有 Regwork 
        If [DefaultUrl] Is Nothing Then
            [DefaultUrl] = System.Configuration.ConfigurationSettings.AppSettings("DefaultUrl")
            ' The configured DefaultUrl is used, and "~/Default.aspx" only when that setting is
            ' missing or empty.
            If [DefaultUrl] = Nothing Then [DefaultUrl] = "~/Default.aspx"
        End If
        HttpContext.Current.Response.Redirect([DefaultUrl])
        HttpContext.Current.Response.End()
    End Function
    ''' <summary> 依 MenuID 及 User 取出 单元权限记录 </summary>
    ''' <param name="MenuID">欲查询的权限单元编号(为 Nothing 则为 Request.QueryString("MenuID"))</param>
    ''' <param name="UserSysNo">欲查询的使用者(为 -1 则为 default)</param>
    ''' <returns>回传单元权限记录</returns>
    ''' <history>
    '''  2005/09/13 
    ''' </history>
    Public Shared Function GetMenuIDRow(Optional ByVal [MenuID] As String = Nothing, Optional ByVal [UserSysNo] As Integer = -1) As DataRow()
        If [UserSysNo] = -1 Then [UserSysNo] = atoi(HttpContext.Current.Session("default_UserSysNo"))
        Dim MyTable As DataTable = Nothing
        ' No menu table is fetched for a non-positive user, so the method returns Nothing for
        ' them.
        If [UserSysNo] > 0 Then MyTable = sysMenuDT.GetMenuDT([UserSysNo], -1, Nothing, False, False, -100)
        If Not MyTable Is Nothing Then
            If [MenuID] Is Nothing Then [MenuID] = HttpContext.Current.Request("MenuID")
            ' Quotes are doubled for the DataTable filter expression, so MenuID "A'1" becomes
            ' PK_MnuNo='A''1'. The result can be an empty array when the user has no such menu.
            Return MyTable.Select("PK_MnuNo='" & ([MenuID] & "").Replace("'", "''") & "'")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>取得傳進來的參數值</summary>
    ''' <param name="UseSessionFlag">是否要取用之前的參數 ( True:只表示是否用 Session("Work_MenuParam") 轉換）</param>
    ''' <param name="MenuID">欲查詢的權限單元編號(為Nothing則為Request.QueryString("MenuID"))</param>
    ''' <param name="UserSysNo">欲查詢的使用者(默認為Session("default_UserSysNo"))</param>
    ''' <returns>回傳 Request.QueryString 的參數集[目前參數+after預設參數(mnuMode為空時)]</returns>
    ''' <history>
    '''  2005/09/23(Rewrite)
    ''' </history>
    Public Shared Function RequestList(Optional ByVal [UseSessionFlag] As Boolean = True, Optional ByVal [MenuID] As String = Nothing, _
                                       Optional ByVal [UserSysNo] As Integer = -1, Optional ByVal [MenuRows] As DataRow() = Nothing) _
                                       As System.Collections.Specialized.NameValueCollection
        ' The function name serves as the result variable. With UseSessionFlag, the collection
        ' cached in Session("Work_MenuParam") is returned as is, unless rows are passed in.
        If [UseSessionFlag] Then RequestList = HttpContext.Current.Session("Work_MenuParam")
        If RequestList Is Nothing OrElse Not [MenuRows] Is Nothing Then
            ' Here any non-positive number, not only -1, falls back to default_UserSysNo.
            If [UserSysNo] <= 0 Then [UserSysNo] = atoi(HttpContext.Current.Session("default_UserSysNo"))
            Dim drows() As DataRow = [MenuRows]
            If [MenuRows] Is Nothing Then drows = sysMenuBZ.GetMenuIDRow([MenuID], [UserSysNo])
            ' Only a menu with a non-empty mnuMode gets parameters. Otherwise the session is
            ' untouched and an empty collection comes back from the last line.
            If Not drows Is Nothing AndAlso drows.Length > 0 AndAlso GetDef(drows(0)("mnuMode"), "") <> "" Then
                RequestList = New System.Collections.Specialized.NameValueCollection
                Dim ForI As Integer
                Dim Strs() As String, Pair() As String
                ' mnuMode holds name=value pieces joined by "&", and each piece is split by
                ' StrSplitTwo on "=". NameValueCollection.Add appends, so a repeated name yields
                ' comma-joined values.
                Strs = (drows(0).Item("mnuMode") & "").Split("&")
                For ForI = 0 To Strs.Length - 1
                    Pair = StrSplitTwo(Strs(ForI), "=", CompareMethod.Text)
                    RequestList.Add(Pair(0), Pair(1))
                Next
                If [MenuID] Is Nothing Then [MenuID] = HttpContext.Current.Request("MenuID")

                Try
                    Dim MyTable As DataTable
                    ' TOP 1 with this ORDER BY picks the user's group that has rows for this menu
                    ' with the lowest grpLevel, treating a null level as 99. Ties are broken by
                    ' group number.
                    MyTable = MsDbFun.GetDbTable("SELECT TOP 1 N.*,D.* FROM sysGroupName N Join sysUserPower U ON N.PK_grpNo=U.PK_grpNo Join sysGroupData D ON N.PK_grpNo=D.PK_grpNo where U.PK_usrNo=" & [UserSysNo] & _
                                                 " AND D.PK_mnuNo='" & ([MenuID] & "").Replace("'", "''") & "' ORDER BY ISNULL(grpLevel,99),N.PK_grpNo", Nothing, , , -1)
                    '優先順序，1.群組單元資料 / 2.否則抓群組資料
                    Dim MyRow As DataRow
                    ' When no group row exists this line throws, and the Catch discards the
                    ' exception, leaving only the mnuMode pairs in the collection.
                    MyRow = MyTable.Rows(0)
                    ' For each flag, the menu-specific grpd column wins over the group-wide grp
                    ' column. When both are null the "_" key is left out. No delete flag is added
                    ' here, unlike GetMenuNoPowerStr.
                    If Not IsDBNull(MyRow.Item("grpdAdd")) Then
                        RequestList.Add("_Add", CStr(MyRow.Item("grpdAdd")))
                    ElseIf Not IsDBNull(MyRow.Item("grpAdd")) Then
                        RequestList.Add("_Add", CStr(MyRow.Item("grpAdd")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdModify")) Then
                        RequestList.Add("_Modify", CStr(MyRow.Item("grpdModify")))
                    ElseIf Not IsDBNull(MyRow.Item("grpModify")) Then
                        RequestList.Add("_Modify", CStr(MyRow.Item("grpModify")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdSeek")) Then
                        RequestList.Add("_Seek", CStr(MyRow.Item("grpdSeek")))
                    ElseIf Not IsDBNull(MyRow.Item("grpSeek")) Then
                        RequestList.Add("_Seek", CStr(MyRow.Item("grpSeek")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdPrn")) Then
                        RequestList.Add("_Prn", CStr(MyRow.Item("grpdPrn")))
                    ElseIf Not IsDBNull(MyRow.Item("grpPrn")) Then
                        RequestList.Add("_Prn", CStr(MyRow.Item("grpPrn")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdPower1")) Then
                        RequestList.Add("_Power1", CStr(MyRow.Item("grpdPower1")))
                    ElseIf Not IsDBNull(MyRow.Item("grpPower1")) Then
                        RequestList.Add("_Power1", CStr(MyRow.Item("grpPower1")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdPower2")) Then
                        RequestList.Add("_Power2", CStr(MyRow.Item("grpdPower2")))
                    ElseIf Not IsDBNull(MyRow.Item("grpPower2")) Then
                        RequestList.Add("_Power2", CStr(MyRow.Item("grpPower2")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdPower3")) Then
                        RequestList.Add("_Power3", CStr(MyRow.Item("grpdPower3")))
                    ElseIf Not IsDBNull(MyRow.Item("grpPower3")) Then
                        RequestList.Add("_Power3", CStr(MyRow.Item("grpPower3")))
                    End If
                    If Not IsDBNull(MyRow.Item("grpdPower4")) Then
                        RequestList.Add("_Power4", CStr(MyRow.Item("grpdPower4")))
                    ElseIf Not IsDBNull(MyRow.Item("grpPower4")) Then
                        RequestList.Add("_Power4", CStr(MyRow.Item("grpPower4")))
                    End If

                    ' Remove before Add replaces values instead of appending them. The order is
                    ' mnuMode first, then grpMode, then grpdMode, so with Type=A, Type=B and
                    ' Type=C in those three the final Type is C.
                    If GetDef(MyRow("grpMode"), "") <> "" Then
                        Strs = MyRow("grpMode").Split("&")
                        For ForI = 0 To Strs.Length - 1
                            Pair = StrSplitTwo(Strs(ForI), "=", CompareMethod.Text)
                            RequestList.Remove(Pair(0))
                            RequestList.Add(Pair(0), Pair(1))
                        Next
                    End If
                    If GetDef(MyRow("grpdMode"), "") <> "" Then
                        Strs = MyRow("grpdMode").Split("&")
                        For ForI = 0 To Strs.Length - 1
                            Pair = StrSplitTwo(Strs(ForI), "=", CompareMethod.Text)
                            RequestList.Remove(Pair(0))
                            RequestList.Add(Pair(0), Pair(1))
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' The built collection is cached only when the caller asked to use the session.
                If [UseSessionFlag] Then HttpContext.Current.Session("Work_MenuParam") = RequestList
            End If
        End If
        ' Callers such as Request index the result directly, so it is never returned as Nothing.
        If RequestList Is Nothing Then RequestList = New System.Collections.Specialized.NameValueCollection
    End Function
    ''' <summary>保留變數到Session("_KeepSession_")</summary>
    ''' <param name="KeepAllFlag">保留全部變數</param>
    ''' <returns>回傳是否自動建立儲存Session</returns>
    ''' <history>
    '''  2009/10/22
    ''' </history>
    Public Shared Function KeepSession(Optional ByVal [KeepAllFlag] As Boolean = True) As Boolean
        Const KeepSessName As String = "_Session_"
        KeepSession = False
        ' The state control is searched for and added under the page's second top-level control,
        ' Controls(1). The result is True only when the control had to be created.
        Dim SessKeep As WebStateFun.StateCtrl = DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls(1).FindControl(KeepSessName)
        If SessKeep Is Nothing Then
            SessKeep = New WebStateFun.StateCtrl(KeepSessName)
            DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls(1).Controls.Add(SessKeep)
            KeepSession = True
        End If
        ' A full snapshot copies every session item. A partial one keeps the marker
        ' "_KeepSubSession_", both user numbers and, when a ReWork is pending, its four keys. The
        ' marker later stops ReKeepSession from clearing the session.
        Dim MySession As New System.Collections.SortedList()
        If [KeepAllFlag] Then
            Dim I As Integer
            For I = 0 To HttpContext.Current.Session.Count - 1
                MySession.Add(HttpContext.Current.Session.Keys(I), HttpContext.Current.Session(HttpContext.Current.Session.Keys(I)))
            Next
        Else
            MySession.Add("_KeepSubSession_", True)
            MySession.Add("login_UserSysNo", HttpContext.Current.Session("login_UserSysNo"))
            MySession.Add("default_UserSysNo", HttpContext.Current.Session("default_UserSysNo"))
            If HaveReWork() Then
                MySession.Add("ReWork_Session", HttpContext.Current.Session("ReWork_Session"))
                MySession.Add("ReWork_Param", HttpContext.Current.Session("ReWork_Param"))
                MySession.Add("ReWork_Method", HttpContext.Current.Session("ReWork_Method"))
                MySession.Add("ReWork_Url", HttpContext.Current.Session("ReWork_Url"))
            End If
        End If
        ' The snapshot is stored in the control's List under the same name that GetKeepSession
        ' reads back.
        SessKeep.List(KeepSessName) = MySession
    End Function
    ''' <summary>註冊回頭換路的空間，再下一行表示保留的變數</summary>
    ''' <param name="AutoExitKind">自動換路行為(ReExit)</param>
    ''' <param name="NotKeepParam">不重走的參數</param>
    ''' <returns>False表示只可能用Logout的AutoExitKind-> ReExit或ReLogin or ReWork or ReWorkSession or ReWorkAuto</returns>
    ''' <remarks>
    '''  1. 登出係由ReWork要重找登入看能否回頭換路
    '''  2. KeepSession &amp; RegWork 是選一組就好，作用方式不同
    ''' </remarks>
    ''' <history>
    '''  2009/09/04
    ''' </history>
    Public Shared Function RegWork(Optional ByVal [AutoExitKind] As AutoExitType = AutoExitType.ReWorkParam, Optional ByVal [NotKeepParam] As String = Nothing) As Boolean
        ' The snapshot comes from the page's state control, which KeepSession filled on an earlier
        ' check.
        Dim KeepSess As System.Collections.SortedList = sysMenuBZ.GetKeepSession()
        If KeepSess Is Nothing Then
            ' ReWorkSession and ReWorkAuto need a snapshot. Without one, every ReWork key is
            ' cleared and nothing is registered. Other kinds continue but drop any stale
            ' ReWork_Session.
            If [AutoExitKind] = sysMenuBZ.AutoExitType.ReWorkSession OrElse [AutoExitKind] = sysMenuBZ.AutoExitType.ReWorkAuto Then '無Keep Session時，且必須有的情況下
                sysMenuBZ.ClearRegWork()
                Return False
            End If
            HttpContext.Current.Session.Remove("ReWork_Session")
        Else
            HttpContext.Current.Session("ReWork_Session") = KeepSess
        End If
        Dim ReParam As New System.Collections.Specialized.NameValueCollection
        ' Query string values are added before form values, and a name present in both ends up
        ' with both values.
        ReParam.Add(HttpContext.Current.Request.QueryString)
        ReParam.Add(HttpContext.Current.Request.Form)
        ' Only the single named parameter is excluded, with all its values.
        If Not [NotKeepParam] Is Nothing Then ReParam.Remove([NotKeepParam])

        ' ReWork_Url is written last, and its presence is what HaveReWork and ReWork test.
        HttpContext.Current.Session("ReWork_Param") = ReParam
        HttpContext.Current.Session("ReWork_Method") = HttpContext.Current.Request.HttpMethod
        HttpContext.Current.Session("ReWork_Url") = HttpContext.Current.Request.Url.PathAndQuery
        Return True
    End Function
    ''' <summary>取回之前保留的Session的欄位</summary>
    ''' <returns>回傳保留的Session的欄位</returns>
    ''' <history>
    '''  2009/09/06
    ''' </history>
    Public Shared Function GetKeepSession() As System.Collections.SortedList
        ' With at most one top-level control on the page, the result stays Nothing.
        If DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls.Count > 1 Then
            Const KeepSessName As String = "_Session_"
            Dim SessKeep As WebStateFun.StateCtrl = DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls(1).FindControl(KeepSessName)
            If SessKeep Is Nothing Then
                SessKeep = New WebStateFun.StateCtrl(KeepSessName)
                DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls(1).Controls.Add(SessKeep)
                ' The control is looked up again after being added, so the one actually in the
                ' tree is read.
                SessKeep = DirectCast(HttpContext.Current.Handler, System.Web.UI.Page).Controls(1).FindControl(KeepSessName)
            End If
            If Not SessKeep Is Nothing Then GetKeepSession = SessKeep.List(KeepSessName)
        End If
    End Function
    ''' <summary>檢查是否需要Rework</summary>
    ''' <history>
    '''  2009/12/10
    ''' </history>
    Public Shared Function HaveReWork() As Boolean
        If HttpContext.Current.Session("ReWork_Url") Is Nothing Then Return False Else Return True
    End Function
    ''' <summary>回頭換路，若無登入，則回頭去 '登入網頁'，有登入，則回頭去 'Work', '要請換路註冊空間'</summary>
    ''' <returns></returns>
    ''' <history>
    '''  2009/09/06
    ''' </history>
    Public Shared Function ReWork() As Boolean
        ' ReParam and ReMethod are read into locals before ReKeepSession runs, because a full
        ' restore clears the session.
        If Not HttpContext.Current.Session("ReWork_Url") Is Nothing Then
            Dim ReUrl As String = HttpContext.Current.Session("ReWork_Url")
            Dim ReParam As System.Collections.Specialized.NameValueCollection = HttpContext.Current.Session("ReWork_Param")
            Dim ReMethod As String = HttpContext.Current.Session("ReWork_Method")
            ' On success, stored parameters are replayed through an auto-submitting form using the
            ' original method. With no parameters, the request becomes a plain redirect to the
            ' stored path.
            If ReKeepSession() Then '回復表示正常登入，可以要求以前登入者 Refrom
                Dim HtmlStr As String
                If Not ReParam Is Nothing AndAlso ReParam.Count > 0 Then HtmlStr = GetHtmlFormStr(ReParam, ReUrl, ReMethod)
                ' The ReWork keys are cleared after the restore, because a partial snapshot can
                ' write them back. This keeps the replay from repeating on the next GoDefault.
                ClearRegWork()
                If HtmlStr = Nothing Then HttpContext.Current.Response.Redirect(ReUrl) Else HttpContext.Current.Response.Clear() : HttpContext.Current.Response.Write(HtmlStr)
                HttpContext.Current.Response.End()
                Return True
            End If
            ' A snapshot that does not match the current login discards the registration, and
            ' False lets GoDefault go on to the default page.
            ClearRegWork()
        End If
        Return False
    End Function
    ''' <summary>回復Session的欄位(必須要有Regwork 方法)</summary>
    ''' <returns>回傳是否回頭成功(Session表示是否登入成功)</returns>
    ''' <remarks>
    '''  本函式可傳入BeginUrl、NextUrl等不重導向回首頁的proc
    '''  1. 同時表示可登入後接續導向其他flow(可以不要用Request("Next..."),因 Cookie 問題) 
    '''  2. 本函式另可用於登入問題(讀取數據庫)
    ''' </remarks>
    ''' <history>
    '''  2008/07/22
    ''' </history>
    Public Shared Function ReKeepSession(Optional ByVal ReFormKeepFlag As Boolean = False) As Boolean
        Dim KeepSess As System.Collections.SortedList
        ' ReFormKeepFlag reads the snapshot from the page's state control. Otherwise the snapshot
        ' saved by RegWork in the session is used.
        If ReFormKeepFlag Then
            KeepSess = sysMenuBZ.GetKeepSession()
        Else
            KeepSess = HttpContext.Current.Session("ReWork_Session")
        End If
        If Not KeepSess Is Nothing Then
            ' Restoring is allowed only for the same signed-in user number; any other user gets
            ' False and the session is left alone.
            If KeepSess("login_UserSysNo") = HttpContext.Current.Session("login_UserSysNo") Then
                ' A saved default_ user that differs from the current one must be returned by
                ' GetAgentDT for the current login; an empty result returns False.
                If KeepSess("default_UserSysNo") IsNot Nothing AndAlso HttpContext.Current.Session("default_UserSysNo") <> KeepSess("default_UserSysNo") Then
                    Dim Ad As DataTable = sysMenuDT.GetAgentDT(HttpContext.Current.Session("login_UserSysNo"), "", KeepSess("default_UserSysNo"), sysMenuDT.ChkIDType.ChkUserID, sysMenuDT.ChkIDType.ChkUserID, , , False)
                    If Ad.Rows.Count <= 0 Then Return False '欲回復的default_user 不在登入者的代理人內
                End If
                ' A full snapshot, which has no marker, replaces the whole session. A partial
                ' snapshot is merged over the current session.
                If KeepSess("_KeepSubSession_") Is Nothing Then HttpContext.Current.Session.Clear() '清session
                Dim I As Integer
                For I = 0 To KeepSess.Count - 1
                    '先回登入者資料(若 login 就是 default，須 Homw Call 吧！一定要明確)
                    If KeepSess.GetKey(I) <> "_KeepSubSession_" Then HttpContext.Current.Session.Item(KeepSess.GetKey(I)) = KeepSess(KeepSess.GetKey(I))
                Next
                Return True
            Else
                Return False
            End If
        End If
        ' Having no snapshot to restore counts as success.
        Return True
    End Function
    ''' <summary>清除換路客戶資料</summary>
    ''' <history>
    '''  2009/09/06
    ''' </history>
    Public Shared Sub ClearRegWork()
        ' Removing all four keys makes HaveReWork and ReWork see nothing pending.
        HttpContext.Current.Session.Remove("ReWork_Session")
        HttpContext.Current.Session.Remove("ReWork_Url")
        HttpContext.Current.Session.Remove("ReWork_Param")
        HttpContext.Current.Session.Remove("ReWork_Method")
    End Sub
    ''' <summary>清除客戶登入資料</summary>
    ''' <param name="AllFlag">是所有資料(不管換路客戶資料)</param>
    ''' <history>
    '''  2009/10/29 AllFlag modify
    '''  2008/07/22
    ''' </history>
    Public Shared Sub ClearLogin(Optional ByVal [AllFlag] As Boolean = False)
        ' Removing only the two user numbers makes CheckLogin and CheckMenuID fail while other
        ' session data survives; AllFlag clears everything.
        HttpContext.Current.Session.Remove("login_UserSysNo")
        HttpContext.Current.Session.Remove("default_UserSysNo")
        If [AllFlag] Then HttpContext.Current.Session.Clear() '不能假設是 Logout 的動作，所以還是清除
    End Sub
    ''' <summary>取得會重親求該頁面的所有requests參數的HTML-Form語法</summary>
    ''' <param name="Items">－包含request.form或request.querystring的參數集(一般為 Request)</param>
    ''' <param name="Url">表單送出的網址(如 Request.RawUrl)</param>
    ''' <param name="HttpMethod">表單送出的方式(post 或 get)</param>
    ''' <returns>包含重新再以request.form或request.querystring的語法表示的文字</returns>
    ''' <history>
    '''   2006/01/10
    ''' </history>
    Public Shared Function GetHtmlFormStr(ByVal [Items] As System.Collections.Specialized.NameValueCollection, _
                                   ByVal Url As String, Optional ByVal [HttpMethod] As String = Nothing) As Object
        Dim ReStr As String
        ' The form starts as post, and the script then sets its action and method and submits it.
        ' Items {a=1} with "/x.aspx" and "GET" yields one hidden input named a plus action
        ' "/x.aspx" and method "GET".
        ReStr = "<html><title>wait...</title><body>wait...<form method=""post"" id=""myform"" name=""myform"">"
        Dim I As Integer
        If Not Items Is Nothing Then
            For I = 0 To Items.Count - 1
                ' Keys and values are HTML-encoded for the attribute context. A key with several
                ' values is posted as its comma-joined string.
                ReStr = ReStr & "<input type=""hidden"" name=""" & HttpUtility.HtmlEncode(Items.GetKey(I)) & """ VALUE=""" & HttpUtility.HtmlEncode(Items(Items.GetKey(I))) & """ />"
            Next
        End If
        ReStr &= "</form><script language=""javascript"">"
        ' The URL and method sit inside a JavaScript string literal, so they use JsStringEncode
        ' rather than HTML encoding.
        If [Url] <> Nothing Then ReStr &= "myform.action=""" & JsStringEncode([Url]) & """;"
        If [HttpMethod] <> Nothing Then ReStr &= "myform.method=""" & JsStringEncode([HttpMethod]) & """;"
        ReStr &= "myform.submit();</script></body></html>"
        Return ReStr
    End Function

    Private Shared Function JsStringEncode(ByVal Value As String) As String
        ' Backslashes are escaped first so the escapes added later are not doubled. "<" and ">"
        ' become \x3C and \x3E so that a value containing </script> cannot end the script block.
        ' U+2028 and U+2029 are escaped because JavaScript treats them as line breaks inside
        ' string literals.
        Return Value.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n") _
                    .Replace("<", "\x3C").Replace(">", "\x3E").Replace(ChrW(&H2028), "\u2028").Replace(ChrW(&H2029), "\u2029")
    End Function

    ''' <summary>
    ''' Signature of the callback Login runs with the matched user row after the session has been
    ''' filled.
    ''' </summary>
    Public Delegate Sub LoginFun(ByVal Row As DataRow)

End Class
