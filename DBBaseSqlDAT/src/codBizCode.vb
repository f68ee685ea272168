Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient
Imports ToolsFun
Imports MyDBTools
Public Class codBizCode
    ''' <summary>
    ''' 取得codBizCode SQL
    ''' </summary>
    Public Shared Function GetCodBizCodeSql(ByVal parCodCodeVer As Integer, _
    Optional ByVal parDepCode As String = Nothing, Optional ByVal parBizCode As String = Nothing, _
    Optional ByVal parBizName As String = Nothing, Optional ByVal parJoinFlag As String = ":", _
   Optional ByVal parTableName As String = "codDepBiz", Optional ByVal parStopDate As String = Nothing, _
   Optional ByVal parAddPreviousData As Boolean = False, Optional ByVal parSelectTxt As String = Nothing, _
   Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim vSql As String
        ' VB compares a String with Nothing as if it were "", so an empty join flag also takes the
        ' full column list. With the default ":", codCodeVer 105 and BizCode A01 give the first
        ' column "105:A01".
        If parJoinFlag <> Nothing Then
            vSql = " Select (Convert(varChar, A.codCodeVer) + '" & parJoinFlag.Replace("'", "''") & "' + A.BizCode) as bizCode , A.bizName "
        Else : vSql = " Select A.codCodeVer, A.bizCode, A.bizName, A.bizAliasNo, " & _
                 "A.bizAliasName, A.bizCreateDate, A.bizStopFlag, bizStopDate "
        End If
        vSql &= "   From  codBizName  A  Where 1=1 "
        ' A zero version is replaced by WebDateFun.GetWorkCYear(). The same value is then used in
        ' the department subquery below.
        If parCodCodeVer = 0 Then parCodCodeVer = WebDateFun.GetWorkCYear()
        vSql &= " and codCodeVer =" & parCodCodeVer
        If parDepCode <> Nothing Then
            ' Keeps only business codes linked to the department in parTableName for the same
            ' version. Single quotes in text values are doubled here and below, so each value
            ' stays inside its SQL literal.
            vSql &= " and A.BizCode in (Select dpzBizCode From " & parTableName & " Where dpzDepCode ='" & _
                parDepCode.Replace("'", "''") & "' and codCodeVer =" & parCodCodeVer & ") "
        End If


        If parBizCode <> Nothing Then
            vSql &= " and BizCode ='" & parBizCode.Replace("'", "''") & "' "
        End If
        If parBizName <> Nothing Then
            ' This is a prefix match: the name must start with parBizName.
            vSql &= " and BizName like '" & parBizName.Replace("'", "''") & "%'"
        End If
        If parStopDate <> Nothing Then '停用
            Dim vStartDate, vEndDate As String
            ' Only the year and month of parStopDate count, and the window is that whole month. A
            ' March value gives strings ending in /3/1 and /3/31, and DaysInMonth gives 29 for a
            ' leap-year February. CDate throws if the text is not a date.
            vStartDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/1"

            vEndDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/" & _
                System.DateTime.DaysInMonth(CDate(parStopDate).Year, CDate(parStopDate).Month)

            ' A code is kept if it was created by the month's last day (a NULL create date is
            ' compared as '') and it is either not flagged '1' or its stop date falls after the
            ' month's first day.
            vSql &= " AND (ISNULL( bizCreateDate,'')<='" & vEndDate & "' AND ( ISNULL(bizStopFlag,'')<>'1' OR bizStopDate>'" & _
                vStartDate & "')) "
        End If
        '，纳入起始年月(bizCreateDate)
        '结束年月，转入停用科目的年月(bizStopDate,bizStopFlag='1')
        If parWhereTxt <> Nothing Then vSql &= parWhereTxt
        vSql &= " Order By "
        ' By default the result is ordered by the first two selected columns: bizCode and bizName
        ' with a join flag, or codCodeVer and bizCode without one.
        If parOrderTxt <> Nothing Then vSql &= parOrderTxt Else vSql &= " 1,2 "
        Return vSql
    End Function

    Public Shared Function GetDepBizSql(ByVal parCodCodeVer As Integer, _
   Optional ByVal parDepCode As String = Nothing, Optional ByVal parBizCode As String = Nothing, _
   Optional ByVal parTableName As String = "codDepBiz", Optional ByVal parSoptDate As String = Nothing, _
  Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
  Optional ByVal parOrderTxt As String = Nothing) As String
        Dim vSql As String
        If parSelectTxt <> Nothing Then
            ' parSelectTxt replaces the whole column list and must include the leading Select.
            vSql = parSelectTxt
        Else : vSql = " Select A.codCodeVer, A.dpzDepCode , A.dpzBizCode, BD.dptName, W.BizName , " & _
                 "A.dpzCreateDate, A.dpzStopFlag, A.dpzStopDate  "
        End If
        vSql &= " From " & parTableName & " A "
        ' Joins are added only when the column text mentions an alias prefix. "D." also matches
        ' inside "BD.", so the default list gets the department join. IndexOf must be above 0, so
        ' a prefix at position 0 adds no join.
        If vSql.IndexOf("D.") > 0 Then vSql &= " Left Join codDepartName BD On  BD.dptCode= A.dpzDepCode "
        If vSql.IndexOf("W.") > 0 Then vSql &= " Left Join codBizName W On  W.BizCode= A.dpzBizCode and W.codCodeVer=A.codCodeVer "
        If parCodCodeVer = 0 Then parCodCodeVer = WebDateFun.GetWorkCYear()
        vSql &= " Where 1=1 And A.codCodeVer = " & parCodCodeVer & " "
        If parDepCode <> Nothing Then
            vSql &= " and A.dpzDepCode ='" & parDepCode.Replace("'", "''") & "' "
        End If
        If parBizCode <> Nothing Then
            vSql &= " and A.dpzBizCode = '" & parBizCode.Replace("'", "''") & "' "
        End If
        ' The same whole-month window as in GetCodBizCodeSql is applied here to the dpz create and
        ' stop columns.
        If parSoptDate <> Nothing Then '停用
            Dim vStartDate, vEndDate As String
            vStartDate = CDate(parSoptDate).Year & "/" & CDate(parSoptDate).Month & "/1"

            vEndDate = CDate(parSoptDate).Year & "/" & CDate(parSoptDate).Month & "/" & _
                System.DateTime.DaysInMonth(CDate(parSoptDate).Year, CDate(parSoptDate).Month)

            vSql &= " AND (ISNULL( A.dpzCreateDate,'')<='" & vEndDate & "' AND ( ISNULL(A.dpzStopFlag,'')<>'1' OR A.dpzStopDate>'" & _
                vStartDate & "')) "
        End If
        '，纳入起始年月(bizCreateDate)
        '结束年月，转入停用科目的年月(bizStopDate,bizStopFlag='1')
        If parWhereTxt <> Nothing Then vSql &= parWhereTxt
        vSql &= " Order By "
        ' With the default column list, rows are sorted by codCodeVer, dpzDepCode and then
        ' dpzBizCode.
        If parOrderTxt <> Nothing Then vSql &= parOrderTxt Else vSql &= " 1,2, 3 "

        Return vSql
    End Function

    Public Shared Function GetPrviousBizSql() As String

    End Function


End Class
