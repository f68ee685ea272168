Option Strict Off

Imports System.Web
Imports ToolsFun

''' <summary>
''' Shared data-access helpers over sysBaseUser, sysMenuBase, sysGroupData, sysGroupName,
''' sysUserPower and logWhoRec. Each one builds SQL text, collects its values in a
''' DbClass.ParameterCollection and runs it through MsDbFun. When a caller passes -1 or Nothing,
''' most of them fall back to values read from the current HttpContext session, so they need a live
''' web request in that case.
''' </summary>
Public Class sysMenuDT

#Region " Enum Define "

    ''' <summary>判斷UserID的方式</summary>
    Public Enum ChkIDType
        ''' <summary>
        ''' With ChkDef the first character of the user string decides the kind: '#' gives ChkID,
        ''' '@' gives ChkUserID, '$' gives ChkUserNo, and anything else gives ChkAlias. The prefix
        ''' character is then removed before the query is built.
        ''' </summary>
        ChkDef = 0 '預設方式
        ChkAlias = 1 '使用別名(usrAlias)判斷
        ChkID = 2 '使用帳號(usrUserID)判斷
        ''' <summary>
        ''' In the queries this kind does not use usrAlias. It compares PK_usrNo with Val of the
        ''' user string, which is sent as a SmallInt parameter.
        ''' </summary>
        ChkUserID = 3 '以別名+前置'@'判斷
        ''' <summary>
        ''' In the queries this kind matches payCode. If the string has the form "kind:code", it
        ''' also requires ISNULL(payKind,0) to equal the part before the colon.
        ''' </summary>
        ChkUserNo = 4 '以帳號+前置'$'判斷
    End Enum

    ''' <summary>判斷Password的方式</summary>
    Public Enum ChkPwdType
        ''' <summary>
        ''' This value is not NoCheck, so a password condition is still added, and the password is
        ''' compared as plain text, the same as DoCheck.
        ''' </summary>
        NoEncCheck = -1 '舊值
        NoCheck = 0 '不檢查密碼
        DoCheck = 1 '檢查密碼
        ''' <summary>
        ''' With this value the password is passed through StrFun.EncryptStr before it is compared
        ''' with usrPwd.
        ''' </summary>
        EncCheck = 2 'Web.config設定動態密碼
    End Enum

#End Region


#Region " 取得LoginUser "

    ''' <summary>
    ''' 取得LoginUser
    ''' </summary>
    ''' <param name="User">帳號</param>
    ''' <param name="Pwd">密碼(不需編碼)</param>
    ''' <param name="CheckPwdFlag">密碼判斷的方式</param>
    ''' <param name="CheckIDKind">帳號判斷的方式</param>
    ''' <param name="UseDefSetFlag">是否使用Web.config設定預設判斷方式</param>
    ''' <returns>DataTable</returns>
    Public Overloads Shared Function GetLoginDT(ByVal User As String, Optional ByVal Pwd As String = Nothing, Optional ByVal CheckPwdFlag As ChkPwdType = ChkPwdType.DoCheck, Optional ByVal CheckIDKind As ChkIDType = ChkIDType.ChkAlias, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Transaction As SqlClient.SqlTransaction = Nothing, Optional ByVal UseDefSetFlag As Boolean = False) As DataTable

        'Use Dim if Only Modify Below
        Dim SQL As String
        Dim Par As SqlClient.SqlParameter
        Dim ParCol As DbClass.ParameterCollection
        Dim SingleNo() As String

        ' When the flag is set, the app settings keys ChkIDType and ChkPwdType replace the
        ' arguments. A missing key leaves the argument as passed. A present key is converted with
        ' StrFun.atoi and cast, so the setting must hold the numeric enum value.
        If UseDefSetFlag Then
            Dim AppValue As String
            AppValue = System.Configuration.ConfigurationSettings.AppSettings("ChkIDType")
            If AppValue IsNot Nothing Then CheckIDKind = CType(StrFun.atoi(AppValue), ChkIDType)
            AppValue = System.Configuration.ConfigurationSettings.AppSettings("ChkPwdType")
            If AppValue IsNot Nothing Then CheckPwdFlag = CType(StrFun.atoi(AppValue), ChkPwdType)
        End If

        ' The WHERE keyword is followed by exactly one identity condition from the Select Case
        ' below, then the optional password test and the state test.
        SQL = "SELECT * FROM sysBaseUser A WHERE "
        '----------------------------------------------------------------------------------

        ParCol = New DbClass.ParameterCollection

        'Use sysBaseUser Column
        If User Is Nothing Then User = ""

        ' The prefix is resolved only here, so an explicit kind keeps the string whole. For
        ' example, "#jdoe" becomes ChkID with "jdoe", "@12" becomes ChkUserID with "12", and
        ' "jdoe" stays an alias. An empty user gives "" from Left and falls to ChkAlias.
        If CheckIDKind = ChkIDType.ChkDef Then
            Dim FirstStr As String : FirstStr = Left(User, 1)
            If FirstStr = "#" Then	'#->usrUserID
                CheckIDKind = ChkIDType.ChkID
                User = Mid(User, 2)
            ElseIf FirstStr = "@" Then	'@->(xxF)usrFunName
                CheckIDKind = ChkIDType.ChkUserID
                User = Mid(User, 2)
            ElseIf FirstStr = "$" Then	'$->(S2301)SxPoNo & usrFunNo
                CheckIDKind = ChkIDType.ChkUserNo
                User = Mid(User, 2)
            Else
                CheckIDKind = ChkIDType.ChkAlias
            End If
        End If

        Select Case CheckIDKind
            Case ChkIDType.ChkID '帳號(usrUserID)
                SQL &= "usrUserID=@UserID"
                Par = New SqlClient.SqlParameter("@UserID", SqlDbType.VarChar)
                Par.Value = User
                ParCol.Add(Par)

            Case ChkIDType.ChkUserNo '以帳號+前置'$'判斷
                ' The test is "> 0", not ">= 0", so a colon in the first position is ignored. For
                ' example, ":A1" is matched whole as a payCode, while "3:A1" gives payKind 3 and
                ' payCode "A1". ISNULL makes rows with a NULL payKind match kind 0.
                If User.IndexOf(":") > 0 Then
                    SQL &= "ISNULL(payKind,0)=@payKind AND "
                    Par = New SqlClient.SqlParameter("@payKind", SqlDbType.SmallInt)
                    SingleNo = StrFun.StrSplitTwo(User, ":", CompareMethod.Text)
                    Par.Value = StrFun.atoi(SingleNo(0))
                    ParCol.Add(Par)
                    User = SingleNo(1)
                End If
                SQL &= "payCode=@UserCode"
                Par = New SqlClient.SqlParameter("@UserCode", SqlDbType.NVarChar)
                Par.Value = User
                ParCol.Add(Par)

            Case ChkIDType.ChkUserID '以別名+前置'@'判斷
                SQL &= "PK_usrNo=@PK_usrNo"
                Par = New SqlClient.SqlParameter("@PK_usrNo", SqlDbType.SmallInt)
                ' Val reads only the leading number, so "12x" gives 12 and a non-numeric string
                ' gives 0.
                Par.Value = Val(User)
                ParCol.Add(Par)

            Case Else '別名(usrAlias)
                SQL &= "usrAlias=@UserAlias"
                Par = New SqlClient.SqlParameter("@UserAlias", SqlDbType.NVarChar)
                Par.Value = User
                ParCol.Add(Par)
        End Select

        '----------------------------------------------------------------------------------
        'Password
        If CheckPwdFlag <> ChkPwdType.NoCheck Then
            ' Every flag except NoCheck adds the password test. Pwd & "" turns a Nothing password
            ' into "", which then matches only an empty stored usrPwd.
            SQL &= " AND usrPwd=@UserPwd"
            Par = New SqlClient.SqlParameter("@UserPwd", SqlDbType.VarChar)
            If CheckPwdFlag = ChkPwdType.EncCheck Then	'編碼
                Par.Value = StrFun.EncryptStr(Pwd)
            Else
                Par.Value = Pwd & ""
            End If
            ParCol.Add(Par)
        End If
        ' Rows whose usrStateKind is '1' are excluded, and a NULL state counts as '0', so those
        ' rows are kept. When several rows match (for example, a shared alias), the lowest
        ' PK_usrNo comes first.
        SQL &= " AND ISNULL(usrStateKind,'0')<>'1' ORDER BY PK_usrNo"

        ' The optional connection and transaction are handed on unchanged, so the query can run
        ' inside a caller's transaction.
        Return MsDbFun.GetDbTable(SQL, ParCol, Conn, Transaction)

    End Function

#End Region

#Region " 取得Agent User "

    ''' <summary>
    ''' 取得AgentUser(代理人可能有多人，故傳回DataTable)
    ''' </summary>
    ''' <param name="User">原帳號</param>
    ''' <param name="DateStr">預設今日</param>
    ''' <param name="AgentUser">代理人帳號(指定代理人)</param>
    ''' <param name="CheckIDKind">原帳號判斷類別</param>
    ''' <param name="CheckAgentKind">代理人帳號判斷類別</param>
    ''' <param name="UseDefSetFlag">是否使用Web.config設定預設判斷方式</param>
    ''' <returns>DataTable</returns>
    Public Overloads Shared Function GetAgentDT(ByVal User As String, Optional ByVal DateStr As String = "", Optional ByVal AgentUser As String = Nothing, Optional ByVal CheckIDKind As ChkIDType = ChkIDType.ChkAlias, Optional ByVal CheckAgentKind As ChkIDType = ChkIDType.ChkAlias, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Transaction As SqlClient.SqlTransaction = Nothing, Optional ByVal UseDefSetFlag As Boolean = False) As DataTable

        ' The identity branches below each open one outer parenthesis, which is closed only by the
        ' final clause appended before ORDER BY. Any new branch must open exactly one parenthesis
        ' and leave it open.
        Dim SQL As String = "SELECT * FROM sysBaseUser A WHERE "
        '----------------------------------------------------------------------------------
        Dim Par As SqlClient.SqlParameter
        Dim ParCol As New DbClass.ParameterCollection
        Dim SingleNo() As String

        If User Is Nothing Then User = ""

        ' Only ChkIDType is read from the settings. CheckAgentKind and any password setting are
        ' not touched here.
        If UseDefSetFlag Then
            Dim AppValue As String
            AppValue = System.Configuration.ConfigurationSettings.AppSettings("ChkIDType")
            If AppValue IsNot Nothing Then CheckIDKind = CType(StrFun.atoi(AppValue), ChkIDType)
        End If

        ' This uses the same prefix rule as GetLoginDT, applied to the original user only.
        ' AgentUser is resolved separately further down.
        If CheckIDKind = ChkIDType.ChkDef Then
            Dim FirstStr As String : FirstStr = Left(User, 1)
            If FirstStr = "#" Then	'#->usrUserID
                CheckIDKind = ChkIDType.ChkID
                User = Mid(User, 2)
            ElseIf FirstStr = "@" Then	'@->(xxF)usrFunName
                CheckIDKind = ChkIDType.ChkUserID
                User = Mid(User, 2)
            ElseIf FirstStr = "$" Then	'$->(S2301)SxPoNo & usrFunNo
                CheckIDKind = ChkIDType.ChkUserNo
                User = Mid(User, 2)
            Else
                CheckIDKind = ChkIDType.ChkAlias
            End If
        End If

        'Use sysBaseUser Column
        Select Case CheckIDKind
            Case ChkIDType.ChkID '帳號(usrUserID)
                ' ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo) is each row's effective user: its
                ' usrAgentUsrNo when that is set and nonzero, else its own PK_usrNo. A row matches
                ' when its effective user is the looked-up user. That gives the user's own row
                ' (when its agent number is empty or 0) plus every row whose usrAgentUsrNo names
                ' that user.
                SQL &= "(ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo) IN (SELECT PK_usrNo FROM sysBaseUser B WHERE usrUserID=@UserID)"
                Par = New SqlClient.SqlParameter("@UserID", SqlDbType.VarChar)
                Par.Value = User
                ParCol.Add(Par)

            Case ChkIDType.ChkUserNo '以帳號+前置'$'判斷
                ' The payKind and payCode tests use alias B so they apply to the looked-up user
                ' inside the subquery, not to the agent rows. The ")" appended at 198 closes only
                ' this subquery.
                SQL &= "(ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo) IN (SELECT PK_usrNo FROM sysBaseUser B WHERE "          '為了支援人員別名配送，將usrAgentUsrNo空白者視為空值null。
                If User.IndexOf(":") > 0 Then
                    SQL &= "ISNULL(B.payKind,0)=@payKind AND "
                    Par = New SqlClient.SqlParameter("@payKind", SqlDbType.SmallInt)
                    SingleNo = StrFun.StrSplitTwo(User, ":", CompareMethod.Text)
                    Par.Value = StrFun.atoi(SingleNo(0))
                    ParCol.Add(Par)
                    User = SingleNo(1)
                End If
                SQL &= "B.payCode=@UserCode)"
                Par = New SqlClient.SqlParameter("@UserCode", SqlDbType.NVarChar)
                Par.Value = User
                ParCol.Add(Par)

            Case ChkIDType.ChkUserID '以別名+前置'@'判斷
                ' This kind needs no subquery. The effective user number is compared directly with
                ' Val of the string, so "@7" finds user 7 and every row that acts for user 7.
                SQL &= "(ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo)=@PK_usrNo"           '為了支援人員別名配送，將usrAgentUsrNo空白者視為空值null。
                Par = New SqlClient.SqlParameter("@PK_usrNo", SqlDbType.SmallInt)
                Par.Value = Val(User)
                ParCol.Add(Par)

            Case Else '別名(usrAlias)
                SQL &= "(ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo) IN (SELECT PK_usrNo FROM sysBaseUser B WHERE B.usrAlias=@UserAlias)"         '為了支援人員別名配送，將usrAgentUsrNo空白者視為空值null。
                Par = New SqlClient.SqlParameter("@UserAlias", SqlDbType.NVarChar)
                Par.Value = User
                ParCol.Add(Par)
        End Select

        ' Nothing skips the date test, so every agent row is returned whatever its period. "" uses
        ' today as both bounds. "a,b" is a range. A single value is passed to WebDateFun.StrToDate
        ' twice, with 1 for the lower bound and 31 for the upper bound.
        If DateStr IsNot Nothing Then
            Dim FromDate As String, ToDate As String
            If DateStr = "" Then ' Today
                ToDate = Format(Date.Today, "yyyy/MM/dd")
                FromDate = ToDate
            Else
                If DateStr.IndexOf(",") >= 0 Then
                    ' Only the first two comma-separated parts are used, and any further parts are
                    ' ignored.
                    Dim Dates() As String = DateStr.Split(",")
                    FromDate = WebDateFun.StrToDate(Dates(0), 1)
                    ToDate = WebDateFun.StrToDate(Dates(1), 31)
                Else
                    FromDate = WebDateFun.StrToDate(DateStr, 1)
                    ToDate = WebDateFun.StrToDate(DateStr, 31)
                End If
            End If
            ' A row that is the user's own (its effective user equals its PK) always passes. An
            ' agent row passes when its start is on or before ToDate (a NULL start counts as ''
            ' and passes) and its end is NULL or strictly after FromDate, so an end equal to
            ' FromDate fails. The bounds are VarChar parameters, so the comparison depends on the
            ' stored text matching the yyyy/MM/dd form.
            SQL &= " AND (ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo)=PK_usrNo OR " & _
            " (ISNULL(usrAgentSDate,'')<=@AgentToDate AND (usrAgentEDate IS NULL OR " & _
            " usrAgentEDate>@AgentFromDate)) ) "          '為了支援人員別名配送，將usrAgentUsrNo空白者視為空值null。
            Par = New SqlClient.SqlParameter("@AgentToDate", SqlDbType.VarChar)
            Par.Value = ToDate & ""
            ParCol.Add(Par)
            Par = New SqlClient.SqlParameter("@AgentFromDate", SqlDbType.VarChar)
            Par.Value = FromDate & ""
            ParCol.Add(Par)
        End If

        ' A given AgentUser narrows the result to rows that are themselves that agent. These tests
        ' have no B alias, so they apply to the outer row and not to the looked-up user.
        If AgentUser IsNot Nothing Then '代理人帳號
            ' The agent's kind is resolved with the same prefix rule, independently of
            ' CheckIDKind. For example, the user "jdoe" can be combined with the agent "#agent1".
            If CheckAgentKind = ChkIDType.ChkDef Then
                Dim FirstStr As String : FirstStr = Left(AgentUser, 1)
                If FirstStr = "#" Then	'#->usrUserID
                    CheckAgentKind = ChkIDType.ChkID
                    AgentUser = Mid(AgentUser, 2)
                ElseIf FirstStr = "@" Then	'@->(xxF)usrFunName
                    CheckAgentKind = ChkIDType.ChkUserID
                    AgentUser = Mid(AgentUser, 2)
                ElseIf FirstStr = "$" Then	'$->(S2301)SxPoNo & usrFunNo
                    CheckAgentKind = ChkIDType.ChkUserNo
                    AgentUser = Mid(AgentUser, 2)
                Else
                    CheckAgentKind = ChkIDType.ChkAlias
                End If
            End If

            Select Case CheckAgentKind
                Case ChkIDType.ChkID '帳號(usrUserID)
                    SQL &= " AND usrUserID=@AgentUserID"
                    Par = New SqlClient.SqlParameter("@AgentUserID", SqlDbType.VarChar)
                    Par.Value = AgentUser
                    ParCol.Add(Par)

                Case ChkIDType.ChkUserNo '以帳號+前置'$'判斷
                    ' This uses the same colon rule as the user branch (a colon in the first
                    ' position is ignored), but the payKind test here is on the agent row itself.
                    If AgentUser.IndexOf(":") > 0 Then
                        SQL &= " AND ISNULL(payKind,0)=@AgentpayKind"
                        Par = New SqlClient.SqlParameter("@AgentpayKind", SqlDbType.SmallInt)
                        SingleNo = StrFun.StrSplitTwo(AgentUser, ":", CompareMethod.Text)
                        Par.Value = StrFun.atoi(SingleNo(0))
                        ParCol.Add(Par)
                        AgentUser = SingleNo(1)
                    End If
                    SQL &= " AND payCode=@AgentUserCode"
                    Par = New SqlClient.SqlParameter("@AgentUserCode", SqlDbType.NVarChar)
                    Par.Value = AgentUser
                    ParCol.Add(Par)

                Case ChkIDType.ChkUserID '以別名+前置'@'判斷
                    SQL &= " AND PK_usrNo=@AgentPK_usrNo"
                    Par = New SqlClient.SqlParameter("@AgentPK_usrNo", SqlDbType.SmallInt)
                    Par.Value = Val(AgentUser)
                    ParCol.Add(Par)

                Case Else '別名(usrAlias)
                    SQL &= " AND usrAlias=@AgentUserAlias"
                    Par = New SqlClient.SqlParameter("@AgentUserAlias", SqlDbType.NVarChar)
                    Par.Value = AgentUser
                    ParCol.Add(Par)
            End Select
        End If
        ' The ")" closes the parenthesis opened by the identity branch, so every condition,
        ' including the state test, stays grouped. The CASE gives the user's own row NULL, which
        ' SQL Server sorts before any value in ascending order, so the own row comes first and
        ' agent rows follow by PK_usrNo.
        SQL &= " AND ISNULL(usrStateKind,'0')<>'1') ORDER BY (CASE WHEN ISNULL(NULLIF(usrAgentUsrNo,0),PK_usrNo)=PK_usrNo THEN NULL ELSE PK_usrNo END)"

        Return MsDbFun.GetDbTable(SQL, ParCol, Conn, Transaction)

    End Function

#End Region

#Region " 權限人員 "

    ''' <summary>
    ''' UserSysNo chooses the source. -1 reads default_UserSysNo from the session. -99 reads menus
    ''' of the group named '預設'. -98 reads all of sysMenuBase. Any other number reads menus granted
    ''' through sysUserPower. An empty user result falls back to -99. An empty -99 result falls back
    ''' to -98 only when sysGroupData has no rows at all, and otherwise returns Nothing.
    ''' </summary>
    Public Shared Function GetMenuDT(Optional ByVal UserSysNo As Integer = -1, Optional ByVal Level As Integer = -1, Optional ByVal Group As String = Nothing, Optional ByVal ParentPK_MnuNoFlag As Boolean = True, Optional ByVal PWFlag As Boolean = False, Optional ByVal HideLevel As Integer = -90) As DataTable

        If UserSysNo = -1 Then UserSysNo = StrFun.atoi(HttpContext.Current.Session("default_UserSysNo"))

        Dim MnuUrlPW As String
        If PWFlag Then
            ' When PWFlag is set, an extra column mnuUrl_PW is added. For URLs ending in "PW=",
            ' the nine permission columns are appended in order, from grpdAdd through grpdPower4,
            ' with '*' standing in for each NULL. For example, grpdAdd 'Y' with the other eight
            ' NULL appends 'Y' followed by eight '*'. The text ends with a comma because it sits
            ' directly before the next select item.
            MnuUrlPW = "(CASE WHEN RIGHT(A.mnuUrl,3)='PW=' THEN A.mnuUrl+(" & _
            "ISNULL(grpdAdd,'*')+" & "ISNULL(grpdModify,'*')+" & _
            "ISNULL(grpdDel,'*')+" & "ISNULL(grpdSeek,'*')+" & _
            "ISNULL(grpdPrn,'*')+" & "ISNULL(grpdPower1,'*')+" & _
            "ISNULL(grpdPower2,'*')+" & "ISNULL(grpdPower3,'*')+" & _
            "ISNULL(grpdPower4,'*')" & _
            ") ELSE A.mnuUrl END) as mnuUrl_PW,"

        Else
            MnuUrlPW = ""
        End If

        Dim SQLCond As String = ""
        ' HideLevel 0 adds no hiding. With the default of -90, a menu is shown only if its level
        ' (NULL counting as 0) is above -90, so levels of -90 and below are dropped.
        If HideLevel <> 0 Then 'HideLevel=0->不額外隱藏(配合視窗縮小功能)
            'mnuLevel為負值者即隱藏
            SQLCond &= " AND ISNULL(mnuLevel,0)> " & HideLevel & ""
        End If

        If Level = -1 Then Level = StrFun.atoi(HttpContext.Current.Session("default_Level"))
        If Group Is Nothing Then Group = StrFun.GetDef(HttpContext.Current.Session("default_Group"), "")

        Dim ParCol As New DbClass.ParameterCollection
        ' With a nonzero Level, a menu passes when its level is 0 or NULL, is at least Level,
        ' equals -Level, or is -90 or less. For example, with Level 3, the levels 0, 3, 5 and -3
        ' pass, while 2 and -2 fail. Levels of -90 and below pass this test but are still removed
        ' by the HideLevel test when it is at its default.
        If Level <> 0 Then 'Level=0->不顯示等級，全部顯示
            SQLCond &= " AND (ISNULL(mnuLevel,0)=0 OR mnuLevel >=" & Level & " OR mnuLevel=" & Level & "*-1 OR mnuLevel<=-90) "
        End If
        If Group <> "" Then
            ' In T-SQL, '[...]' matches any one character of Group, and only '^' negates inside
            ' brackets, so '!' is read literally. A menu is therefore hidden only when its
            ' mnuGroup is non-empty, holds no character of Group, and contains '!'. For example,
            ' with Group "A", the values "AB" and "B" are shown and "!B" is hidden.
            SQLCond &= " AND (ISNULL(mnuGroup,'')='' OR mnuGroup LIKE '%[' + @Group + ']%' OR mnuGroup NOT LIKE '%[!' + @Group + ']%') "
            Dim Par As New SqlClient.SqlParameter("@Group", SqlDbType.NVarChar)
            Par.Value = Group
            ParCol.Add(Par)
        End If

        Dim SQL As String
        If UserSysNo = -99 Then
            '預設Tree
            If ParentPK_MnuNoFlag Then
                ' ParentPK_MnuNo is the highest PK_MnuNo in the same allowed set whose text is a
                ' strict prefix of this menu's number. The '_%' requires at least one more
                ' character. For example, for "0102" with "01" and "010" present, "010" sorts
                ' higher and is chosen. A menu with no prefix gets NULL. SQLCond is repeated
                ' inside the subquery, so a parent must also pass the level and group filters.
                SQL = "SELECT DISTINCT " & MnuUrlPW & _
                 "(SELECT TOP 1 A2.PK_MnuNo " & " FROM " & _
                 " sysGroupName C2 INNER JOIN " & " sysGroupData D2 ON C2.PK_grpNo = D2.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A2 ON A2.PK_MnuNo = D2.PK_mnuNo WHERE " & _
                 " (C2.grpName = '預設') " & SQLCond & _
                 " AND A.PK_MnuNo LIKE A2.PK_MnuNo + '_%' " & _
                 " ORDER BY " & " A2.PK_MnuNo DESC) AS ParentPK_MnuNo, A.* FROM " & _
                 " sysGroupName C INNER JOIN sysGroupData D ON C.PK_grpNo = D.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A ON A.PK_MnuNo = D.PK_mnuNo WHERE (C.grpName = '預設')" & SQLCond
            Else
                SQL = "SELECT DISTINCT " & MnuUrlPW & "A.* FROM " & _
                 " sysGroupName C INNER JOIN sysGroupData D ON C.PK_grpNo = D.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A ON A.PK_MnuNo = D.PK_mnuNo WHERE (C.grpName = '預設')" & SQLCond
            End If
            SQL &= " ORDER BY A.PK_MnuNo"

            Dim DT As DataTable
            DT = MsDbFun.GetDbTable(SQL, ParCol)
            ' A Nothing table is returned as it is. An empty one falls to -98 only when
            ' sysGroupData is entirely empty. The -98 branch never recurses, so this chain ends.
            If DT IsNot Nothing AndAlso DT.Rows.Count <= 0 Then
                '無預設值，使用GroupData全部
                If MsDbFun.GetDbVal("SELECT COUNT(*) FROM sysGroupData") > 0 Then
                    Return Nothing
                Else
                    Return GetMenuDT(-98, Level, Group, ParentPK_MnuNoFlag, PWFlag, HideLevel)
                End If
            Else
                Return DT
            End If
        ElseIf UserSysNo = -98 Then
            '全部權限Menu
            If ParentPK_MnuNoFlag Then
                ' In the -98 case the parent lookup searches all of sysMenuBase, filtered by
                ' SQLCond, with no group join.
                SQL = "SELECT DISTINCT " & MnuUrlPW & _
                 "(SELECT TOP 1 A2.PK_MnuNo " & " FROM " & " sysMenuBase A2 WHERE A.PK_MnuNo " & "LIKE A2.PK_MnuNo + '_%'  " & _
                 SQLCond & "  ORDER BY " & " A2.PK_MnuNo DESC) AS ParentPK_MnuNo, A.* FROM sysMenuBase A WHERE 1=1 " & SQLCond
            Else
                SQL = "SELECT DISTINCT " & MnuUrlPW & "A.* FROM sysMenuBase A WHERE 1=1 " & SQLCond
            End If
            SQL &= " ORDER BY A.PK_MnuNo"

            Return MsDbFun.GetDbTable(SQL, ParCol)
        Else
            If ParentPK_MnuNoFlag Then
                ' UserSysNo is an Integer and is concatenated into the SQL text. The rest of the
                ' text matches the -99 form, with sysUserPower taking the place of sysGroupName.
                SQL = "SELECT DISTINCT " & MnuUrlPW & _
                 "(SELECT TOP 1 A2.PK_MnuNo " & " FROM " & _
                 " sysUserPower C2 INNER JOIN " & _
                 " sysGroupData D2 ON C2.PK_grpNo = D2.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A2 ON A2.PK_MnuNo = D2.PK_mnuNo WHERE " & _
                 " (C2.PK_usrNo = " & UserSysNo & ") " & SQLCond & _
                 " AND A.PK_MnuNo LIKE A2.PK_MnuNo + '_%' " & _
                 " ORDER BY " & " A2.PK_MnuNo DESC) AS ParentPK_MnuNo, A.* FROM" & _
                 " sysUserPower C INNER JOIN " & _
                 " sysGroupData D ON C.PK_grpNo = D.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A ON A.PK_MnuNo = D.PK_mnuNo WHERE " & _
                 " (C.PK_usrNo = " & UserSysNo & ")" & SQLCond
            Else
                SQL = "SELECT DISTINCT " & MnuUrlPW & "A.* FROM" & _
                 " sysUserPower C INNER JOIN " & _
                 " sysGroupData D ON C.PK_grpNo = D.PK_grpNo INNER JOIN " & _
                 " sysMenuBase A ON A.PK_MnuNo = D.PK_mnuNo WHERE " & _
                 " (C.PK_usrNo = " & UserSysNo & ")" & SQLCond
            End If
            SQL &= " ORDER BY A.PK_MnuNo"

            Dim DT As DataTable

            DT = MsDbFun.GetDbTable(SQL, ParCol)
            ' A user with no granted menus receives the '預設' menu. The same Level, Group, PWFlag,
            ' HideLevel and parent setting are passed on through each fallback.
            If DT IsNot Nothing AndAlso DT.Rows.Count <= 0 Then
                '無權限，則使用預設
                Return GetMenuDT(-99, Level, Group, ParentPK_MnuNoFlag, PWFlag, HideLevel)
            Else
                Return DT
            End If

        End If
    End Function


    ''' <summary>
    ''' Returns the sysGroupData rows of every group that sysUserPower assigns to the user. DISTINCT
    ''' drops duplicate rows that the join can produce. The optional connection and transaction are
    ''' passed through to MsDbFun.
    ''' </summary>
    Public Shared Function GetMenuNoPowerDT(ByVal MenuNo As String, Optional ByVal UserSysNo As Integer = -1, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Transaction As SqlClient.SqlTransaction = Nothing) As DataTable

        If UserSysNo = -1 Then UserSysNo = StrFun.atoi(HttpContext.Current.Session("default_UserSysNo"))

        Dim SQL As String
        Dim ParCol As New DbClass.ParameterCollection
        SQL = "SELECT DISTINCT A.* FROM sysGroupData A JOIN sysUserPower B ON A.PK_grpNo=B.PK_grpNo " & _
            "WHERE B.PK_usrNo=" & UserSysNo
        ' In Visual Basic a string compared with Nothing treats Nothing as "", so both Nothing and
        ' "" skip the menu filter and return rows for all of the user's menus.
        If MenuNo <> Nothing Then
            SQL &= " AND A.PK_mnuNo=@MenuNo"
            Dim Par As New SqlClient.SqlParameter("@MenuNo", SqlDbType.VarChar)
            Par.Value = MenuNo
            ParCol.Add(Par)
        End If
        Return MsDbFun.GetDbTable(SQL, ParCol, Conn, Transaction)

    End Function

#End Region


#Region " 設定User最後登入(出)時間、寫入logWhoRec "

    ''' <summary>
    ''' 設定User最後登入(出)時間
    ''' </summary>
    ''' <param name="LoginFlag">True->Login，False->Logout</param>
    ''' <param name="UserSysNo">預設為Session內的預設User，若傳入System.DBNull.Value則為不紀錄</param>
    ''' <param name="IP">若傳入IP則記錄User登入IP</param>
    ''' <returns>傳回現在時間</returns>
    Public Shared Function SetWorkTime(ByVal LoginFlag As Boolean, Optional ByVal UserSysNo As Integer = -1, Optional ByVal IP As String = Nothing) As DateTime
        ' This reads login_UserSysNo, not the default_UserSysNo used by the menu queries.
        If UserSysNo = -1 Then UserSysNo = StrFun.atoi(HttpContext.Current.Session("login_UserSysNo"))
        SetWorkTime = Date.Now
        ' For a user number of 0 or less nothing is written, and the function returns DateTime's
        ' default value instead of the current time.
        If UserSysNo > 0 Then
            Dim SQL As String
            Dim ParCol As New DbClass.ParameterCollection
            ' LoginFlag picks the column. The timestamp written into the SQL is the same value the
            ' function returns, so the caller and the row agree to the second.
            SQL = "UPDATE sysBaseUser SET " & IIf(LoginFlag, "usrLoginDTime", "usrLogoutDTime") & "='" & Format(SetWorkTime, "yyyy/MM/dd HH:mm:ss") & "' "
            ' An IP of "" or Nothing leaves usrLoginIP unchanged. A given IP is stored even when
            ' LoginFlag is False.
            If IP <> "" Then
                SQL &= ",usrLoginIP=@LoginIP "
                Dim Par As New SqlClient.SqlParameter("@LoginIP", SqlDbType.VarChar)
                Par.Value = IP
                ParCol.Add(Par)
            End If
            SQL &= " WHERE PK_usrNo=" & UserSysNo
            ' GetDbVal is used here only to run the UPDATE, and its result is ignored.
            MsDbFun.GetDbVal(SQL, ParCol)
        Else
            SetWorkTime = Nothing
        End If
    End Function

    ''' <param name="FieldName">欄位名稱</param>
    ''' <param name="FieldVal">欄位值，回傳傳入值</param>
    ''' <param name="DbType">資料類別</param>
    Public Shared Function ChageUserField(ByVal FieldName As String, ByRef FieldVal As String, Optional ByVal DbType As SqlDbType = SqlDbType.VarChar, Optional ByVal UserSysNo As Integer = -1) As Boolean
        ' Writes one column of the user's sysBaseUser row. It returns True once the UPDATE is
        ' issued, whether or not a row matched, and False when the user number is 0 or less.
        If UserSysNo = -1 Then UserSysNo = StrFun.atoi(HttpContext.Current.Session("login_UserSysNo"))
        If UserSysNo > 0 Then

            Dim ParCol As New DbClass.ParameterCollection
            Dim Par As SqlClient.SqlParameter

            Par = New SqlClient.SqlParameter("@FieldVal", DbType)
            ' A Nothing value is stored as SQL NULL. FieldVal is ByRef but is never changed here.
            Par.Value = IIf(FieldVal Is Nothing, System.DBNull.Value, FieldVal)
            ParCol.Add(Par)

            Dim SQL As String
            ' The column name is wrapped in brackets with each ']' doubled, so it stays one quoted
            ' identifier. For example, "a]b" becomes "[a]]b]". A Nothing name becomes "[]".
            SQL = "UPDATE sysBaseUser SET [" & (FieldName & "").Replace("]", "]]") & "]=@FieldVal " & " WHERE PK_usrNo=" & UserSysNo
            MsDbFun.GetDbVal(SQL, ParCol)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 寫入logWhoRec
    ''' </summary>
    ''' <param name="LogMod">模組->Junk</param>
    ''' <param name="LogMemo">說明->Login or Logout</param>
    ''' <param name="LogLevel">等級，若寫入值小於預設值則不寫入</param>
    ''' <param name="LogDate">HaveLogin or Logout Time</param>
    ''' <param name="LogUser">若不指定則為Session 內User Name</param>
    ''' <param name="LogLink">Source(Login or Logout)</param>
    ''' <param name="LogSys">若不指定則嘗試取得第2層</param>
    ''' <param name="LogPage">預設Request.Url.Segments(Request.Url.Segments.Length - 1)</param>
    ''' <param name="LogWork">預設Request.Url.Query</param>
    ''' <param name="LogWorkUser">預設為Session內的預設User，若傳入System.DBNull.Value則為不紀錄</param>
    Public Shared Function WriteWorkLog(Optional ByVal LogMod As String = Nothing, Optional ByVal LogMemo As String = Nothing, Optional ByVal LogLevel As Integer = 35, Optional ByVal LogDate As Object = Nothing, Optional ByVal LogUser As String = Nothing, Optional ByVal LogLink As String = Nothing, Optional ByVal LogSys As String = Nothing, Optional ByVal LogPage As String = Nothing, Optional ByVal LogWork As String = Nothing, Optional ByVal LogWorkUser As String = Nothing) As DateTime

        ' A LogDate that IsDate accepts and that compares greater than "00:00" is used as the log
        ' time. Otherwise the current time is used. The chosen time is returned even when nothing
        ' is written.
        If IsDate(LogDate) AndAlso LogDate > "00:00" Then
            WriteWorkLog = CDate(LogDate)
        Else
            WriteWorkLog = Date.Now
        End If
        ' The WorkLogLevel setting is the threshold, and a missing or zero setting gives 49. A row
        ' is written only when LogLevel is at or below it. For example, the default LogLevel of 35
        ' is written, while 60 is skipped unless the setting is 60 or more.
        Dim DefLevel As Integer = StrFun.atoi(System.Configuration.ConfigurationSettings.AppSettings("WorkLogLevel"))
        If DefLevel = 0 Then DefLevel = 49
        If DefLevel >= LogLevel Then
            If LogUser Is Nothing Then
                LogUser = HttpContext.Current.Session("login_UserName")
            End If

            ' The "= Nothing" test also treats "" as missing, so an empty default_UserName falls
            ' back to LogUser.
            If LogWorkUser Is Nothing Then
                LogWorkUser = HttpContext.Current.Session("default_UserName")
                If LogWorkUser = Nothing Then LogWorkUser = LogUser
            End If

            If LogMod Is Nothing Then LogMod = "Log"
            ' Segments splits the request path. For "/app/p.aspx" the segments are "/", "app/" and
            ' "p.aspx", so LogPage becomes "p.aspx" and LogSys becomes "app/". LogWork is the
            ' query string including its "?".
            If LogPage Is Nothing Then LogPage = HttpContext.Current.Request.Url.Segments(UBound(HttpContext.Current.Request.Url.Segments))
            If LogWork Is Nothing Then LogWork = HttpContext.Current.Request.Url.Query
            If LogSys Is Nothing Then
                Try
                    ' A path with fewer than two segments makes this index fail. The empty Catch
                    ' leaves LogSys as Nothing, which GetParCol turns into "".
                    LogSys = HttpContext.Current.Request.Url.Segments(1)
                Catch
                End Try
            End If

            'Check Table
            Dim SQL As String
            ' LogLevel is an Integer and goes into the text directly. Every other value is a
            ' parameter from the two arrays below.
            SQL = "INSERT logWhoRec (LogIP,LogDate,LogUser,LogMod,LogPage,LogWork,LogMemo,LogWorkUser,LogLevel,LogLink,LogSys)" & _
            " VALUES (@LogIP,@LogDate,@LogUser,@LogMod,@LogPage,@LogWork,@LogMemo,@LogWorkUser," & LogLevel & ",@LogLink,@LogSys)"
            ' ParNames and ParValues are matched by index, so their orders must stay identical.
            Dim ParNames() As String = {"@LogIP", "@LogDate", "@LogUser", "@LogMod", "@LogPage", "@LogWork", "@LogMemo", "@LogWorkUser", "@LogLink", "@LogSys"}
            ' The client address is read through the current handler cast to a Page, so this needs
            ' a page request. Each Left cut matches the column width declared in the CREATE TABLE
            ' below, so oversized values are trimmed before insertion.
            Dim ParValues() As String = {DirectCast(HttpContext.Current.Handler, Web.UI.Page).Request.ServerVariables("REMOTE_ADDR"), _
            Format(WriteWorkLog, "yyyy/MM/dd HH:mm:ss"), _
            Left(LogUser, 20), _
            Left(LogMod, 10), _
            Left(LogPage, 30), _
            Left(LogWork, 100), _
            Left(LogMemo, 255), _
            Left(LogWorkUser, 20), _
            Left(LogLink, 30), _
            Left(LogSys, 20)}
            Try
                MsDbFun.GetDbVal(SQL, GetParCol(ParNames, ParValues))
            Catch e As SqlClient.SqlException
                ' SQL Server error 208 means the object name is invalid, so here the table is
                ' created and the insert retried once. Any other error, and any failure of the
                ' retry, is swallowed, so logging never throws to the caller.
                If e.Number = 208 Then
                    Try
                        MsDbFun.GetDbVal("CREATE TABLE logWhoRec(LogNo int IDENTITY(1,1) NOT NULL," & _
                        "LogIP varchar(20) NULL,LogDate datetime,LogUser nvarchar(20),LogMod varchar(10)," & _
                        "LogPage nvarchar(30),LogWork nvarchar(100),LogMemo nvarchar(255)," & _
                        "LogWorkUser nvarchar(20),LogLevel smallint,LogLink varchar(30),LogSys nvarchar(20)," & _
                        "PRIMARY KEY(LogNo))")
                        MsDbFun.GetDbVal(SQL, GetParCol(ParNames, ParValues))
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds one NVarChar parameter for each name, taking the value at the same index. A Nothing
    ''' value becomes "". Values must have at least as many entries as Names.
    ''' </summary>
    Private Shared Function GetParCol(ByVal Names() As String, ByVal Values() As String) As DbClass.ParameterCollection
        Dim ParCol As New DbClass.ParameterCollection
        For Idx As Integer = 0 To UBound(Names)
            Dim Par As New SqlClient.SqlParameter(Names(Idx), SqlDbType.NVarChar)
            Par.Value = Values(Idx) & ""
            ParCol.Add(Par)
        Next
        Return ParCol
    End Function

#End Region

End Class
