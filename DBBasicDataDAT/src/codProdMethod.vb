Imports ToolsFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Holds the lookups on codProdMethod. GetProdMethodDT only runs what GetProdMethodSql builds.
''' </summary>
Public Class codProdMethod

    ''' <summary>
    ''' 获取单个的基础数据表数据表
    ''' </summary>
    Public Shared Function GetProdMethodDT(Optional ByVal parCode As String = Nothing, _
                                       Optional ByVal parName As String = Nothing, _
                                   Optional ByVal parStopDate As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, _
                                   Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing _
                                       ) As DataTable
        Dim strSql As String
        ' The same arguments go to the builder unchanged, so both methods always describe the same
        ' query.
        strSql = GetProdMethodSql(parCode, parName, parStopDate, parSelectTxt, parWhereTxt, parOrderTxt)
        Return GetDbTable(strSql)
    End Function

    ''' <summary>
    ''' 获取单个的基础数据表SQL语句
    ''' </summary>
    Public Shared Function GetProdMethodSql(Optional ByVal parCode As String = Nothing, _
                                       Optional ByVal parName As String = Nothing, _
                                    Optional ByVal parStopDate As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, _
                                   Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing _
                                       ) As String
        Dim strSql As String
        ' Nothing and an empty string both fail this test, so either one gives the default columns
        ' pcmCode and pcmName.
        If parSelectTxt <> Nothing Then
            ' Text containing "select" in any letter case is used as the full select clause. Text
            ' with a leading comma follows Select *, e.g. ", pcmName" gives " Select * , pcmName".
            ' Any other text is prefixed with "Select".
            If LCase(parSelectTxt).IndexOf("select") >= 0 Then
                strSql = parSelectTxt & vbCrLf
            ElseIf Trim(parSelectTxt).IndexOf(",") = 0 Then
                strSql = " Select * " & parSelectTxt & vbCrLf
            Else
                strSql = " Select " & parSelectTxt & vbCrLf
            End If
        Else
            strSql = " Select pcmCode, pcmName " & vbCrLf
        End If
        strSql = strSql & " From codProdMethod " & vbCrLf
        ' No condition is mandatory here, so calling without arguments returns every row. The
        ' optional filters each begin with And.
        strSql = strSql & " Where 1=1 "
        If parCode <> Nothing Then
            ' An exact code match, with single quotes doubled inside the literal.
            strSql = strSql & " And  pcmCode = '" & Replace(parCode, "'", "''") & "' "
        End If
        If parName <> Nothing Then
            ' The name is matched as a substring, e.g. ab matches xaby.
            strSql = strSql & " And  pcmName Like '%" & Replace(parName, "'", "''") & "%' "
        End If
        If parWhereTxt <> Nothing Then
            ' The raw text must supply its own leading And. It comes before the stop-date clause.
            strSql = strSql & parWhereTxt
        End If
        Dim tmpCreateBeginDate, tmpCreateEndDate As String
        ' The stop date is widened to its calendar month. In month 12 of year Y, rows created by
        ' Y/12/31 and either not stopped (pcmStopFlag not 1) or stopped after Y/12/1 remain. CDate
        ' throws if the converted text is not a date.
        If parStopDate <> Nothing Then
            parStopDate = WebDateFun.StrToDate(parStopDate) & ""
            tmpCreateBeginDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/1"
            tmpCreateEndDate = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/" & _
                Date.DaysInMonth(CDate(parStopDate).Year, CDate(parStopDate).Month)
            strSql = strSql & " AND (ISNULL(pcmCreateDate,'')<='" & tmpCreateEndDate & "' AND ( ISNULL(pcmStopFlag,'')<>'1' OR pcmStopDate >'" & tmpCreateBeginDate & "')) "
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
