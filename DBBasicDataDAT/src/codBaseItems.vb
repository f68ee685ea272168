Imports ToolsFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Holds the lookups on codBaseItems, where every row belongs to a kind (bakCode) and carries a
''' code and a name within that kind.
''' </summary>
Public Class codBaseItems

    ''' <summary>
    ''' 获取单个的基础数据表数据表
    ''' </summary>
    Public Shared Function GetBaseItemsDT(ByVal parBasKind As String, Optional ByVal parCode As String = Nothing, _
                                       Optional ByVal parName As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String
        ' The SQL comes from GetBaseItemsSql with the same arguments, so the table returned here
        ' matches exactly the query that method builds; GetDbTable then runs it.
        strSql = GetBaseItemsSql(parBasKind, parCode, parName, parStopDate, parSelectTxt, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql)
    End Function

    ''' <summary>
    ''' 获取单个的基础数据表SQL语句
    ''' </summary>
    Public Shared Function GetBaseItemsSql(ByVal parBasKind As String, Optional ByVal parCode As String = Nothing, _
                                       Optional ByVal parName As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSql As String
        ' VB compares a String with Nothing as if Nothing were an empty string, so an empty
        ' parSelectTxt also gets the default columns; the same test applies to every optional text
        ' argument below.
        If parSelectTxt <> Nothing Then
            ' Text containing "select" anywhere, in any letter case, becomes the whole select
            ' clause. Text starting with a comma goes after Select *, e.g. ", baiName" gives "
            ' Select * , baiName". Any other text gets "Select" put in front.
            If LCase(parSelectTxt).IndexOf("select") >= 0 Then
                strSql = parSelectTxt & vbCrLf
            ElseIf Trim(parSelectTxt).IndexOf(",") = 0 Then
                strSql = " Select * " & parSelectTxt & vbCrLf
            Else
                strSql = " Select " & parSelectTxt & vbCrLf
            End If
        Else
            ' The default code column joins kind and code with a colon, e.g. kind A and code 01
            ' give biaCode A:01.
            strSql = " Select bakCode +':' + baiCode As biaCode, baiName " & vbCrLf
        End If
        strSql = strSql & " From codBaseItems " & vbCrLf
        ' The kind filter is applied on every call. Single quotes in each literal are doubled so
        ' the value stays inside its SQL string.
        strSql = strSql & " Where 1=1 And bakCode='" & Replace(parBasKind, "'", "''") & "'"
        If parCode <> Nothing Then
            strSql = strSql & " And  baiCode = '" & Replace(parCode, "'", "''") & "' "
        End If
        If parName <> Nothing Then
            strSql = strSql & " And  baiName Like '%" & Replace(parName, "'", "''") & "%' "
        End If
        If parWhereTxt <> Nothing Then
            ' Appended raw right after the previous condition, so the text must start with its own
            ' And.
            strSql = strSql & parWhereTxt
        End If
        Dim tmpCreateBeginDate, tmpCreateEndDate As String
        ' The stop date is widened to its whole calendar month. An item counts if it was created
        ' by the month's last day and is either not stopped (baiStopFlag not 1) or stopped after
        ' the month's first day. In month 2 of a leap year Y the window runs from Y/2/1 to Y/2/29.
        ' If the converted text is not a date, CDate throws.
        If parStopDate <> Nothing Then
            parStopDate = WebDateFun.StrToDate(parStopDate) & ""
            tmpCreateBeginDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/1"
            tmpCreateEndDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/" & _
                Date.DaysInMonth(CDate(parStopDate).Year, CDate(parStopDate).Month)
            strSql = strSql & " AND (ISNULL(baiCreateDate,'')<='" & tmpCreateEndDate & "' AND ( ISNULL(baiStopFlag,'')<>'1' OR baiStopDate >'" & tmpCreateBeginDate & "')) "
        End If
        strSql = strSql & vbCrLf & " Order By "
        If parOrderTxt <> Nothing Then
            strSql = strSql & parOrderTxt
        Else
            ' The default order sorts by the first selected column, then the second.
            strSql = strSql & " 1 ,2 "
        End If
        Return strSql
    End Function


End Class
