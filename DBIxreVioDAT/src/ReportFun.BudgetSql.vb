' Builds the text of a SQL Server query that totals budget amounts from bgtBudget: yearly amounts,
' or monthly amounts from bgtMonth when a month range is asked for. GetBudgetSQL assembles the
' statement by string concatenation. Its optional arguments decide which joins and WHERE clauses
' appear, while the filter values stay as @ parameters that the caller must bind when running the
' command. Only the integer arguments (year, months and levels) are written into the text
' directly. The returned text ends after its WHERE clause, so a caller can append GROUP BY or
' ORDER BY.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports ToolsFun
Imports DB.BasicData
Imports DB.BasicData.DAT
Imports DB.DbSum.DAT

Partial Public Class ReportFun


    Public Shared Function GetBudgetSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1,
                                        Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0,
                                        Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing,
                                        Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing,
                                        Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal JoinMainSetFlag As Boolean = False,
                                        Optional ByVal OwnDataKind As Integer = 0, Optional ByVal plnLevel As Integer = 0, Optional ByVal oulLevel As Integer = 0, Optional ByVal teaLevel As Integer = 0) As String

        Dim sqlCmd As String = ""

        sqlCmd = "SELECT " + vbNewLine
        ' A SelectField without a leading comma replaces the whole select list, so it must carry
        ' its own aggregate. One that starts with a comma is appended after the Val total as extra
        ' columns.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            sqlCmd += SelectField
        Else
            ' Any month argument of 0 or more switches the total to the monthly amount. The
            ' default -1 for both months keeps the yearly bgtMoney.
            If SMonth >= 0 OrElse EMonth >= 0 Then
                sqlCmd += " SUM(bgtmMoney) as Val "
            Else
                sqlCmd += " SUM(bgtMoney) as Val "
            End If
            If SelectField <> Nothing Then
                sqlCmd += vbNewLine + SelectField + vbNewLine
            End If
        End If

        sqlCmd += " FROM "
        sqlCmd += " bgtBudget B " + vbNewLine

        ' The month bounds sit in the ON clause of an outer join, so they limit which month rows
        ' attach, not which budget rows pass. Budget rows with no month in range give NULL, which
        ' SUM ignores. A month of 0 joins the table without adding a bound.
        If SMonth >= 0 OrElse EMonth >= 0 Then
            sqlCmd += " LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo " + vbNewLine

            ' The year text is acmYear plus 1911, so acmYear 112 with SMonth 3 passes '2023' and
            ' '2023/3/01'. The lower bound is the month of the date that fn_GetBudgetDate returns.
            If SMonth > 0 Then
                sqlCmd += "AND BM.bgtmMonth>= Month(dbo.fn_GetBudgetDate('" + CStr(acmYear + 1911) + "','" + CStr(acmYear + 1911) + "/" + CStr(SMonth) + "/01','S'))" + vbNewLine
            End If

            If EMonth > 0 Then
                sqlCmd += "AND BM.bgtmMonth<= Month(dbo.fn_GetBudgetDate('" + CStr(acmYear + 1911) + "','" + CStr(acmYear + 1911) + "/" + CStr(EMonth) + "/01','E'))" + vbNewLine
            End If

        End If

        If JoinMainSetFlag = True Then
            sqlCmd += " LEFT OUTER JOIN bgtBudgetSet BS ON B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo " + vbNewLine
        End If

        ' Each date and year condition ends with AND, because the bracketed group built next
        ' always follows and completes the expression.
        sqlCmd += " WHERE " + vbNewLine
        If SDate <> Nothing Then
            sqlCmd += " B.bgtDate>=@SDate AND " + vbNewLine
        End If
        If EDate <> Nothing Then
            sqlCmd += " B.bgtDate<=@EDate AND " + vbNewLine
        End If

        If acmYear > 0 Then
            sqlCmd += " B.bgtYear=@acmYear AND " + vbNewLine
        End If

        '計畫、科目、單位、所屬計畫主管
        sqlCmd += " ((" '計畫
        ' OwnDataKind picks which groups count. With 1, only the exact group below is used. With
        ' 2, rows must fail the exact group and pass the prefix group, which leaves only
        ' lower-level rows. With any other value, rows may pass either group.
        If OwnDataKind = 2 Then
            sqlCmd += " NOT "
        End If

        sqlCmd += "(1=1 " + vbNewLine
        ' @acvOutlayYear of 0 makes NULLIF yield NULL, and the comparison then matches the row's
        ' own outlay year (or bgtYear), so any year passes. The year condition is added only when
        ' a biz, plan or outlay code is given.
        If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" + vbNewLine
        End If

        ' In the exact group, a given code is matched with LIKE against the parameter as-is. A
        ' code not given must be empty on the row. So plnPlanCode "A1" alone matches only rows
        ' with plan "A1" and every other code blank.
        If plnPlanCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtPlanCode, '')  = ''" + vbNewLine
        End If
        ' The subquery yields -1 when the plan code's level range in codPlanCode misses plnLevel,
        ' and NULL otherwise. ISNULL(...,0)=0 then keeps in-range codes and codes with no entry.
        ' Example: plnLevel 2 with Z.plnLevel 1 and no plnLevelEnd gives 1<2, so -1 and the row is
        ' dropped. With plnLevelEnd 3, the row is kept.
        If plnLevel > 0 Then
            sqlCmd += " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.plnLevel>" + CStr(plnLevel) + " OR ISNULL(Z.plnLevelEnd,Z.plnLevel)<" + CStr(plnLevel) + " THEN -1 END) FROM codPlanCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.plnPlanCode = B.bgtPlanCode),0)=0 " + vbNewLine
        End If

        If oulOutlayCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtOutlayCode, '') = ''" + vbNewLine
        End If
        If oulLevel > 0 Then
            sqlCmd += " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.oulLevel>" + CStr(oulLevel) + " OR ISNULL(Z.oulLevelEnd,Z.oulLevel)<" + CStr(oulLevel) + " THEN -1 END) FROM codOutlayCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.oulOutlayCode = B.bgtOutlayCode),0)=0 " + vbNewLine
        End If

        ' The budget unit reads bgtDepCode and falls back to bgtWorkUnitNo. The work unit below
        ' reads them in the reverse order.
        If acmBgtUnitNo <> Nothing Then
            sqlCmd += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" + vbNewLine
        End If

        If acmWorkUnitNo <> Nothing Then
            sqlCmd += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" + vbNewLine
        End If

        If acmTeaCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtTeaCode, '')  = ''" + vbNewLine
        End If

        ' A row whose team has another level in codTeamName is dropped. A row whose team code is
        ' not found there falls back to teaLevel itself and passes. Like the plan and outlay level
        ' checks, this applies only inside the exact group.
        If teaLevel > 0 Then
            sqlCmd += " AND ISNULL((SELECT TOP 1 Z.teaLevel FROM codTeamName Z WHERE Z.teaCode = B.bgtTeaCode)," + CStr(teaLevel) + ")=" + CStr(teaLevel) + " " + vbNewLine
        End If

        If acvBgtSourceCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(@acvBgtSourceCode,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" + vbNewLine
        End If

        If acvAccKind <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(@acvAccKind,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtAccKind, '')  = ''" + vbNewLine
        End If

        If acvBizCode <> Nothing Then
            sqlCmd += "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')" + vbNewLine
        Else
            sqlCmd += "  AND ISNULL(B.bgtBizCode, '')  = ''" + vbNewLine
        End If
        sqlCmd += " )" + vbNewLine

        ' OwnDataKind 1 adds no connector, because the prefix group below is skipped entirely.
        If OwnDataKind = 2 Then
            sqlCmd += " AND  " + vbNewLine
        ElseIf OwnDataKind = 1 Then
        Else
            sqlCmd += " OR" + vbNewLine
        End If
        ' The prefix group matches rows whose given codes start with the parameter, so they sit at
        ' or below the requested code. Codes that are not given are unrestricted here, unlike in
        ' the exact group.
        If OwnDataKind <> 1 Then
            sqlCmd += " (1=1 " + vbNewLine

            If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" + vbNewLine
            End If

            If plnPlanCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" + vbNewLine
            End If

            If oulOutlayCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" + vbNewLine
            End If

            If acmBgtUnitNo <> Nothing Then
                sqlCmd += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')   LIKE ISNULL(@acmBgtUnitNo,'')+'%'" + vbNewLine
            End If

            If acmWorkUnitNo <> Nothing Then
                sqlCmd += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" + vbNewLine
            End If

            If acmTeaCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" + vbNewLine
            End If

            ' Source code and account kind are not prefix-matched: an empty parameter becomes '%'
            ' and matches anything, and otherwise the parameter is used as the pattern.
            If acvBgtSourceCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" + vbNewLine
            End If

            If acvAccKind <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" + vbNewLine
            End If

            If acvBizCode <> Nothing Then
                sqlCmd += "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" + vbNewLine
            End If

            ' Only rows with bgtIndepFlag empty or '0', or '2' under the condition below, enter
            ' the prefix group. Any other flag value keeps a row out of it.
            sqlCmd += "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" + vbNewLine
            ' A row flagged '2' counts only when no other in-scope row BZ covers it. BZ must fall
            ' under the same date, year and code filters, have a different key combination, and
            ' have codes that are prefixes of this row's codes.
            sqlCmd += "      OR (ISNULL(B.bgtIndepFlag,'0')='2' AND NOT EXISTS" + vbNewLine
            sqlCmd += "          (SELECT * FROM bgtBudget BZ" + vbNewLine
            sqlCmd += "           WHERE 1=1 " + vbNewLine
            If SDate <> Nothing Then
                sqlCmd += "             AND BZ.bgtDate>=@SDate " + vbNewLine
            End If

            If EDate <> Nothing Then
                sqlCmd += "             AND BZ.bgtDate<=@EDate " + vbNewLine
            End If

            If acmYear > 0 Then
                sqlCmd += "             AND BZ.bgtYear=@acmYear " + vbNewLine
            End If

            If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" + vbNewLine
            End If

            If plnPlanCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" + vbNewLine
            End If

            If oulOutlayCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" + vbNewLine
            End If

            If acmBgtUnitNo <> Nothing Then
                sqlCmd += "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')+'%'" + vbNewLine
            End If

            If acmWorkUnitNo <> Nothing Then
                sqlCmd += "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" + vbNewLine
            End If

            If acmTeaCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" + vbNewLine
            End If

            If acvBgtSourceCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" + vbNewLine
            End If

            If acvAccKind <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" + vbNewLine
            End If

            If acvBizCode <> Nothing Then
                sqlCmd += "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" + vbNewLine
            End If

            ' Rows with the very same key combination, including the row itself, are ruled out as
            ' covering rows, so a '2' row is never hidden by itself or its duplicates.
            sqlCmd += "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" + vbNewLine
            sqlCmd += "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" + vbNewLine
            sqlCmd += "                     )" + vbNewLine
            ' A covering row with empty kind matches any kind. One with outlay year NULL or 0
            ' matches any outlay year, because the comparison falls back to this row's own year.
            sqlCmd += "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" + vbNewLine
            ' The appended '%' makes each BZ code a prefix pattern. BZ plan "A1" covers this row's
            ' "A1", "A12" and "A1B".
            sqlCmd += "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" + vbNewLine
            sqlCmd += "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" + vbNewLine
            sqlCmd += "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" + vbNewLine
            sqlCmd += "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" + vbNewLine
            sqlCmd += "         ))" + vbNewLine
            sqlCmd += "     )" + vbNewLine
            sqlCmd += " )"
        End If

        ' These two brackets close the pair opened before the exact group, so both groups form one
        ' condition after the date and year filters.
        sqlCmd += ")) " + vbNewLine

        Return sqlCmd
    End Function


End Class
