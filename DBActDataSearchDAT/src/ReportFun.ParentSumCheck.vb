Imports System.Data
Partial Public Class ReportFun
    ''' <summary>
    ''' Returns the parent's budget minus the summed budgets of its distinct child key sets; for
    ''' example, a parent of 1000 with children of 600 and 300 returns 100, and the result goes
    ''' negative when the children are given more than the parent. The counts, totals and, when
    ''' RetCodeFlag is set, the key codes come back through the ByRef arguments.
    ''' </summary>
    Public Shared Function ChkParentSumVal(Optional ByRef acmTeaCode As String = Nothing, _
                                Optional ByRef acvOutlayYear As Integer = 0, _
                                Optional ByRef acvBgtSourceCode As String = Nothing, _
                                Optional ByRef acvAccKind As String = Nothing, _
                                Optional ByRef acmBgtUnitNo As String = Nothing, _
                                Optional ByRef acmWorkUnitNo As String = Nothing, _
                                Optional ByRef acvBizCode As String = Nothing, _
                                Optional ByRef plnPlanCode As String = Nothing, _
                                Optional ByRef oulOutlayCode As String = Nothing, _
                                Optional ByVal acmYear As Integer = 0, _
                                Optional ByVal EDateStr As String = Nothing, _
                                Optional ByVal SDateStr As String = Nothing, _
                                Optional ByVal ChkChildFlag As Boolean = False, _
                                Optional ByRef ParentVal As Double = 0, _
                                Optional ByRef ChildVal As Double = 0, _
                                Optional ByRef ParentCnt As Integer = 0, _
                                Optional ByRef ChildCnt As Integer = 0, _
                                Optional ByVal RetCodeFlag As Boolean = False) As Double
        ' The key arguments are copied before any query runs, and the ChkChildFlag-off branch and
        ' the child lookups below pass these copies. With RetCodeFlag set and ChkChildFlag off,
        ' the end of the function writes back whatever the copies hold then.
        Dim tmpTeaCode As String = acmTeaCode
        Dim tmpOutlayYear As Integer = acvOutlayYear
        Dim tmpBgtSourceCode As String = acvBgtSourceCode
        Dim tmpAccKind As String = acvAccKind
        Dim tmpBgtUnitNo As String = acmBgtUnitNo
        Dim tmpWorkUnitNo As String = acmWorkUnitNo
        Dim tmpBizCode As String = acvBizCode
        Dim tmpPlanCode As String = plnPlanCode
        Dim tmpOutlayCode As String = oulOutlayCode
        Dim tmpSDate As String = Nothing
        Dim tmpEDate As String = Nothing
        Dim mTemp As DataTable
        ' Each date string is converted only when it is supplied. Otherwise Nothing goes to the
        ' queries for that bound. The start string is converted with argument 1 and the end string
        ' with 31.
        If Not SDateStr Is Nothing Then
            tmpSDate = ToolsFun.WebDateFun.StrToDate(SDateStr, 1)
        End If
        If Not EDateStr Is Nothing Then
            tmpEDate = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
        End If
        If ChkChildFlag = False Then
            ' This value survives only when the query below returns DBNull or no row. In that case
            ' ParentCnt is still set to 0, so a nonzero total can sit beside a zero count. The
            ' other branch resets ParentVal to 0 instead.
            ParentVal = GetHaveBgtVal(tmpEDate, tmpSDate, -1, -1, acmYear, tmpTeaCode, tmpOutlayYear, tmpBgtSourceCode, _
                                  tmpAccKind, tmpBgtUnitNo, tmpWorkUnitNo, tmpBizCode, tmpPlanCode, tmpOutlayCode, True, Nothing)
            ' Both sums skip rows whose bgtKind is '1' or '2'. A NULL bgtKind counts as '0', so
            ' those rows are included. Column 0 is the money total and column 1 is the number of
            ' rows counted.
            mTemp = GetBudgetDT(tmpEDate, tmpSDate, -1, -1, acmYear, tmpTeaCode, tmpOutlayYear, tmpBgtSourceCode, _
                                 tmpAccKind, tmpBgtUnitNo, tmpWorkUnitNo, tmpBizCode, tmpPlanCode, tmpOutlayCode _
                              , " SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算,SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 1 ELSE 0 END) AS 數量 " _
                              , False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing)
            ' SUM returns NULL when no row matches, so the DBNull check is what tells "no rows"
            ' apart from a zero total.
            If Not mTemp Is Nothing AndAlso mTemp.Rows.Count > 0 AndAlso Not IsDBNull(mTemp.Rows(0)(0)) Then
                ' A matching row overwrites the GetHaveBgtVal result, so the budget-table total
                ' takes precedence whenever one exists.
                ParentVal = mTemp.Rows(0)(0)
                ParentCnt = mTemp.Rows(0)(1)
            Else
                ParentCnt = 0
            End If
        Else
            ' This branch passes the ByRef arguments directly rather than the copies, and it skips
            ' GetHaveBgtVal. Its parent total therefore comes only from the budget table.
            mTemp = GetBudgetDT(tmpEDate, tmpSDate, -1, -1, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode _
                                 , acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode _
                              , " SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算,SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 1 ELSE 0 END) AS 數量 " _
                              , False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing)
            If Not mTemp Is Nothing AndAlso mTemp.Rows.Count > 0 AndAlso Not IsDBNull(mTemp.Rows(0)(0)) Then
                ParentVal = mTemp.Rows(0)(0)
                ParentCnt = mTemp.Rows(0)(1)
            Else
                ParentVal = 0
                ParentCnt = 0
            End If
        End If
        ' Each child is one distinct combination of key columns, with the same bgtKind exclusion
        ' as the parent totals. Where one of bgtDepCode and bgtWorkUnitNo is NULL, each takes the
        ' other's value. The ORDER BY travels inside the filter argument, so row 0 is the first
        ' key set in that order.
        Dim mChildTemp As DataTable
        mChildTemp = GetBudgetDT(tmpEDate, tmpSDate, -1, -1, acmYear, tmpTeaCode, tmpOutlayYear, tmpBgtSourceCode, _
                                 tmpAccKind, tmpBgtUnitNo, tmpWorkUnitNo, tmpBizCode, tmpPlanCode, tmpOutlayCode _
                             , "DISTINCT bgtTeaCode,bgtBgtSourceCode,bgtAccKind,ISNULL(bgtDepCode,bgtWorkUnitNo) AS bgtDepCode,ISNULL(bgtWorkUnitNo,bgtDepCode) AS bgtWorkUnitNo,bgtOutlayYear,bgtBizCode,bgtPlanCode,bgtOutlayCode " _
                             , False, "ISNULL(bgtKind,'0') NOT IN ('1','2') ORDER BY bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtDepCode,bgtWorkUnitNo,bgtOutlayYear,bgtBizCode,bgtPlanCode,bgtOutlayCode " _
                             , Nothing, Nothing, 2, 0, 0, 0, Nothing)
        ' The total is reset so an incoming ByRef value is never added into the child sum.
        ChildVal = 0
        If Not mChildTemp Is Nothing Then
            ' ChildCnt counts distinct key sets, not budget rows. Two rows sharing every key
            ' column form one child and are totalled once.
            ChildCnt = mChildTemp.Rows.Count
            Dim k As Integer = 0
            Do While k <= mChildTemp.Rows.Count - 1
                ' Each child's budget comes from a separate GetBudgetVal call filtered by that
                ' row's own keys. GetDef supplies Nothing for each key, except acmYear for the
                ' outlay year. For example, key sets totalling 250, 400 and 50 give a ChildVal of
                ' 700.
                ChildVal = ChildVal + GetBudgetVal(tmpEDate, tmpSDate, -1, -1, acmYear, _
                                                  ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtTeaCode"), Nothing), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtOutlayYear"), acmYear), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtBgtSourceCode"), Nothing), _
                                                  ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtAccKind"), Nothing), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtDepCode"), Nothing), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtWorkUnitNo"), Nothing), _
                                                  ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtBizCode"), Nothing), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtPlanCode"), Nothing), ToolsFun.StrFun.GetDef(mChildTemp.Rows(k)("bgtOutlayCode"), Nothing), _
                                                  Nothing, 0, 0, 0, 0)
                k = k + 1
            Loop
        Else
            ' With no child table, ChildVal stays 0, so the result equals ParentVal.
            ChildCnt = 0
        End If
        ' Without RetCodeFlag, the key arguments are never written back, whatever ChkChildFlag is.
        If RetCodeFlag Then
            If ChkChildFlag = False Then
                acmTeaCode = tmpTeaCode
                acvOutlayYear = tmpOutlayYear
                acvBgtSourceCode = tmpBgtSourceCode
                acvAccKind = tmpAccKind
                acmBgtUnitNo = tmpBgtUnitNo
                acmWorkUnitNo = tmpWorkUnitNo
                acvBizCode = tmpBizCode
                plnPlanCode = tmpPlanCode
                oulOutlayCode = tmpOutlayCode
            Else
                ' When there are no children, the ByRef key arguments keep their incoming values.
                If Not mChildTemp Is Nothing AndAlso mChildTemp.Rows.Count > 0 Then
                    ' Only the first child row in the ORDER BY sequence is returned. Any further
                    ' key sets are reflected in ChildCnt and ChildVal but not in these codes.
                    acmTeaCode = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtTeaCode"), Nothing)
                    ' A NULL bgtOutlayYear comes back as acmYear rather than Nothing.
                    acvOutlayYear = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtOutlayYear"), acmYear)
                    acvBgtSourceCode = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtBgtSourceCode"), Nothing)
                    acvAccKind = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtAccKind"), Nothing)
                    ' The child's bgtDepCode is written to acmBgtUnitNo.
                    acmBgtUnitNo = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtDepCode"), Nothing)
                    ' This holds the ISNULL fallback from the child query, so a row with no work
                    ' unit returns its dep code here.
                    acmWorkUnitNo = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtWorkUnitNo"), Nothing)
                    acvBizCode = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtBizCode"), Nothing)
                    plnPlanCode = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtPlanCode"), Nothing)
                    oulOutlayCode = ToolsFun.StrFun.GetDef(mChildTemp.Rows(0)("bgtOutlayCode"), Nothing)
                End If
            End If
        End If
        ' In the ChkChildFlag-off branch, ParentVal may come from GetHaveBgtVal alone. For
        ' example, a GetHaveBgtVal total of 500 with no budget-table rows and children of 200
        ' returns 300, while ParentCnt is 0.
        ChkParentSumVal = ParentVal - ChildVal
    End Function
End Class
