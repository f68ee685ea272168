' Builds SQL text for budget and payment reports as strings; nothing here opens a connection or
' runs a query. GetBudgetTmpSQL first settles its month arguments, then writes a per-row query
' over bgtBudget that splits each row's money into category columns and pulls monthly allocations
' from bgtMonth. It wraps that query in an outer SELECT that sums the columns per budget key.
' GetPayDetailSQL joins a field list from GetPayDtlSeleFieldSQL with the FROM source from
' GetPayDtlPassDateSQL and can add a ResKind filter. Callers must run the returned text themselves
' and read the columns by their aliases.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.VisualBasic
Imports DB.DbSum.DAT
Imports Tools.ReadArray
Imports Tools.DbTool
Imports Tools.CreateSQL
Imports Tools.Str
Imports Tools.DateTimeTool
Partial Public Class ReportFun

    '取預算累計分配數SQL'
    Public Shared Function GetBudgetTmpSQL(ByVal acmYear As Integer, Optional ByVal EDate As String = "", Optional ByVal SDate As String = "", Optional ByVal EMonth As Integer = 0, Optional ByVal BMonth As Integer = 0, Optional ByVal Kind As Integer = 1, Optional ByVal GroupDateFlag As Boolean = False) As String
        Dim ST As String = "SELECT " & vbCrLf & _
                "          ISNULL(B.BgtMoney,0) - " & vbCrLf & _
                "      (CASE WHEN bgtIndepFlag='1' THEN 0 ELSE " & vbCrLf
        ST &= " (CASE WHEN B.bgtNo NOT IN (SELECT Min(Z.bgtNo) FROM bgtBudget Z "
        If acmYear > 0 Then ST &= " WHERE Z.bgtYear=" & acmYear & vbCrLf
        ST &= " GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind) THEN 0 ELSE "
        ST &= "          ISNULL((SELECT SUM(BZ.BgtMoney) FROM bgtBudget BZ " & vbCrLf & _
         "             WHERE BZ.bgtYear= B.bgtYear " & vbCrLf & _
         " AND ISNULL(BZ.bgtIndepFlag,'0')='2' " & vbCrLf & _
         " AND ISNULL(BZ.bgtKind, '')  LIKE ISNULL(NULLIF(B.bgtKind,''),'%')  " & vbCrLf & _
         " AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(B.bgtOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf & _
         " AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(B.bgtPlanCode,'')+'%'" & vbCrLf & _
         " AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(B.bgtOutlayCode,'')+'%'" & vbCrLf & _
         " AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')+'%'" & vbCrLf & _
         " AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')+'%'" & vbCrLf & _
         " AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(B.bgtTeaCode,'')+'%'" & vbCrLf & _
         " AND ISNULL(BZ.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(B.bgtBgtSourceCode,''),'%')" & vbCrLf & _
         " AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(B.bgtAccKind,''),'%')" & vbCrLf & _
         " AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(B.bgtBizCode,'')+'%'" & vbCrLf
        ST &= " AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) " & vbCrLf & _
          "          AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf & _
          "          AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf & _
          "          AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf & _
          "          AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf & _
          "          AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf & _
          "          AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf & _
          "          AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf & _
          "          AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf & _
          "          AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf & _
          "         )" & vbCrLf
        ST &= " AND NOT EXISTS (SELECT * FROM bgtBudget BU " & vbCrLf & _
         "     WHERE BU.bgtYear= BZ.bgtYear " & vbCrLf & _
         "     AND ISNULL(BU.bgtIndepFlag,'0')='2' " & vbCrLf & _
         "     AND ISNULL(BZ.bgtKind, '')  LIKE ISNULL(NULLIF(BU.bgtKind,''),'%') " & vbCrLf & _
         "     AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(BU.bgtOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf & _
         "     AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(BU.bgtPlanCode,'')+'%'" & vbCrLf & _
         "     AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(BU.bgtOutlayCode,'')+'%'" & vbCrLf & _
         "     AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo),'')+'%'" & vbCrLf & _
         "     AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode),'')+'%'" & vbCrLf & _
         "     AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(BU.bgtTeaCode,'')+'%'" & vbCrLf & _
         "     AND ISNULL(BZ.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BU.bgtBgtSourceCode,''),'%')" & vbCrLf & _
         "     AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(BU.bgtAccKind,''),'%')" & vbCrLf & _
         "     AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(BU.bgtBizCode,'')+'%'" & vbCrLf
        ST &= "     AND NOT (ISNULL(BU.bgtOutlayYear, BU.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) " & vbCrLf & _
         "              AND ISNULL(BU.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf & _
         "              AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf & _
         "              AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf & _
         "              AND ISNULL(BU.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf & _
         "             )" & vbCrLf
        ST &= "      AND ISNULL(BU.bgtKind, '')  LIKE ISNULL(NULLIF(B.bgtKind,''),'%')  " & vbCrLf & _
         "      AND ISNULL(BU.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(B.bgtOutlayYear,0),ISNULL(BU.bgtOutlayYear, BU.bgtYear))" & vbCrLf & _
         "      AND ISNULL(BU.bgtPlanCode, '')  LIKE ISNULL(B.bgtPlanCode,'')+'%'" & vbCrLf & _
         "      AND ISNULL(BU.bgtOutlayCode, '') LIKE ISNULL(B.bgtOutlayCode,'')+'%'" & vbCrLf & _
         "      AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')+'%'" & vbCrLf & _
         "      AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  LIKE ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')+'%'" & vbCrLf & _
         "      AND ISNULL(BU.bgtTeaCode, '')  LIKE ISNULL(B.bgtTeaCode,'')+'%'" & vbCrLf & _
         "      AND ISNULL(BU.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(B.bgtBgtSourceCode,''),'%')" & vbCrLf & _
         "      AND ISNULL(BU.bgtAccKind, '')  LIKE ISNULL(NULLIF(B.bgtAccKind,''),'%')" & vbCrLf & _
         "      AND ISNULL(BU.bgtBizCode, '')  LIKE ISNULL(B.bgtBizCode,'')+'%'" & vbCrLf
        ST &= "      AND NOT (ISNULL(BU.bgtOutlayYear, BU.bgtYear) = ISNULL(B.bgtOutlayYear, B.bgtYear) " & vbCrLf & _
         "               AND ISNULL(BU.bgtPlanCode, '')  = ISNULL(B.bgtPlanCode,'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtOutlayCode, '') = ISNULL(B.bgtOutlayCode,'')" & vbCrLf & _
         "               AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  = ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')" & vbCrLf & _
         "               AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  = ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtTeaCode, '')  = ISNULL(B.bgtTeaCode,'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtBgtSourceCode, '') = ISNULL(B.bgtBgtSourceCode,'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtAccKind, '')  = ISNULL(B.bgtAccKind,'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtBizCode, '')  = ISNULL(B.bgtBizCode,'')" & vbCrLf & _
         "               AND ISNULL(BU.bgtKind, '')  = ISNULL(B.bgtKind,'')" & vbCrLf & _
         "              )" & vbCrLf
        ST &= "     )" & vbCrLf & _
               "    )" & vbCrLf & _
               " ,0)" & vbCrLf '計算上層'
        ST &= "  END) " & vbCrLf & _
        " END) " & vbCrLf & _
        " as BgtMoney" & vbCrLf & _
        ",bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind" & vbCrLf & _
        ",bgtDate,bgtIndepFlag,bgtCount,bgtNo " & vbCrLf & _
"FROM (" & vbCrLf & _
" SELECT  bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind" & vbCrLf & _
"        ,Min(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,(CASE WHEN bgtIndepFlag='2' THEN '0' ELSE ISNULL(bgtIndepFlag,'0') END) as bgtIndepFlag,Count(*) as bgtCount,Min(B.bgtNo) as bgtNo" & vbCrLf  '每年分同一來源/政事別/科目只取MIN(日期)一筆'
        ST &= ",(CASE WHEN bgtNo IN (SELECT Min(Z.bgtNo) FROM bgtBudget Z "
        If acmYear > 0 Then ST &= " WHERE Z.bgtYear=" & acmYear & vbCrLf
        ST &= "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind) THEN 1 ELSE 0 END) as MainFlag" & vbCrLf    '計算上層是取最小的bgtNo為主，若追加減不處理，因追加減無法分配需當作普通預算計'
        ST &= " FROM   bgtBudget B" & vbCrLf
        If acmYear > 0 Then
            ST &= "WHERE B.bgtYear=" & acmYear & vbCrLf
        ElseIf EDate <> "" Or SDate <> "" Then
            ST &= "WHERE 1=1 "
        End If
        If EDate <> "" Then ST &= " AND B.bgtDate<='" & EDate.Replace("'", "''") & "'" & vbCrLf
        If SDate <> "" Then ST &= " AND B.bgtDate>='" & SDate.Replace("'", "''") & "'" & vbCrLf
        ST &= " GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind" & vbCrLf & _
        "          ,(CASE WHEN bgtIndepFlag='2' THEN '0' ELSE ISNULL(bgtIndepFlag,'0') END) " & vbCrLf
        If GroupDateFlag Then ST &= " ,bgtDate" & vbCrLf
        ST &= ") B " & vbCrLf

        ' Inner per-row query. 上層 is nonzero only for rows whose bgtIndepFlag is '2'. It counts
        ' rows BZ of the same year that differ from B in at least one key column but cover B. Each
        ' plan, outlay, dept, work-unit, teacher and biz code of B must start with BZ's code,
        ' since LIKE BZ.code+'%' matches any extension. Kind, source and acc-kind must equal BZ's
        ' value, or match anything when BZ's value is null or empty. Outlay year must match unless
        ' BZ's is null or 0. For example, BZ plan 'A1' covers B plan 'A12'.
        ST = "SELECT (CASE WHEN ISNULL(B.bgtIndepFlag,'0')='2'  THEN" & vbCrLf & _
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
        ' Null source and kind both count as '0'. A row with source '3' and null kind keeps its
        ' bgtMoney here, but any row with kind '1', '2' or '4' gives 0, whatever its source.
        ST &= " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) as 預算金額" & vbCrLf
        ' Kind 1 or any Kind of 3 and above adds two columns. The first holds the money of
        ' non-listed sources, again skipping kinds '1', '2' and '4'. The second holds the signed
        ' money of every kind '4' row. Kind 0 or a negative Kind adds neither set from this block
        ' or the next.
        If Kind = 1 Or Kind >= 3 Then
            ST &= " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 預備金或追加減預算金額" & vbCrLf & _
                " ,(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END) AS 流入流出金額" & vbCrLf
        End If
        ' Kind 2 or 3+ splits listed-source kind '4' rows by sign. An amount of 250 goes to
        ' 原預算之流入, while -250 goes to 原預算之流出 as 250. The memo is bgtMemo, or the first bgsMemo of
        ' the same year and bgsNo when bgtMemo is null or empty.
        If Kind = 2 Or Kind >= 3 Then
            ST &= " ,(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) as 原預算之流入" & vbCrLf & _
                " ,(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END) as 原預算之流出" & vbCrLf & _
                " ,(CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN (CASE WHEN NULLIF(bgtMemo,'') IS NULL THEN (SELECT TOP 1 BS.bgsMemo FROM bgtBudgetSet BS WHERE B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo) ELSE bgtMemo END) END) as 流入流出說明"
        End If
        ' An EMonth of -1 takes its month from EDate. If CDate cannot parse EDate, the error is
        ' swallowed and EMonth stays -1, so the 累計分配數 column is left out.
        If EMonth = -1 Then
            Try
                EMonth = DateAndTime.Month(CDate(EDate))
            Catch
            End Try
            If EMonth > 12 Then EMonth = 0
        End If
        ' 累計分配數 sums bgtMonth.bgtmMoney for the row's year and bgtNo through EMonth. EMonth 3
        ' covers months 1 to 3, and EMonth 12 or above applies no month filter. Kinds '1' and '2'
        ' always give 0, and a row with no bgtMonth rows gives 0 through ISNULL.
        If EMonth > 0 Then
            ST &= "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf & _
                "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo "
            If EMonth < 12 And EMonth > 0 Then ST &= " AND BM.bgtmMonth<=" & EMonth
            ST &= "         ),0) ELSE 0 END) as 累計分配數" & vbCrLf
        End If
        ' A BMonth of -1 reuses EMonth when EMonth is positive, after any -1 in EMonth has already
        ' been resolved above. Otherwise it parses EDate itself. A failed parse leaves BMonth at
        ' -1, and the 月分配數 column is omitted.
        If BMonth = -1 Then
            If EMonth > 0 Then
                BMonth = EMonth
            Else
                Try
                    BMonth = DateAndTime.Month(CDate(EDate))
                Catch
                End Try
                If BMonth > 12 Then BMonth = 0
            End If
        End If
        If BMonth > 0 Then
            ' The month filter here is an equality, so each row gets one month's allocation
            ' instead of a running total.
            ST &= "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf & _
                "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo"
            ' With BMonth above 12 there is no month filter, so the column holds every month's
            ' allocation for the row. BMonth 12 gives December alone.
            If BMonth <= 12 And BMonth > 0 Then ST &= " AND BM.bgtmMonth=" & BMonth
            ST &= "        ),0) ELSE 0 END) as 月分配數" & vbCrLf
        End If
        ' Dept code and work unit each fall back to the other, and both become '' when null. This
        ' lets the outer GROUP BY merge rows that store the same unit in either column.
        ST &= "  ,bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '') as bgtDepCode,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '') as bgtWorkUnitNo " & vbCrLf & _
        "  ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag,bgtDate,bgtMoney" & vbCrLf & _
        "FROM   bgtBudget B" & vbCrLf
        ' A positive acmYear restricts rows to that year. Without a year, 'WHERE 1=1' is written
        ' only when a date is given, so the date clauses below can always start with AND. With no
        ' year and no dates, every bgtBudget row is read. Single quotes in the dates are doubled
        ' so they stay inside the literal.
        If acmYear > 0 Then
            ST &= "WHERE B.bgtYear=" & acmYear & vbCrLf
        ElseIf EDate <> "" Or SDate <> "" Then
            ST &= "WHERE 1=1 "
        End If
        If EDate <> "" Then ST &= " AND B.bgtDate<='" & EDate.Replace("'", "''") & "'" & vbCrLf
        If SDate <> "" Then ST &= " AND B.bgtDate>='" & SDate.Replace("'", "''") & "'" & vbCrLf
        ' The outer query groups the inner rows by the budget key plus bgtIndepFlag. It takes the
        ' latest bgtDate and sums the money and 上層 columns.
        Dim ST2 As String = "SELECT bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag" & vbCrLf & _
            "                ,MAX(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,SUM(上層) as 上層"
        ' Each optional SUM below is guarded by the same Kind, EMonth or BMonth test that created
        ' its inner column. If one test changed without the other, the outer query would name a
        ' missing column. The month tests must run after EMonth and BMonth have been resolved
        ' above.
        ST2 &= ",ISNULL(SUM(預算金額),0) as 預算金額"
        If Kind = 1 Or Kind >= 3 Then
            ST2 &= ",ISNULL(SUM(預備金或追加減預算金額),0) as 預備金或追加減預算金額,ISNULL(SUM(流入流出金額),0) as 流入流出金額" & vbCrLf
        End If
        If Kind = 2 Or Kind >= 3 Then
            ST2 &= ",ISNULL(SUM(原預算之流入),0) as 原預算之流入,ISNULL(SUM(原預算之流出),0) as 原預算之流出,ISNULL(MAX(流入流出說明),'') as 流入流出說明" & vbCrLf
        End If
        If EMonth > 0 Then ST2 &= ",ISNULL(SUM(累計分配數),0) as 累計分配數" & vbCrLf
        If BMonth > 0 Then ST2 &= ",ISNULL(SUM(月分配數),0) as 月分配數" & vbCrLf
        ' The per-row query becomes the derived table EV.
        ST2 &= "FROM (" & vbCrLf & ST
        ST2 &= ") EV" & vbCrLf & _
               "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag"
        ' With GroupDateFlag set, bgtDate joins the grouping. Each date then gets its own row, and
        ' MAX(bgtDate) is just that date.
        If GroupDateFlag Then ST2 &= ",bgtDate"
        Return ST2
    End Function

    '取得已付/已流未付明細資料'
    Public Shared Function GetPayDetailSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByVal acmYear As Integer = 0, Optional ByVal UserRes1Flag As Boolean = True _
        , Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, Optional ByVal PassMode As String = Nothing, Optional ByVal SumResFlag As Integer = 5 _
        , Optional ByVal SelectField As String = Nothing, Optional ByRef MFilter As String = Nothing, Optional ByRef M1Filter As String = Nothing, Optional ByRef M2Filter As String = Nothing, Optional ByRef PFilter As String = Nothing, Optional ByRef P1Filter As String = Nothing) As String
        '預設傳入參數說明: EDate=結束日期、SDate=起始日期、OtherFieldKind=其它欄位種類(1=依(M.)會計科目/(B.)來源/(B.)流出流入區分，2只回傳暫付款，0=全選不回傳暫付款)、acmYear=指定發生年度、UserRes1Flag=是否顯示未付未解狀況(True:帳載金額>=計用、False帳載金額<>計用)、Kind1Res2_3_11Flag=一般支出未付未結是否顯示流入流出與預算擬案期間是否顯示、Kind2Res3_11Flag=流入是否顯示預算擬案期間與流出合併金額為0的計用已付、Kind3Res11Flag=流出是否顯示預算擬案期間、Kind11Res12Flag=國內外配款是否顯示REPAY產生資料、PassMode=時間篩選模式(""=包含prjNo所有發生年度資料,"EVT_ACCMAIN"=發生年度,"EVT_S1A"=依S1A日期…等...)'
        '  SumResFlag=1加總未付金額只取上層prj未付,5則是只要>=輸入年度前的未付會計科目到當年度當輸入<當年度之前的才會再往上找一層,2=加總輸入年度前所有年度未付金額(暫付款以當年度為主，其它項目以前各年度未付為主)'
        '回傳一個多表合併後的SQL，以Key關連，如果Key=0(如dblCode)就會以支付憑證號碼(resCode)分組，否則以Key分組找不到憑證號碼的
        '    SelectField:指定欲回傳的欄位，用逗點隔開，前面不用加逗點，
        '    MFilter:未付金額條件篩選(如:發生年度 etc.,累計數>=20 etc....)(參數格式預設空白，如:" AND ... AND ..."),
        '    M1Filter:計用金額條件篩選(如:計用年度 etc.,計用數<>0 etc....)(參數格式預設空白，如:" AND ... AND ..."),
        '    M2Filter:支付金額條件篩選(如:支付年度 etc.)(參數格式預設空白，如:" AND ... AND ..."),
        If UserRes1Flag = False AndAlso Kind1Res2_3_11Flag = False AndAlso Kind2Res3_11Flag = False AndAlso Kind3Res11Flag = False AndAlso Kind11Res12Flag = False Then UserRes1Flag = True
        ' When every flag is passed as False, UserRes1Flag has already been forced back to True,
        ' so the ResKind filter at the end is skipped.
        Dim ST As String = "SELECT "      '已流未付金額小於0才有資料喔，=0是流出流入與累計金額'
        ' In VB an empty SelectField also equals Nothing, so it gets the default field list too,
        ' and OrElse keeps StartsWith from running on Nothing. A SelectField that starts with a
        ' comma adds to the default fields. Any other value replaces them.
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            ST &= GetPayDtlSeleFieldSQL(OtherFieldKind, SumResFlag)
        End If
        ST &= SelectField & " FROM " & vbCrLf
        ' The FROM source is built by GetPayDtlPassDateSQL from the date range, PassMode, year,
        ' SumResFlag, the five filter strings and the per-kind flags. The fixed alias names passed
        ' along label its subqueries.
        ST &= GetPayDtlPassDateSQL(EDate, SDate, PassMode, acmYear, SumResFlag, MFilter, M1Filter, M2Filter, PFilter, P1Filter, 0, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, "M", "M1", "M2", "P", "P1")
        ' UserRes1Flag False keeps only rows that have a ResKind. It takes the first non-null
        ' ResKind from RPV, RV2, RV1 and then RV, and drops the row when that value is empty or
        ' all four are null.
        If UserRes1Flag = False Then
            ST &= " WHERE ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,''))))<>''" & vbCrLf
        End If
        Return ST
    End Function

End Class
