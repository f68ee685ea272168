Imports ToolsFun.MsDbFun
Imports ToolsFun.TypeFun
Imports System.Data.SqlClient

''' <summary>
''' Runs the SQL built by the SysCode method of the same stem, forwarding the arguments in order.
''' Results come back through GetDbTable or GetDbRow from ToolsFun.MsDbFun.
''' </summary>
Public Class SysDataDT
    ''' <summary>取得系統資料</summary>
    Public Shared Function GetSysDataDT(Optional ByVal parSysName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        ' The leading comma skips parField, so the default column list, with aliases such as
        ' SysName and TeamName, is always used.
        strSql = SysCode.GetSysDataSql(, parSysName, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary> 取得使用者資料設定-DataTable </summary>
    Public Shared Function GetBaseUserDT(Optional ByVal parField As String = Nothing, Optional ByVal parUserNo As String = Nothing, Optional ByVal parUserID As String = Nothing, Optional ByVal parUserName As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parTeamID As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        strSql = SysCode.GetBaseUserSql(parField, parUserNo, parUserID, parUserName, parStaffID, parTeamID, parDepCode, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary> 查詢-基本選單明細檔 </summary>
    Public Shared Function GetMenuBaseDT(Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        strSql = SysCode.GetMenuBaseSql(parField, parID, parName, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary> 群組主檔 </summary>
    Public Shared Function GetSysGroupNameDT(Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parCn As SqlConnection = Nothing) As DataTable
        Dim strSql As String
        strSql = SysCode.GetSysGroupNameSql(parField, parID, parName, parWhereTxt, parOrderTxt)
        ' The caller's parCn is forwarded ByRef in the slot that most other methods here fill with
        ' Nothing.
        Return GetDbTable(strSql, Nothing, parCn, Nothing, -1)
    End Function

    ''' <summary> 群組權限檔 </summary>
    Public Shared Function GetSysGroupDataDT(Optional ByVal parField As String = Nothing, Optional ByVal parGroupID As String = Nothing, Optional ByVal parUnitID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        strSql = SysCode.GetSysGroupDataSql(parField, parGroupID, parUnitID, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary> 查詢-使用者權限(sysGroupName) 與業務員資料(BWKM)  </summary>
    Public Shared Function GetUserPowerDT(Optional ByVal parField As String = Nothing, Optional ByVal parDepID As String = Nothing, Optional ByVal parMonth As String = Nothing, Optional ByVal parGroupID As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parLoginID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parCn As SqlConnection = Nothing) As DataTable

        Dim strSelect As String
        strSelect = SysCode.GetUserPowerSql(parField, parDepID, parMonth, parGroupID, parStaffID, parLoginID, parWhereTxt, parOrderTxt)
        ' As in GetSysGroupNameDT, the caller's connection is forwarded ByRef.
        Return GetDbTable(strSelect, Nothing, parCn, Nothing, -1)
    End Function

    ''' <summary> 選單產生程式 </summary>
    Public Shared Function GetMenuDT(Optional ByVal parField As String = Nothing, Optional ByVal parStaffID As String = Nothing, Optional ByVal parLoginID As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        strSql = SysCode.GetMenuSql(parField, parStaffID, parLoginID, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary> 取得選單類型 </summary>
    Public Shared Function GetMenuModeDT(ByVal parMenuID As String, Optional ByVal parUserID As String = Nothing) As SortedList
        Dim sqlCmd As New SqlClient.SqlCommand

        With sqlCmd
            ' The menu number reaches the query only through the parameter added below, not
            ' through the builder's text.
            .CommandText = SysCode.GetMenuModeSql(parMenuID)
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parMenuID", parMenuID))
            End With
        End With

        ' Whatever GetDbRow returns is handed back as the SortedList. The Catch rethrows, and
        ' Finally runs whether the read succeeds or throws.
        Try : Return GetDbRow(sqlCmd, Nothing, Nothing, -1)
        Catch ex As Exception : Throw ex
        Finally
            ' Parameters are cleared before Dispose, so they are detached from this command.
            sqlCmd.Parameters.Clear()
            sqlCmd.Dispose()
        End Try
    End Function

    ''' <summary> 取得選單類型 </summary>
    Public Shared Function GetMenuModeValue(ByVal parMenuID As String) As String
        Dim sqlCmd As New SqlClient.SqlCommand

        With sqlCmd
            ' The builder is called without an argument; the value is bound through @parMenuID
            ' just below.
            .CommandText = SysCode.GetMenuModeSql()
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parMenuID", parMenuID))
            End With
        End With

        Try
            Dim mySort As New SortedList
            Dim sr = GetDbRow(sqlCmd, Nothing, Nothing, -1)
            ' & "" turns Nothing or DBNull into "". The result is Nothing when no menu number is
            ' found, "" when the mode is empty or null, and otherwise the mode text.
            If sr("PK_mnuNo") & "" <> "" Then
                If sr("mnuMode") & "" = "" Then
                    Return ""
                Else
                    Return sr("mnuMode") & ""
                End If
            End If

            Return Nothing
        Catch ex As Exception : Throw ex
        Finally
            sqlCmd.Parameters.Clear()
            sqlCmd.Dispose()
        End Try
    End Function

    ''' <summary> 登入檢查 </summary>
    Public Shared Function CheckLogin(ByVal parUserID As String, ByVal parUserPass As String, Optional ByVal parCheckKind As String = "1", Optional ByVal parCheckPassWord As Boolean = True) As DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim strSelect As String

        ' Returns the login fields plus team and department names; the left joins keep users whose
        ' codes have no match.
        strSelect = "SELECT  PK_usrNo, usrAlias, usrPwd, usrName, usrUserID, payKind, payCode, usrTel " & _
                    " , usrEmail, usrGroup, usrLevel, usrLoginDTime, usrLogoutDTime, usrDefYear " & _
                    " , usrDefMonth, usrTeamCode, usrPrnPath, usrAgentUsrNo, usrAgentSDate " & _
                    " , usrAgentEDate, usrStateKind, CreateDTime, CreateUser, ModifyDTime " & _
                    " , ModifyUser , T.teaName, BU.depCode,  WD.dptName As DepName " & _
                    " FROM sysBaseUser BU " & _
                    " Left Join codTeamName T On BU.usrTeamCode = T.teaCode Left Join codDepartName WD On WD.dptCode=BU.depCode " & vbCrLf & _
                    " Where  1=1 "

        ' When parCheckPassWord is False the password clause is left out, so the match uses the
        ' identifier alone.
        If parCheckPassWord Then strSelect &= " And usrPwd =@parUsrPwd "
        ' parCheckKind picks the identifier column: "0" uses usrAlias, "1" (the default) uses
        ' usrUserID, and any other value uses payCode.
        If parCheckKind = "0" Then
            strSelect &= " And usrAlias =@parUserID "
        ElseIf parCheckKind = "1" Then
            strSelect &= " And usrUserID =@parUserID "
        Else
            strSelect &= " And payCode =@parUserID "
        End If

        With sqlCmd
            .CommandText = strSelect
            With .Parameters
                ' Both values are bound as parameters rather than spliced into the text.
                ' @parUsrPwd is added even when its clause was skipped above.
                .Add(New SqlClient.SqlParameter("@parUsrPwd", parUserPass))
                .Add(New SqlClient.SqlParameter("@parUserID", parUserID))
            End With
        End With

        ' Every matching row is returned, and callers decide what zero or several rows mean.
        Return GetDbTable(sqlCmd, Nothing, Nothing, -1)
    End Function
End Class
