Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun

''' <summary>
''' Builds SELECT statements as plain strings and opens no connection; SysDataDT runs what these
''' methods return. Each builder follows one pattern: a column list, FROM and joins, "Where 1=1" so
''' every optional filter can begin with And, then an Order By clause.
''' </summary>
Public Class SysCode
    ''' <summary> 取得系統資料設定-SQL Code </summary>
    Public Shared Function GetSysDataSql(Optional ByVal parField As String = Nothing, Optional ByVal parSysName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        ' VB's = between a String and Nothing treats Nothing as an empty string, so both a null
        ' and an empty parField fall back to the default column list. The same rule makes each
        ' later "<> Nothing" test skip empty filters as well as null ones.
        If parField = Nothing Then
            ' Callers read the resulting table by these aliases (SysName, OrgName, TeamName and so
            ' on). B.teaName comes from the outer join added below, so it is null when teaCode has
            ' no match.
            strSelect = " SELECT A.sysName as SysName, A.sysOrgName as OrgName " & _
                        ", A.sysOrgNo as OrgID, A.sysOrgMaster as OrgChief " & _
                        " , A.sysOrgAddr as OrgAddr, A.sysOrgTel as OrgTel, A.sysOrgID as OrgNO, A.sysDefYear as DefYear " & _
                        " , A.sysDefMonth as DefMonth, A.teaCode as TeamCode, A.sysDefPath as SysPath, B.teaName as TeamName" & _
                        " , A.sysInBank as DefBank " & _
                        " , A.sysTaxRate as Tax, A.sysTaxBaseMoney as TaxFree  "
        Else
            ' A caller-supplied list replaces the whole SELECT clause, so it must begin with
            ' SELECT and may only use the aliases A and B.
            strSelect = parField
        End If

        strSelect &= " FROM basBaseData A "
        ' The left outer join keeps every basBaseData row, even when its teaCode is missing from
        ' codTeamName.
        strSelect &= " Left Outer Join codTeamName B On A.teaCode=B.teaCode "


        strSelect &= " Where 1=1 "

        ' Single quotes are doubled and a % is appended, which gives a prefix match: "Ab'c"
        ' becomes sysName like 'Ab''c%'.
        If parSysName <> Nothing Then strSelect &= " And sysName like '" & parSysName.Replace("'", "''") & "%'"

        ' parWhereTxt is appended verbatim after the built filters, so it must supply its own
        ' leading And, for example " And A.teaCode='01'".
        If parWhereTxt <> Nothing Then strSelect &= parWhereTxt

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            ' With no order text, rows sort by column position 1, the first selected column.
            strSelect &= " 1"
        End If

        Return strSelect
    End Function

    ''' <summary> 取得使用者資料設定-SQL Code </summary>
    Public Shared Function GetBaseUserSql(Optional ByVal parField As String = Nothing, Optional ByVal parUserNo As String = Nothing, Optional ByVal parUserID As String = Nothing, Optional ByVal parUserName As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parTeamID As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        ' A non-empty parField replaces the default list here. The joins added below then depend
        ' on which aliases that list mentions.
        If parField <> Nothing Then
            strSelect = parField
        Else
            ' The agent label is null when no ebsAgent row matches, because + over a null part
            ' gives null.
            strSelect = " Select  A.* , W.usrName AS AgentName, T.teaName as TeamName, WD.dptName As DepName, S.payName, AG.ageAgentName + '(' + AG.ageSysName + ')' As ageAgentName " & vbCrLf
        End If

        strSelect &= " FROM sysBaseUser A  "
        ' Each join is added only when its alias text appears after position 0 of the string built
        ' so far, and the IndexOf search is case-sensitive. The default list names all five
        ' aliases, so every join is added; a custom list gets only the joins it mentions.
        If strSelect.IndexOf("W.") > 0 Then strSelect &= " LEFT OUTER JOIN sysBaseUser W ON A.usrAgentUsrNo = W.PK_usrNo  "
        If strSelect.IndexOf("S.") > 0 Then strSelect &= " LEFT OUTER JOIN basPayName S ON A.payCode = S.payCode "
        If strSelect.IndexOf("T.") > 0 Then strSelect &= " LEFT OUTER JOIN codTeamName T ON A.usrTeamCode = T.teaCode "
        If strSelect.IndexOf("WD.") > 0 Then strSelect &= " LEFT OUTER JOIN codDepartName WD ON WD.dptCode = A.depCode  "
        ' This test looks for "AG" without a dot, so any text in the list containing those two
        ' capitals adds this join.
        If strSelect.IndexOf("AG") > 0 Then strSelect &= " LEFT OUTER JOIN ebsAgent AG ON AG.ageAgentNo = A.ageAgentNo "

        strSelect &= " where  1=1 "
        ' Each supplied value becomes an equality test on table A, with single quotes doubled, and
        ' the tests combine with And.
        If parUserNo <> Nothing Then strSelect &= " and A.PK_usrNo ='" & parUserNo.Replace("'", "''") & "' "
        If parUserID <> Nothing Then strSelect &= " and A.usrAlias ='" & parUserID.Replace("'", "''") & "' "
        If parUserName <> Nothing Then strSelect &= " and A.usrName ='" & parUserName.Replace("'", "''") & "' "
        If parTeamID <> Nothing Then strSelect &= " and A.usrTeamCode ='" & parTeamID.Replace("'", "''") & "' "
        If parDepCode <> Nothing Then strSelect &= " and A.depCode ='" & parDepCode.Replace("'", "''") & "' "

        If parWhereTxt <> Nothing Then strSelect &= parWhereTxt

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            ' The default order uses the first two selected columns, which with the default list
            ' are the first two columns of sysBaseUser.
            strSelect &= " 1, 2 "
        End If

        Return strSelect
    End Function

    ''' <summary> 查詢-基本選單明細檔 </summary>
    Public Shared Function GetMenuBaseSql(Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        ' These menu columns are read by name. mnuUrl and mnuMode are the parts GetMenuSql
        ' combines into a link.
        strSelect = " SELECT PK_MnuNo, mnuName, mnuUrl, mnuTarget, mnuHint, mnuHelp, mnuGroup, mnuLevel, mnuMode " & _
                    " FROM sysMenuBase " & _
                    " Where 1=1 "
        ' The ID filter is exact, while the name filter below is a prefix LIKE: parName "Rep"
        ' matches "Report".
        If parID <> Nothing Then strSelect &= " And PK_MnuNo ='" & parID.Replace("'", "''") & "' "
        If parName <> Nothing Then strSelect &= " And mnuName Like '" & parName.Replace("'", "''") & "%' "

        If parWhereTxt <> Nothing Then strSelect &= parWhereTxt

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            strSelect &= " 1,2 "
        End If

        Return strSelect
    End Function

    ''' <summary> 群組主檔 </summary>
    Public Shared Function GetSysGroupNameSql(Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        strSelect = " SELECT PK_grpNo, grpName  " & _
                    " FROM sysGroupName " & _
                    " Where 1=1 "
        ' The filters match the same way as in GetMenuBaseSql: an exact group number and a prefix
        ' on grpName.
        If parID <> Nothing Then strSelect &= " And PK_grpNo ='" & parID.Replace("'", "''") & "' "
        If parName <> Nothing Then strSelect &= " And grpName Like '" & parName.Replace("'", "''") & "%' "

        If parWhereTxt <> Nothing Then strSelect &= parWhereTxt

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            strSelect &= " 1,2 "
        End If

        Return strSelect
    End Function

    ''' <summary> 群組權限檔 </summary>
    Public Shared Function GetSysGroupDataSql(Optional ByVal parField As String = Nothing, Optional ByVal parGroupID As String = Nothing, Optional ByVal parUnitID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        ' The left join keeps rights rows whose menu is absent from sysMenuBase; for those rows
        ' the combined mnuName is null. Menu "M01" named "Users" gives "M01-Users".
        strSelect = " SELECT A.PK_grpNo, A.PK_mnuNo, (A.PK_mnuNo + '-' + B.mnuName ) as mnuName " & _
                    " FROM sysGroupData A " & _
                    " Left Join sysMenuBase B ON A.PK_mnuNo = B.PK_MnuNo " & _
                    " Where 1=1 "
        If parGroupID <> Nothing Then strSelect &= " And A.PK_grpNo ='" & parGroupID.Replace("'", "''") & "' "
        ' parUnitID is a prefix on the menu number: "M0" matches M01 and M05.
        If parUnitID <> Nothing Then strSelect &= " And A.PK_mnuNo Like '" & parUnitID.Replace("'", "''") & "%' "

        If parWhereTxt <> Nothing Then strSelect &= parWhereTxt

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            strSelect &= " 1,2 "
        End If

        Return strSelect
    End Function

    ''' <summary> 查詢-使用者權限(sysGroupName) 與業務員資料(BWKM)  </summary>
    Public Shared Function GetUserPowerSql(Optional ByVal parField As String = Nothing, Optional ByVal parDepID As String = Nothing, Optional ByVal parMonth As String = Nothing, Optional ByVal parGroupID As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parLoginID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect As String
        Dim strDate1, strDate2 As String
        ' Worked example: if GetWorkCYear returns 113, strYear holds "2024".
        Dim strYear As String = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0) + 1911  '取回年份時, 系統是以上期做為年度分別, 因此現在這一期年度應以前期資料*為正確*
        ' The range is built only for a non-empty month. parMonth must convert to an integer from
        ' 1 to 12, or CInt and DaysInMonth throw.
        If parMonth <> "" Then
            strDate1 = strYear + "/" + parMonth + "/01"
            ' Year 2024 and month "2" give strDate1 "2024/2/01" and strDate2 "2024/2/29"; the
            ' month is not zero-padded.
            strDate2 = strYear & "/" & parMonth & "/" & DateTime.DaysInMonth(CInt(strYear), CInt(parMonth))
        End If

        ' AccountID joins department, staff number and user number with dashes, such as
        ' "D1-E001-17". StaffName reads "E001 name (department)".
        strSelect = " SELECT   (C.BWDPT + '-' + C.BWENO + '-' + CONVERT(varchar(10), A.PK_usrNo)) as AccountID, ( C.BWENO  + ' '+ S.員工姓名 + ' ('+ D.部門名稱 + ')' ) as StaffName , C.BWDPT, C.BWENO "
        strSelect &= " FROM sysUserPower A "
        strSelect &= " Left Outer Join sysBaseUser B On A.PK_usrNo = B.PK_usrNo "
        ' These inner joins drop any permission row whose user has no payCode found in BWKM, or
        ' whose staff or department row is missing, even though B itself is outer-joined.
        strSelect &= " Join BWKM C On C.BWENO = B.payCode "
        strSelect &= " Join 員工基本資料 S On S.員工代碼 = C.BWENO "
        strSelect &= " Join 部門名稱 D On D.部門代碼 = C.BWDPT "
        strSelect &= " WHERE 1 = 1 "

        ' Keeps staff active in the month: started on or before its last day, where a null start
        ' counts as '' and passes, and either not flagged 'Y' as ended or ending after its first
        ' day. The dates are compared as text.
        If parMonth <> Nothing Then strSelect &= " AND (ISNULL(C.BWSDT, '') <= '" & strDate2 _
            & "'  AND (ISNULL(C.BWEND, '') <> 'Y' OR C.BWEDT > '" & strDate1 & "')) "
        If parDepID <> Nothing Then strSelect &= " And C.BWDPT ='" & parDepID.Replace("'", "''") & "' "
        If parGroupID <> Nothing Then strSelect &= " And  A.PK_grpNo ='" & parGroupID.Replace("'", "''") & "' "
        If parStaffID <> Nothing Then strSelect &= " And  B.payCode ='" & parStaffID.Replace("'", "''") & "' "
        If parLoginID <> Nothing Then strSelect &= " And  A.PK_usrNo ='" & parLoginID.Replace("'", "''") & "' "

        strSelect &= " Order By "
        If parOrderTxt <> Nothing Then
            strSelect &= parOrderTxt
        Else
            ' The default order sorts by the same expression that produces AccountID.
            strSelect &= " (C.BWDPT + '-' + C.BWENO + '-' + CONVERT(varchar(10), A.PK_usrNo)) "
        End If

        Return strSelect
    End Function

    ''' <summary> 選單產生程式 </summary>
    Public Shared Function GetMenuSql(Optional ByVal parField As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parLoginID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSql As String
        ' DISTINCT collapses duplicates when a user reaches one menu through several groups. The
        ' CASE builds the link: url "a.aspx", number "M01" and mode "2" give "a.aspx?mnuID=M01&2";
        ' without a mode the result is "a.aspx?mnuID=M01", and with no url it is ''.
        strSql += "  Select DISTINCT UP.PK_usrNo, GD.PK_mnuNo, MB.mnuName , (CASE WHEN ISNULL(MB.mnuUrl, '') <> '' AND isnull(MB.mnuMode, '') <> '' Then  ISNULL(MB.mnuUrl,'') + '?mnuID=' + MB.PK_mnuNo + '&' + isnull(MB.mnuMode, '')   When ISNULL(MB.mnuUrl, '')<>'' Then  ISNULL(MB.mnuUrl, '') + '?mnuID=' + MB.PK_mnuNo  ELSE '' END) AS mnuUrl  " & _
                    " FROM sysUserPower UP " & _
                    " INNER JOIN sysGroupName GN ON UP.PK_grpNo = GN.PK_grpNo " & _
                    " INNER JOIN sysGroupData GD ON GN.PK_grpNo = GD.PK_grpNo " & _
                    " INNER JOIN sysMenuBase  MB ON GD.PK_mnuNo = MB.PK_MnuNo " & _
                    " INNER JOIN sysBaseUser  BU ON UP.PK_usrNo = BU.PK_usrNo " & _
                    " Where 1=1  "
        ' Staff code is tested on sysBaseUser and login number on sysUserPower; when both are
        ' given, both must match.
        If parStaffID <> Nothing Then strSql &= " And BU.payCode= '" & parStaffID.Replace("'", "''") & "' "
        If parLoginID <> Nothing Then strSql &= " And UP.PK_usrNo= '" & parLoginID.Replace("'", "''") & "' "

        If parWhereTxt <> Nothing Then strSql &= parWhereTxt

        strSql &= " Order By "
        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            ' The default order is user number, then menu number.
            strSql &= " 1, 2 "
        End If

        Return strSql
    End Function

    ''' <summary> 取得選單類型 </summary>
    Public Shared Function GetMenuModeSql(Optional ByVal parMenuID As String = Nothing) As String
        Dim strSelect As String

        ' The text carries only the @parMenuID placeholder, so the argument does not change it.
        ' Callers bind the value as a SqlParameter, as GetMenuModeDT and GetMenuModeValue both do.
        strSelect = " Select * From SysMenuBase Where PK_MnuNo =@parMenuID "
        Return strSelect
    End Function

End Class
