' Builds, without running it, a SQL query string that totals budget movements from bgtBudget per
' budget key, optionally limited to a year and a date range. An inner query classifies each row's
' bgtMoney into amount columns by source code and kind, and can add allocation sums from bgtMonth.
' An outer query groups those rows by the key columns and sums each amount column. Kind chooses
' which amount columns appear: 1 gives supplementary and transfer totals, 2 gives transfer inflow
' and outflow with a memo, and 3 or more gives both. EMonth and BMonth are resolved before either
' query is built, so both queries always add the same optional month columns.
Partial Public Class ReportFun

    '取得截至目前為止之流入流出，含上層資訊(例：除 卅九年度人事行政費 外，只要是卅九年度都要)
    Public Shared Function _GetBudgetTmpSQL(ByVal acmYear As Integer, Optional ByVal EDate As String = "", Optional ByVal SDate As String = "", Optional ByVal EMonth As Integer = 0, Optional ByVal BMonth As Integer = 0, Optional ByVal Kind As Integer = 1, Optional ByVal GroupDateFlag As Boolean = False) As String
        '卡上層
        Dim _SQL As String = ""
        ' 上層 applies only to rows whose bgtIndepFlag is '2'. It counts rows in the same year that
        ' differ from this row on at least one key but whose codes are prefixes of this row's
        ' codes. A null or empty kind, source or account kind on the other row, or an outlay year
        ' of 0, matches anything.
        _SQL = "SELECT (CASE WHEN ISNULL(B.bgtIndepFlag,'0')='2' " & _
        " THEN" & vbCrLf & _
        "          ISNULL((SELECT count(*) FROM bgtBudget BZ" & vbCrLf & _
        "           WHERE BZ.bgtYear= B.bgtYear" & vbCrLf & _
        "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf & _
        "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf & _
        "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf & _
        "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf & _
        "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf & _
        "                     )" & vbCrLf & _
        "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf & _
        "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf & _
        "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf & _
        "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf & _
        "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf & _
        "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf & _
        "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf & _
        "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf & _
        "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf & _
        "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf & _
        "         )" & vbCrLf & _
        "         ,0)" & vbCrLf & _
        "         ELSE 0 END) as 上層" & vbCrLf

        ' Rows with a source code in this list, and a kind outside 1, 2 and 4, count as original
        ' budget.
        _SQL = _SQL & " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) as 預算金額" & vbCrLf
        ' Kind 0 or a negative Kind adds neither optional block, leaving only 預算金額.
        If Kind = 1 OrElse Kind >= 3 Then
            _SQL = _SQL & " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 預備金或追加減預算金額" & vbCrLf & _
        " ,(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END) AS 流入流出金額" & vbCrLf
        End If
        If Kind = 2 OrElse Kind >= 3 Then
            ' Outflows are negated so both columns hold positive amounts, and the memo falls back
            ' to the matching bgtBudgetSet memo when bgtMemo is empty.
            _SQL = _SQL & " ,(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) as 原預算之流入" & vbCrLf & _
        " ,(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END) as 原預算之流出" & vbCrLf & _
        " ,(CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN (CASE WHEN NULLIF(bgtMemo,'') IS NULL THEN (SELECT TOP 1 BS.bgsMemo FROM bgtBudgetSet BS WHERE B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo) ELSE bgtMemo END) END) as 流入流出說明"
        End If
        '如果有指定只要查哪一月份, 則屆時便可再追加過濾
        '累計分配數
        If EMonth = -1 Then
            ' If EDate cannot be parsed, EMonth stays -1 and the allocation column is left out.
            Try
                EMonth = Month(CDate(EDate)) '匯入當年度之資料, EDate帶當年度今日日期
            Catch
            End Try
            If EMonth > 12 Then EMonth = 0
        End If
        If EMonth > 0 Then
            ' Sums the monthly allocations for the same year and budget number, excluding kinds 1
            ' and 2.
            _SQL = _SQL & "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf & _
        "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo "
            ' An EMonth of 12 or more adds no month filter, so every month is summed; for example,
            ' EMonth 3 sums months 1 to 3.
            If EMonth < 12 AndAlso EMonth > 0 Then _SQL = _SQL & " AND BM.bgtmMonth<=" & EMonth
            _SQL = _SQL & "         ),0) ELSE 0 END) as 累計分配數" & vbCrLf
        End If
        '分配數(某月一段時間)
        If BMonth = -1 Then
            ' Reusing the resolved EMonth makes the monthly figure cover the last month of the
            ' running total.
            If EMonth > 0 Then '在取累計分配數時, 有指出 EMoth, 
                BMonth = EMonth
            Else
                Try
                    BMonth = Month(CDate(EDate)) '匯入當年度之資料, EDate帶當年度今日日期
                Catch
                End Try
                If BMonth > 12 Then BMonth = 0
            End If
        End If
        If BMonth > 0 Then
            _SQL = _SQL & "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf & _
        "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo"
            ' BMonth 5 sums only month 5, and a value above 12 sums all months.
            If BMonth <= 12 AndAlso BMonth > 0 Then _SQL = _SQL & " AND BM.bgtmMonth=" & BMonth
            _SQL = _SQL & "        ),0) ELSE 0 END) as 月分配數" & vbCrLf
        End If
        ' Department and work unit each fall back to the other, so grouping still pairs rows where
        ' only one of the two is filled.
        _SQL = _SQL & "  ,bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '') as bgtDepCode,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '') as bgtWorkUnitNo " & vbCrLf & _
        "  ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag,bgtDate,bgtMoney" & vbCrLf
        _SQL = _SQL & "FROM   bgtBudget B" & vbCrLf
        If acmYear > 0 Then
            _SQL = _SQL & "WHERE B.bgtYear=" & acmYear & vbCrLf
        Else '沒有指定的話, 也沒有年度, 則要判斷有沒有設定日期
            ' With no year and no dates there is no WHERE clause at all. With dates, WHERE 1=1
            ' lets the date conditions below start with AND.
            If EDate = "" AndAlso SDate = "" Then
            Else
                _SQL = _SQL & "WHERE 1=1 "
            End If
        End If
        If EDate <> "" Then
            ' Dates are compared as text, with single quotes doubled so the value stays inside the
            ' literal.
            _SQL = _SQL & " AND B.bgtDate<='" & Replace(EDate, "'", "''") & "'" & vbCrLf
        End If
        If SDate <> "" Then
            _SQL = _SQL & " AND B.bgtDate>='" & Replace(SDate, "'", "''") & "'" & vbCrLf
        End If

        ' The outer query must list exactly the optional columns the inner query produced, so it
        ' repeats the same Kind and month tests.
        Dim _SQLGroup As String = ""
        _SQLGroup = "SELECT bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo " & _
            ",bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag" & vbCrLf & _
            "                ,MAX(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,SUM(上層) as 上層"
        _SQLGroup = _SQLGroup & ",ISNULL(SUM(預算金額),0) as 預算金額"
        If Kind = 1 OrElse Kind >= 3 Then
            _SQLGroup = _SQLGroup & ",ISNULL(SUM(預備金或追加減預算金額),0) as 預備金或追加減預算金額,ISNULL(SUM(流入流出金額),0) as 流入流出金額" & vbCrLf
        End If
        If Kind = 2 OrElse Kind >= 3 Then
            _SQLGroup = _SQLGroup & ",ISNULL(SUM(原預算之流入),0) as 原預算之流入,ISNULL(SUM(原預算之流出),0) as 原預算之流出,ISNULL(MAX(流入流出說明),'') as 流入流出說明" & vbCrLf
        End If
        ' This test uses the resolved EMonth and BMonth values, not the -1 passed in, which keeps
        ' the outer query in step with the inner one.
        If EMonth > 0 Then _SQLGroup = _SQLGroup & ",ISNULL(SUM(累計分配數),0) as 累計分配數" & vbCrLf
        If BMonth > 0 Then _SQLGroup = _SQLGroup & ",ISNULL(SUM(月分配數),0) as 月分配數" & vbCrLf
        _SQLGroup = _SQLGroup & "FROM (" & vbCrLf & _
                                _SQL & _
                                ") EV" & vbCrLf & _
                                "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag"
        ' Grouping by date as well gives one row per date within each key, instead of one row per
        ' key holding the latest date.
        If GroupDateFlag Then _SQLGroup = _SQLGroup & ",bgtDate"
        ' The caller runs or embeds the string; acmYear and the months are inserted as numbers,
        ' not parameters.
        Return _SQLGroup
    End Function

End Class
