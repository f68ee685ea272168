' Builds T-SQL query text for budget and payment reports and returns it as a string; nothing here
' opens a connection or runs the query. GetBudgetTmpSQL reads bgtBudget rows, with bgtMonth for
' monthly allocations and bgtBudgetSet for fallback memos, into an inner row-level query. It wraps
' that query in an outer GROUP BY that sums each column per budget key. GetPayDetailSQL joins a
' select list and a FROM clause produced by two other ReportFun helpers and can add a ResKind
' filter. Date and year filters are written into the SQL as literals, not as parameters.
Imports System.Data.SqlClient
Imports DB.ActBaseSQL.DAT

Partial Public Class ReportFun
#Region "預算資料內容"
    ''' <summary>
    ''' acmYear above 0 limits rows to that bgtYear. EDate and SDate are inclusive string bounds on
    ''' bgtDate. Kind picks which extra money columns appear. EMonth and BMonth set to -1 take their
    ''' month from EDate. GroupDateFlag keeps a separate row for each bgtDate.
    ''' </summary>
    Public Shared Function GetBudgetTmpSQL(ByVal acmYear As Integer, Optional ByVal EDate As String = "", Optional ByVal SDate As String = "", Optional ByVal EMonth As Integer = 0, Optional ByVal BMonth As Integer = 0, Optional ByVal Kind As Integer = 1, Optional ByVal GroupDateFlag As Boolean = False) As String
        Dim tmpCmdText = "SELECT 
          ISNULL(B.BgtMoney,0) - 
      (CASE WHEN bgtIndepFlag='1' THEN 0 ELSE 
"
        tmpCmdText &= " (CASE WHEN B.bgtNo NOT IN (SELECT Min(Z.bgtNo) FROM bgtBudget Z "
        If acmYear > 0 Then
            tmpCmdText &= " WHERE Z.bgtYear=" & acmYear & vbCrLf
        End If
        tmpCmdText &= " GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind) THEN 0 ELSE "

        tmpCmdText &= "          ISNULL((SELECT SUM(BZ.BgtMoney) FROM bgtBudget BZ 
             WHERE BZ.bgtYear= B.bgtYear 
"
        tmpCmdText &= " AND ISNULL(BZ.bgtIndepFlag,'0')='2' 
 AND ISNULL(BZ.bgtKind, '')  LIKE ISNULL(NULLIF(B.bgtKind,''),'%')  
 AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(B.bgtOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))
 AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(B.bgtPlanCode,'')+'%'
 AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(B.bgtOutlayCode,'')+'%'
 AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')+'%'
 AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')+'%'
 AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(B.bgtTeaCode,'')+'%'
 AND ISNULL(BZ.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(B.bgtBgtSourceCode,''),'%')
 AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(B.bgtAccKind,''),'%')
 AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(B.bgtBizCode,'')+'%'
"
        tmpCmdText &= " AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) 
          AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')
          AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')
          AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')
          AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')
          AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')
          AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')
          AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')
          AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')
          AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')
         )
"
        tmpCmdText &= " AND NOT EXISTS (SELECT * FROM bgtBudget BU 
     WHERE BU.bgtYear= BZ.bgtYear 
"
        tmpCmdText &= "     AND ISNULL(BU.bgtIndepFlag,'0')='2' 
     AND ISNULL(BZ.bgtKind, '')  LIKE ISNULL(NULLIF(BU.bgtKind,''),'%') 
     AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(BU.bgtOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))
     AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(BU.bgtPlanCode,'')+'%'
     AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(BU.bgtOutlayCode,'')+'%'
     AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo),'')+'%'
     AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode),'')+'%'
     AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(BU.bgtTeaCode,'')+'%'
     AND ISNULL(BZ.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BU.bgtBgtSourceCode,''),'%')
     AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(BU.bgtAccKind,''),'%')
     AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(BU.bgtBizCode,'')+'%'
"
        tmpCmdText &= "     AND NOT (ISNULL(BU.bgtOutlayYear, BU.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) 
              AND ISNULL(BU.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')
              AND ISNULL(BU.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')
              AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')
              AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')
              AND ISNULL(BU.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')
              AND ISNULL(BU.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')
              AND ISNULL(BU.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')
              AND ISNULL(BU.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')
              AND ISNULL(BU.bgtKind, '')  = ISNULL(BZ.bgtKind,'')
             )
"
        tmpCmdText &= "      AND ISNULL(BU.bgtKind, '')  LIKE ISNULL(NULLIF(B.bgtKind,''),'%')  
      AND ISNULL(BU.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(B.bgtOutlayYear,0),ISNULL(BU.bgtOutlayYear, BU.bgtYear))
      AND ISNULL(BU.bgtPlanCode, '')  LIKE ISNULL(B.bgtPlanCode,'')+'%'
      AND ISNULL(BU.bgtOutlayCode, '') LIKE ISNULL(B.bgtOutlayCode,'')+'%'
      AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')+'%'
      AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  LIKE ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')+'%'
      AND ISNULL(BU.bgtTeaCode, '')  LIKE ISNULL(B.bgtTeaCode,'')+'%'
      AND ISNULL(BU.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(B.bgtBgtSourceCode,''),'%')
      AND ISNULL(BU.bgtAccKind, '')  LIKE ISNULL(NULLIF(B.bgtAccKind,''),'%')
      AND ISNULL(BU.bgtBizCode, '')  LIKE ISNULL(B.bgtBizCode,'')+'%'
"
        tmpCmdText &= "      AND NOT (ISNULL(BU.bgtOutlayYear, BU.bgtYear) = ISNULL(B.bgtOutlayYear, B.bgtYear) 
               AND ISNULL(BU.bgtPlanCode, '')  = ISNULL(B.bgtPlanCode,'')
               AND ISNULL(BU.bgtOutlayCode, '') = ISNULL(B.bgtOutlayCode,'')
               AND ISNULL(ISNULL(BU.bgtDepCode,BU.bgtWorkUnitNo), '')  = ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'')
               AND ISNULL(ISNULL(BU.bgtWorkUnitNo,BU.bgtDepCode), '')  = ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')
               AND ISNULL(BU.bgtTeaCode, '')  = ISNULL(B.bgtTeaCode,'')
               AND ISNULL(BU.bgtBgtSourceCode, '') = ISNULL(B.bgtBgtSourceCode,'')
               AND ISNULL(BU.bgtAccKind, '')  = ISNULL(B.bgtAccKind,'')
               AND ISNULL(BU.bgtBizCode, '')  = ISNULL(B.bgtBizCode,'')
               AND ISNULL(BU.bgtKind, '')  = ISNULL(B.bgtKind,'')
              )
"
        tmpCmdText &= "     )
    )
 ,0)
"
        tmpCmdText &= "  END) 
 END) 
"
        tmpCmdText &= " as BgtMoney
"
        tmpCmdText &= ",bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind
,bgtDate,bgtIndepFlag,bgtCount,bgtNo 
"
        tmpCmdText &= "FROM (
 SELECT  bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind
        ,Min(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,(CASE WHEN bgtIndepFlag='2' THEN '0' ELSE ISNULL(bgtIndepFlag,'0') END) as bgtIndepFlag,Count(*) as bgtCount,Min(B.bgtNo) as bgtNo
"
        tmpCmdText &= ",(CASE WHEN bgtNo IN (SELECT Min(Z.bgtNo) FROM bgtBudget Z "
        If acmYear > 0 Then
            tmpCmdText &= " WHERE Z.bgtYear=" & acmYear & vbCrLf
        End If
        tmpCmdText &= "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind) THEN 1 ELSE 0 END) as MainFlag
"
        tmpCmdText &= " FROM   bgtBudget B
"
        If acmYear > 0 Then
            tmpCmdText &= "WHERE B.bgtYear=" & acmYear & vbCrLf
        ElseIf EDate = "" And SDate = "" Then
        Else
            tmpCmdText &= "WHERE 1=1 "
        End If

        If EDate <> "" Then
            tmpCmdText &= " AND B.bgtDate<='" & EDate.Replace("'", "''") & "'" & vbCrLf
        End If
        If SDate <> "" Then
            tmpCmdText &= " AND B.bgtDate>='" & SDate.Replace("'", "''") & "'" & vbCrLf
        End If
        tmpCmdText &= " GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind
          ,(CASE WHEN bgtIndepFlag='2' THEN '0' ELSE ISNULL(bgtIndepFlag,'0') END) 
"
        If GroupDateFlag Then
            tmpCmdText &= " ,bgtDate" & vbCrLf
        End If
        tmpCmdText &= ") B 
"

        ' 上層 is nonzero only for rows whose bgtIndepFlag is '2'. It counts same-year rows BZ whose
        ' full key differs from B's, which excludes B itself, and whose codes are prefixes of B's.
        ' A NULL or empty code on BZ matches anything. For example, BZ plan code '12' with the
        ' other BZ codes NULL matches B plan code '1234'. The outlay year must also match unless
        ' BZ's is NULL or 0.
        tmpCmdText = "SELECT (CASE WHEN ISNULL(B.bgtIndepFlag,'0')='2'  THEN
          ISNULL((SELECT count(*) FROM bgtBudget BZ
           WHERE BZ.bgtYear= B.bgtYear
             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)
                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')
                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')
                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')
                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')
                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')
                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')
                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')
                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')
                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')
                     )
             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')
             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))
             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'
             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'
             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'
             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'
             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'
             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')
             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')
             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'
         )
         ,0)
         ELSE 0 END) as 上層
"
        ' A NULL source code is read as '0' and a NULL kind as '0'. So a source '3' row with NULL
        ' kind counts here, while any kind '4' row gives 0.
        tmpCmdText &= " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) as 預算金額
"
        If Kind = 1 OrElse Kind >= 3 Then
            ' The reserve or added budget is the money of the unlisted source codes. A NULL kind
            ' never equals '4', so 流入流出金額 is 0 for it, and the source code is not checked for
            ' that column.
            tmpCmdText &= " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 預備金或追加減預算金額
 ,(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END) AS 流入流出金額
"
        End If
        ' Kind 2 adds only these columns, Kind 1 adds only the block above, Kind 3 or more adds
        ' both, and Kind 0 or below adds neither. A kind '4' row with money -500 and source '0'
        ' gives 流出 500 and 流入 0. The memo column uses bgtMemo, or the first bgtBudgetSet memo with
        ' the same year and bgsNo when bgtMemo is empty. It is NULL for rows that are not kind
        ' '4'.
        If Kind = 2 OrElse Kind >= 3 Then
            tmpCmdText &= " ,(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) as 原預算之流入
 ,(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END) as 原預算之流出
 ,(CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN (CASE WHEN NULLIF(bgtMemo,'') IS NULL THEN (SELECT TOP 1 BS.bgsMemo FROM bgtBudgetSet BS WHERE B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo) ELSE bgtMemo END) END) as 流入流出說明"
        End If

        ' Month throws on an empty or unparsable EDate; the Catch then leaves EMonth at -1, so no
        ' 累計分配數 column is produced.
        If EMonth = -1 Then
            Try
                EMonth = Month(EDate)
            Catch
            End Try
            If EMonth > 12 Then
                EMonth = 0
            End If
        End If
        If EMonth > 0 Then
            ' The running allocation sums bgtMonth money for the row's year and bgtNo, and kind
            ' '1' and '2' rows give 0. EMonth 3 sums months 1 to 3.
            tmpCmdText &= "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 
         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo "
            ' An EMonth of 12 or more adds no month condition, so all months of the year are
            ' summed.
            If EMonth < 12 AndAlso EMonth > 0 Then
                tmpCmdText &= " AND BM.bgtmMonth<=" & EMonth
            End If
            tmpCmdText &= "         ),0) ELSE 0 END) as 累計分配數
"
        End If

        ' BMonth -1 reuses EMonth when EMonth is positive, including an EMonth that was just
        ' derived from EDate. Otherwise it parses EDate and stays -1 if parsing fails.
        If BMonth = -1 Then
            If EMonth > 0 Then
                BMonth = EMonth
            Else
                Try
                    BMonth = Month(EDate)
                Catch
                End Try
                If BMonth > 12 Then
                    BMonth = 0
                End If
            End If
        End If
        ' A BMonth above 12 adds no month filter, so the sum covers every month of the year.
        ' BMonth 12 gives December alone.
        If BMonth > 0 Then
            ' Unlike 累計分配數, this column takes a single month, using "=" rather than "<=".
            tmpCmdText &= "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 
         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo"
            If BMonth <= 12 AndAlso BMonth > 0 Then
                tmpCmdText &= " AND BM.bgtmMonth=" & BMonth
            End If
            tmpCmdText &= "        ),0) ELSE 0 END) as 月分配數
"
        End If
        ' Department and work unit each fall back to the other and then to ''. A row that has only
        ' a work unit therefore reports it in both columns, and the outer GROUP BY treats the two
        ' as one key.
        tmpCmdText &= "  ,bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '') as bgtDepCode,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '') as bgtWorkUnitNo 
  ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag,bgtDate,bgtMoney
"
        tmpCmdText &= "FROM   bgtBudget B
"
        ' With a year, the WHERE starts with that year. With no year but a date, "WHERE 1=1" lets
        ' the date clauses below start with AND. With neither, no WHERE is written, and no AND
        ' clause follows either.
        If acmYear > 0 Then
            tmpCmdText &= "WHERE B.bgtYear=" & acmYear & vbCrLf
        ElseIf EDate = "" And SDate = "" Then
        Else
            tmpCmdText &= "WHERE 1=1 "
        End If
        ' Dates are compared as SQL string literals with single quotes doubled, so EDate and SDate
        ' must use a format whose text order matches date order.
        If EDate <> "" Then
            tmpCmdText &= " AND B.bgtDate<='" & EDate.Replace("'", "''") & "'" & vbCrLf
        End If
        If SDate <> "" Then
            tmpCmdText &= " AND B.bgtDate>='" & SDate.Replace("'", "''") & "'" & vbCrLf
        End If

        ' The outer query groups inner rows by key and indep flag, so each budget key yields one
        ' row (or one per date) with summed amounts. MAX(bgtDate) is the latest date in the group.
        Dim cmdText As String = "SELECT bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag
                ,MAX(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,SUM(上層) as 上層"
        cmdText &= ",ISNULL(SUM(預算金額),0) as 預算金額"
        If Kind = 1 OrElse Kind >= 3 Then
            cmdText &= ",ISNULL(SUM(預備金或追加減預算金額),0) as 預備金或追加減預算金額,ISNULL(SUM(流入流出金額),0) as 流入流出金額" & vbCrLf
        End If
        If Kind = 2 OrElse Kind >= 3 Then
            ' MAX picks the alphabetically greatest non-NULL memo in the group. A group with no
            ' memo gets ''.
            cmdText &= ",ISNULL(SUM(原預算之流入),0) as 原預算之流入,ISNULL(SUM(原預算之流出),0) as 原預算之流出,ISNULL(MAX(流入流出說明),'') as 流入流出說明" & vbCrLf
        End If
        ' These checks use the EMonth and BMonth values after the -1 derivation above. They must
        ' repeat the inner conditions, since the outer query can only sum columns that the inner
        ' query produced.
        If EMonth > 0 Then
            cmdText &= ",ISNULL(SUM(累計分配數),0) as 累計分配數" & vbCrLf

        End If
        If BMonth > 0 Then
            cmdText &= ",ISNULL(SUM(月分配數),0) as 月分配數" & vbCrLf
        End If
        ' The inner query becomes derived table EV. Its select list always contains every column
        ' the outer query groups on.
        cmdText &= "FROM (" & vbCrLf & tmpCmdText
        cmdText &= ") EV" & vbCrLf
        cmdText &= "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag"
        ' Grouping by bgtDate as well splits each key into one row per date, so MAX(bgtDate)
        ' equals that date.
        If GroupDateFlag Then
            cmdText &= ",bgtDate"
        End If

        Return cmdText
    End Function
#End Region

    '傳加所需的欄位
    Public Shared Function GetPayDetailSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByVal acmYear As Integer = 0,
                                               Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True,
                                               Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                                               Optional ByVal PassMode As String = Nothing, Optional ByVal SumResFlag As Integer = 5, Optional ByVal SelectField As String = Nothing, Optional ByRef MFilter As String = Nothing, Optional ByRef M1Filter As String = Nothing, Optional ByRef M2Filter As String = Nothing, Optional ByRef PFilter As String = Nothing, Optional ByRef P1Filter As String = Nothing) As String
        'PassMode: 0.執行數 1.累計數 2.延期保留 15.只出現平在傳查詢
        'SumResFlag：5(投小計),各項 6(投項),7(投科),8(投節)
        If UserRes1Flag = False AndAlso Kind1Res2_3_11Flag = False AndAlso Kind2Res3_11Flag = False AndAlso Kind3Res11Flag = False AndAlso Kind11Res12Flag = False Then
            ' When all five flags are false, forcing UserRes1Flag True means the ResKind WHERE
            ' below is not added. The other four flags are still passed to the FROM builder as
            ' false.
            UserRes1Flag = True
        End If
        Dim cmdText = "SELECT "
        ' For strings, VB treats "= Nothing" as true for both Nothing and "". The default field
        ' list is used when no fields are given, or when the given text starts with a comma and so
        ' extends the default list. A field list that does not start with a comma replaces the
        ' default list.
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            cmdText &= GetPayDtlSeleFieldSQL(OtherFieldKind, SumResFlag)
        End If
        ' Appending a Nothing SelectField adds no text, so "SELECT <defaults> FROM" is still well
        ' formed.
        cmdText &= SelectField & " FROM " & vbCrLf
        ' The FROM text comes from GetPayDtlPassDateSQL, which receives the table aliases M, M1,
        ' M2, P and P1 as literals. The five filter arguments are ByRef here and are passed on to
        ' it.
        cmdText &= GetPayDtlPassDateSQL(EDate, SDate, PassMode, acmYear, SumResFlag, MFilter, M1Filter, M2Filter, PFilter, P1Filter, 0, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, "M", "M1", "M2", "P", "P1")
        If UserRes1Flag = False Then
            ' Keeps rows where the first non-NULL ResKind among RPV, RV2, RV1 and RV is not empty.
            ' These aliases must exist in the FROM text built above for the query to compile.
            cmdText &= " WHERE ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,''))))<>''" & vbCrLf
        End If
        Return cmdText
    End Function


End Class
