' Builds, but does not run, the text of a SQL Server query that sums budget amounts from
' bgtBudget, either yearly or per month through bgtMonth, filtered by date, year and a set of code
' dimensions. The grouped WHERE condition has two blocks: an exact block for rows whose codes
' equal the supplied filters and whose unfiltered codes are blank, and a prefix block for rows
' under the supplied codes, minus some flagged rows that other rows cover. OwnDataKind chooses how
' the two blocks combine. Filter values go in as named parameters such as @SDate and @plnPlanCode,
' which the caller must bind, while the level arguments are written into the text as numbers.
Imports DB.ActBaseSQL.DAT

Partial Public Class ReportFun

  ''' <summary>
  ''' 获取预算执行数据查询主表部分的SQL语句
  ''' </summary>
  ''' <param name="EDate">截止日期</param>
  ''' <param name="SDate">开始日期</param>
  ''' <param name="EMonth">截止月份</param>
  ''' <param name="SMonth">开始月份</param>
  ''' <param name="acmYear">所属年度</param>
  ''' <param name="acmTeaCode">部门(识别子级)</param>
  ''' <param name="acvOutlayYear">支出项目套用年度版本</param>
  ''' <param name="acvBgtSourceCode">资金来源</param>
  ''' <param name="acvAccKind">会计科目种类</param>
  ''' <param name="acmBgtUnitNo">预算部门代码(不识别子级)</param>
  ''' <param name="acmWorkUnitNo">执行部门代码(不识别子级)</param>
  ''' <param name="acvBizCode">业务编码(识别子级)</param>
  ''' <param name="plnPlanCode">项目编码(识别子级)</param>
  ''' <param name="oulOutlayCode">支出经济分类科目编码(识别子级)</param>
  ''' <param name="SelectField">查询的列,必须含逗号打头</param>
  ''' <param name="JoinMainSetFlag">是否连接主设置表</param>
  ''' <param name="OwnDataKind">所属数据种类：0–本期预算；1–本期追加，不含结转；2-以前年度结转</param>
  ''' <param name="plnLevel">项目编码(分级)级次（默认为0）</param>
  ''' <param name="oulLevel">支出经济分类科目编码(分级)级次（默认为0）</param>
  ''' <param name="teaLevel">部门编码(分级)级次（默认为0）</param>
  Public Shared Function GetBudgetSQL( _
  Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
  Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, _
  Optional ByVal acmYear As Integer = Nothing, _
  Optional ByVal acmTeaCode As String = Nothing, _
  Optional ByVal acvOutlayYear As Integer = Nothing, _
  Optional ByVal acvBgtSourceCode As String = Nothing, _
  Optional ByVal acvAccKind As String = Nothing, _
  Optional ByVal acmBgtUnitNo As String = Nothing, _
  Optional ByVal acmWorkUnitNo As String = Nothing, _
  Optional ByVal acvBizCode As String = Nothing, _
  Optional ByVal plnPlanCode As String = Nothing, _
  Optional ByVal oulOutlayCode As String = Nothing, _
  Optional ByVal SelectField As String = Nothing, _
  Optional ByVal JoinMainSetFlag As Boolean = False, _
  Optional ByVal OwnDataKind As Integer = Nothing, _
  Optional ByVal plnLevel As Integer = Nothing, _
  Optional ByVal oulLevel As Integer = Nothing, _
  Optional ByVal teaLevel As Integer = Nothing) As String

    ' A String compared with <> Nothing in VB treats Nothing and "" as equal, so every string
    ' argument passed as an empty string is handled the same as one left out.
    Dim SQL As String = "SELECT " & vbCrLf
    ' A SelectField without a leading comma replaces the whole column list and no SUM is emitted;
    ' one with a leading comma is appended after the SUM column.
    If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
      SQL += SelectField
    Else
      ' A month argument of 0 or more switches to summing monthly amounts; the default of -1 for
      ' both keeps the yearly bgtMoney.
      If SMonth >= 0 OrElse EMonth >= 0 Then
        SQL += " SUM(bgtmMoney) as Val "
      Else
        SQL += " SUM(bgtMoney) as Val "
      End If
      If SelectField <> Nothing Then
        ' No GROUP BY is written here, so extra non-aggregated columns need one appended to the
        ' returned text.
        SQL += vbCrLf & SelectField & vbCrLf
      End If
    End If
    SQL += " FROM "
    SQL += " bgtBudget B " & vbCrLf
    If SMonth >= 0 OrElse EMonth >= 0 Then
      ' The month bounds sit in the ON clause rather than WHERE, so budget rows with no month in
      ' range still come through with a NULL bgtmMoney, which SUM ignores. A value of 0 joins
      ' without that bound; for example SMonth=3 and EMonth=0 keeps months 3 onward.
      SQL += " LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo " & vbCrLf
      If SMonth > 0 Then SQL += "AND BM.bgtmMonth>=@SMonth" & vbCrLf
      If EMonth > 0 Then SQL += "AND BM.bgtmMonth<=@EMonth" & vbCrLf
    End If
    If JoinMainSetFlag Then
      ' BS is joined but not filtered, so its columns matter only through SelectField.
      SQL += " LEFT OUTER JOIN bgtBudgetSet BS ON B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo " & vbCrLf
    End If
    ' Each date and year condition ends in AND, so the grouped condition opened below always
    ' completes the clause.
    SQL += " WHERE " & vbCrLf
    If SDate <> Nothing Then
      SQL += " B.bgtDate>=@SDate AND " & vbCrLf
    End If
    If EDate <> Nothing Then
      SQL += " B.bgtDate<=@EDate AND " & vbCrLf
    End If
    ' acmYear defaults to 0, so the year filter is off unless a positive year is given.
    If acmYear > 0 Then SQL += " B.bgtYear=@acmYear AND " & vbCrLf

    ' Both brackets close together at the very end; between them sit the exact block and then,
    ' depending on OwnDataKind, an OR or an AND with the prefix block.
    SQL += " (("

    ' For kind 2 the exact block is negated and later ANDed with the prefix block, giving rows
    ' under the filtered codes that are not exact matches.
    If OwnDataKind = 2 Then
      SQL += " NOT "
    End If
    SQL += "(1=1 " & vbCrLf
    If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
      ' The outlay-year test is added only when a plan, outlay or business code is filtered; an
      ' @acvOutlayYear of 0 or NULL makes both sides equal, so the test then has no effect.
      SQL += "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
    End If

    If plnPlanCode <> Nothing Then
      ' A supplied code is compared with LIKE but no trailing %, so it matches only that code
      ' unless the value carries its own wildcards; an omitted code requires the column to be
      ' blank.
      SQL += "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtPlanCode, '')  = ''" & vbCrLf
    End If
    ' The subquery yields -1 when the code's level range excludes plnLevel. With plnLevel=2, a
    ' code spanning levels 1 to 3 gives NULL, becomes 0 and is kept, while a code at level 3 gives
    ' -1 and is dropped. A code with no codPlanCode row is kept. This test is only in the exact
    ' block.
    If plnLevel > 0 Then SQL += " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.plnLevel>" & plnLevel & " OR ISNULL(Z.plnLevelEnd,Z.plnLevel)<" & plnLevel & " THEN -1 END) FROM codPlanCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.plnPlanCode = B.bgtPlanCode),0)=0 " & vbCrLf

    If oulOutlayCode <> Nothing Then
      SQL += "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtOutlayCode, '') = ''" & vbCrLf
    End If
    ' Same level test as for plan codes, against codOutlayCode for the row's outlay year.
    If oulLevel > 0 Then SQL += " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.oulLevel>" & oulLevel & " OR ISNULL(Z.oulLevelEnd,Z.oulLevel)<" & oulLevel & " THEN -1 END) FROM codOutlayCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.oulOutlayCode = B.bgtOutlayCode),0)=0 " & vbCrLf

    If acmBgtUnitNo <> Nothing Then
      ' The budget unit falls back to the work unit when bgtDepCode is NULL; the work-unit filter
      ' below uses the reverse fallback.
      SQL += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" & vbCrLf
    End If

    If acmWorkUnitNo <> Nothing Then
      SQL += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" & vbCrLf
    End If

    If acmTeaCode <> Nothing Then
      SQL += "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtTeaCode, '')  = ''" & vbCrLf
    End If
    ' Keeps rows whose department is at exactly teaLevel, and rows whose department has no
    ' codTeamName entry, because ISNULL then substitutes teaLevel itself.
    If teaLevel > 0 Then SQL += " AND ISNULL((SELECT TOP 1 Z.teaLevel FROM codTeamName Z WHERE Z.teaCode = B.bgtTeaCode)," & teaLevel & ")=" & teaLevel & " " & vbCrLf

    If acvBgtSourceCode <> Nothing Then
      SQL += "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(@acvBgtSourceCode,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" & vbCrLf
    End If
    If acvAccKind <> Nothing Then
      SQL += "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(@acvAccKind,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtAccKind, '')  = ''" & vbCrLf
    End If
    If acvBizCode <> Nothing Then
      SQL += "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')" & vbCrLf
    Else
      SQL += "  AND ISNULL(B.bgtBizCode, '')  = ''" & vbCrLf
    End If
    SQL += " )" & vbCrLf

    ' OwnDataKind 1 adds no connector and no prefix block, so only exact matches remain; 0, the
    ' default, or any value other than 1 and 2 ORs the two blocks.
    If OwnDataKind = 2 Then
      SQL += " AND  " & vbCrLf
    Else
      If OwnDataKind <> 1 Then SQL += " OR" & vbCrLf
    End If
    If OwnDataKind <> 1 Then
      ' The prefix block restricts only the supplied dimensions; an omitted code leaves that
      ' column unrestricted instead of requiring it blank.
      SQL += " (1=1 " & vbCrLf
      If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
        SQL += "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
      End If

      ' The trailing % lets a code match itself and every code it prefixes, e.g. plan 01 matches
      ' 01, 0101 and 0102.
      If plnPlanCode <> Nothing Then SQL += "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" & vbCrLf
      If oulOutlayCode <> Nothing Then SQL += "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" & vbCrLf

      If acmBgtUnitNo <> Nothing Then SQL += "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')   LIKE ISNULL(@acmBgtUnitNo,'')+'%'" & vbCrLf
      If acmWorkUnitNo <> Nothing Then SQL += "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" & vbCrLf

      If acmTeaCode <> Nothing Then SQL += "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" & vbCrLf

      ' Source and account kind get no prefix %: a non-empty value must match as given, and a NULL
      ' or empty value becomes % and matches anything.
      If acvBgtSourceCode <> Nothing Then SQL += "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" & vbCrLf
      If acvAccKind <> Nothing Then SQL += "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" & vbCrLf
      If acvBizCode <> Nothing Then SQL += "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" & vbCrLf

      '本期过滤掉本期独有的、并全覆盖的追加指标
      SQL += "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" & vbCrLf
      ' Rows whose bgtIndepFlag is NULL or '0' pass; flag '2' rows pass only when the NOT EXISTS
      ' finds no covering row; any other flag value is excluded from the prefix block.
      SQL += "      OR (ISNULL(B.bgtIndepFlag,'0')='2' AND NOT EXISTS" & vbCrLf
      ' BZ repeats the outer date, year and dimension filters, so only rows inside the same query
      ' range can cover B.
      SQL += "          (SELECT * FROM bgtBudget BZ" & vbCrLf
      SQL += "           WHERE 1=1 " & vbCrLf
      If SDate <> Nothing Then
        SQL += "             AND BZ.bgtDate>=@SDate " & vbCrLf
      End If
      If EDate <> Nothing Then
        SQL += "             AND BZ.bgtDate<=@EDate " & vbCrLf
      End If
      If acmYear > 0 Then SQL += "             AND BZ.bgtYear=@acmYear " & vbCrLf
      If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
        SQL += "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf
      End If
      If plnPlanCode <> Nothing Then SQL += "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" & vbCrLf
      If oulOutlayCode <> Nothing Then SQL += "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" & vbCrLf

      If acmBgtUnitNo <> Nothing Then SQL += "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')+'%'" & vbCrLf
      If acmWorkUnitNo <> Nothing Then SQL += "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" & vbCrLf

      If acmTeaCode <> Nothing Then SQL += "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" & vbCrLf

      If acvBgtSourceCode <> Nothing Then SQL += "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" & vbCrLf
      If acvAccKind <> Nothing Then SQL += "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" & vbCrLf
      If acvBizCode <> Nothing Then SQL += "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" & vbCrLf

      ' BZ must differ from B in at least one dimension, so a row never covers itself.
      SQL += "             AND NOT (" & _
             "ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf & _
             "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf & _
             "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf & _
             "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf & _
             "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf & _
             "                     )" & vbCrLf
      ' The remaining tests make BZ an ancestor of B: each BZ code is a prefix of B's, and a blank
      ' kind, source or account kind, or a zero outlay year, in BZ matches anything. For example,
      ' B with plan 0101 is covered by an otherwise equal BZ with plan 01, so B is dropped.
      SQL += "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf
      SQL += "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
      SQL += "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf
      SQL += "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf
      SQL += "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf
      SQL += "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf
      SQL += "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf
      SQL += "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf
      SQL += "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf
      SQL += "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf
      ' Closes the EXISTS subquery and the flag '2' branch.
      SQL += "         ))" & vbCrLf
      SQL += "     )" & vbCrLf
      ' Closes the prefix block.
      SQL += " )"
    End If

    ' Closes the pair opened before the exact block.
    SQL += ")) " & vbCrLf
    ' Which @ parameters appear depends on the arguments, e.g. @SMonth only when SMonth is above
    ' 0, so the caller binds parameters to match.
    Return SQL
  End Function

End Class
