Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class BudgetDT

    ''' <summary>
    ''' 結轉預算對應的支付未完成數(明細到憑證層級, 結轉次年度，未辦沖正(負數憑證不結轉))
    ''' </summary>
    ''' <param name="WordNum">需執行單號</param>
    ''' <param name="WorkYear">結轉年度</param>
    ''' <param name="WordNumSubNo">需執行單號之項次(以包含分攤項)</param>
    ''' <param name="CheckExistFlag">檢查是否已存在資料</param>
    ''' <param name="Conn">資料庫連接</param>
    ''' <returns>新增的單號</returns>
    Public Overloads Shared Function ActNoToNextYearRestV1(Optional ByVal WordNum As String = Nothing _
                                                         , Optional ByVal WorkYear As Integer = Nothing _
                                                         , Optional ByVal WordNumSubNo As Integer = -1 _
                                                         , Optional ByVal CheckExistFlag As Boolean = True _
                                                         , Optional ByRef Conn As SqlConnection = Nothing _
                                                         , Optional ByVal ChgOutlayYearPlan As String = Nothing _
                                                         , Optional ByVal ChgOutlayYear As Integer = Nothing _
                                                         , Optional ByVal parChkOffSetFlag As String = "1" _
                                                         , Optional ByVal parSqlTrans As SqlTransaction = Nothing _
                                                          ) As Integer

        ' VB's = comparison treats Nothing and an empty string alike, so a missing or an empty
        ' WordNum both return 0 here. No connection is opened and no SQL is built in that case. A
        ' result of 0 therefore means either no word number was given or, further down, that the
        ' source document does not qualify.
        If WordNum = Nothing Then Return 0
        Dim rtnStr As String = Nothing
        Dim SqlStr As String = ""
        Dim TableSqlStr As String = ""
        Dim PlanSqlStr As String = Nothing
        Dim Lv1SqlStr As String = ""
        Dim Lv2SqlStr As String = ""
        Dim UpdSqlStr As String = ""
        ' NBgtYear is the target year, one past the year the helper derives from WorkYear. Every
        ' source filter below uses NBgtYear - 1 and every inserted row uses NBgtYear. For example,
        ' if the helper yields 112, rows are read from year 112 and written as year 113.
        Dim NBgtYear As Integer = ToolsFun.WebDateFun.GetWorkCYear(CStr(WorkYear), 0) + 1
        ' WhereSqlStr only feeds the existence check in the CheckExistFlag block. The copy
        ' statements build their own filters from ZWordSqlStr and TableSqlStr.
        Dim WhereSqlStr As String = " WHERE A.acmYear=" & (NBgtYear - 1)

        If WordNum <> Nothing Then
            ' A leading @ means the rest of WordNum is an acmNo rather than a word number. With
            ' WordNum "@123" and source year 112, the filter becomes " WHERE A.acmYear=112 AND
            ' A.acmNo = 123". Long.Parse throws for a non-numeric tail such as "@abc", and it does
            ' so before any connection is opened.
            If WordNum.StartsWith("@") Then
                WhereSqlStr = WhereSqlStr & " AND A.acmNo = " & Long.Parse(WordNum.Substring(1))
            Else
                ' Single quotes are doubled so the value stays inside the SQL literal. Because
                ' LIKE is used, % or _ inside WordNum act as wildcards in this check. The copy
                ' filter in ZWordSqlStr compares acmWordNum with plain equality instead.
                WhereSqlStr = WhereSqlStr & " AND ISNULL(A.acmWordNum,'') Like '" & WordNum.Replace("'", "''") & "'"
                ' For a word-number lookup, a negative sub-number is turned into 0, so the check
                ' always pins one sub-number. For an @ lookup a negative value is kept as it is,
                ' and no sub-number filter is added.
                If WordNumSubNo < 0 Then
                    WordNumSubNo = 0
                End If
            End If
        End If
        ' Example: WordNum "ABC" with the default WordNumSubNo of -1 arrives here as 0 and adds "
        ' AND ISNULL(A.acmWordNumSubNo,0)= 0". Rows with a null sub-number are therefore counted
        ' as sub-number 0.
        If WordNumSubNo >= 0 Then
            WhereSqlStr = WhereSqlStr & " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        End If

        ' The semicolon closes the single check query. WhereSqlStr is not used again after that
        ' query.
        WhereSqlStr &= ";"
        ' TransFlag records that this method created the connection itself. It later decides
        ' whether the method closes the connection and whether it may start its own transaction.
        Dim TransFlag As Boolean = False
        ' Conn is ByRef, so the caller's variable receives the connection created here. That
        ' connection is closed again before the method returns, on every path.
        If Conn Is Nothing Then
            Conn = MsDbFun.NewConn("", Nothing)
            TransFlag = True
        End If

        ' The check decides the return value without writing anything. A negative number means the
        ' document was already carried, 0 means there is nothing to carry, and falling through
        ' means the copy proceeds. Passing CheckExistFlag False skips all three tests.
        If CheckExistFlag = True Then
            ' The self-join looks next year for a row with acmBgtKind '1' and the same word
            ' number, sub-number and acmKidNum. That is the shape of the header the actMain insert
            ' below writes. Cnt counts the source rows matched by WhereSqlStr, and Max(N.acmNo) is
            ' null when no carried copy exists.
            SqlStr = "SELECT  Count(A.acmNo) as Cnt,Max(A.acmFinalKind) as acmFinalKind,Max(N.acmNo) as acmNoNew" _
            & " FROM actMain A LEFT OUTER JOIN actMain N ON N.acmYear=A.acmYear+1 AND N.acmBgtKind='1' AND A.acmWordNum=N.acmWordNum AND A.acmWordNumSubNo=N.acmWordNumSubNo AND A.acmKidNum=N.acmKidNum " _
            & WhereSqlStr
            ' The caller's transaction is passed to the query together with the connection, so
            ' with a shared transaction the check runs in the same unit of work as any earlier
            ' writes by the caller.
            Dim rowDt As SortedList = MsDbFun.GetDbRow(SqlStr, Nothing, Conn, parSqlTrans, -1)
            ' An existing next-year copy is reported by negating its number. If acmNoNew is 57,
            ' the method returns -57 and creates nothing, so callers can tell an earlier
            ' carry-over from a new one.
            If StrFun.GetDef(rowDt("acmNoNew"), 0) > 0 Then
                If TransFlag = True Then MsDbFun.CloseConn(Conn)
                Return rowDt("acmNoNew") * -1
            End If

            ' Exactly one source row must match. Zero rows and several rows both return 0, so an
            ' ambiguous LIKE pattern or a duplicated sub-number stops the carry-over here.
            If StrFun.GetDef(rowDt("Cnt"), 0) <> 1 Then
                If TransFlag = True Then MsDbFun.CloseConn(Conn)
                Return 0
            End If
            ' A null acmFinalKind defaults to "0". Any other value returns 0 and stops the
            ' carry-over.
            If StrFun.GetDef(rowDt("acmFinalKind"), "0") <> "0" Then
                If TransFlag = True Then MsDbFun.CloseConn(Conn)
                Return 0
            End If
        End If

        ' ZWordSqlStr is the filter used by every copy statement. Unlike WhereSqlStr it has no
        ' sub-number test. With a word number, it selects every passed document of the source year
        ' that carries that exact word number.
        Dim ZWordSqlStr As String = If(WordNum.StartsWith("@"), " Z.acmNo = " & Long.Parse(WordNum.Substring(1)), " Z.acmWordNum = '" & WordNum.Replace("'", "''") & "'")
        ' TableSqlStr is a subquery listing the qualifying source acmNo values: source year,
        ' acmPassFlag '1', and a match on ZWordSqlStr. It is spliced into the visa, level-one,
        ' level-two, payment and pay-header copies as the right side of an IN test.
        TableSqlStr &= " (SELECT  Z.acmNo "
        TableSqlStr &= " FROM actMain Z "
        TableSqlStr &= " Where Z.acmYear= " & (NBgtYear - 1) & " And IsNull(Z.acmPassFlag,'0') = '1' "
        TableSqlStr &= " And" & ZWordSqlStr
        ' Z.acmNo is one of the grouping columns, so the grouping yields each qualifying acmNo
        ' once. The grouping expression does not shrink the list any further.
        TableSqlStr &= " GROUP BY   ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear, Z.acmNo ) "

        Dim rVisaSub As String = ""

        If parChkOffSetFlag = "0" Then
            rVisaSub = " -  (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa PVD " & vbCrLf _
                & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo " & vbCrLf _
                & "   AND PVD.acmNo1 = IsNull(V1.acmNo1 ,0) " & vbCrLf _
                & "   And PVD.acvNo1=IsNull(V1.acvNo1,0) )   " & vbCrLf
        Else
            rVisaSub = " - (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa PVD " & vbCrLf _
                 & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo " & vbCrLf _
                 & "   AND PVD.acmNo1 = IsNull(V1.acmNo1 ,0) " & vbCrLf _
                 & "   And PVD.acvNo1=IsNull(V1.acvNo1,0) And IsNull(PVD.acvPrePayFlag,'0')='0' )   " & vbCrLf _
                 & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa1 PVD1 " & vbCrLf _
                 & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " & vbCrLf _
                 & "   AND PVD1.acmNo1 = IsNull(V1.acmNo1 ,0)  " & vbCrLf _
                 & "   And PVD1.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf _
                 & " And IsNull(PVD1.acvPrePayFlag,'0')='0' )  " & vbCrLf
        End If

        Dim rNBudgetNo As Integer = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", NBgtYear, "bgtNo", 1, False, Nothing, Nothing)
        ' NewAcmNo is fetched before anything is written. It is used as acmNo for every row
        ' inserted for year NBgtYear, in all tables. It is also used later to find those rows
        ' again for the adjustments and the budget rows.
        Dim NewAcmNo As Integer = MsDbFun.GetDbTableYearInc("actMain", "acmYear", NBgtYear, "acmNo", 1, False, Conn, parSqlTrans)
        SqlStr = ""

        ' Product detail lines are copied first. The join pairs each source header with each of
        ' its actMain1 rows, or with itself when it has none, and takes the detail lines whose
        ' acmNo1 equals that row's acmNo1 or 0. The actMain insert further down sums these new
        ' lines into acmDtlMoney, so this statement must stay ahead of it in the batch.
        SqlStr &= " INSERT INTO actDtlProd(acmYear, acmNo, acmNo1, acdNo, acdProdCode, acdProdName, acdProdRule, " & vbCrLf _
                & "acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, " & vbCrLf _
                & "acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, " & vbCrLf _
                & "acdProdPriceFac3, acdProdMoneyFac3) " & vbCrLf _
                & " SELECT " & NBgtYear & " as acmYear," & NewAcmNo & " as acmNo, DD.acmNo1, DD.acdNo, DD.acdProdCode, DD.acdProdName, DD.acdProdRule, " & vbCrLf _
                & "DD.acdProdSup, DD.acdProdUnit, DD.acdProdQry, DD.acdMemo, DD.acdProdPrice, DD.acdMoney, " & vbCrLf _
                & "DD.acdProdPriceFac1, DD.acdProdMoneyFac1, DD.acdProdPriceFac2, DD.acdProdMoneyFac2, " & vbCrLf _
                & "DD.acdProdPriceFac3, DD.acdProdMoneyFac3 " & vbCrLf _
                & " FROM actDtlProd DD " & vbCrLf _
                & " JOIN " & vbCrLf _
                & " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbCrLf _
                & " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf

        ' A detail line is copied only while its header or split row still has money left. The
        ' test is the amount minus all actPayVisa money and adjustments at the same year, number
        ' and acmNo1, which must be above 0. Example: acmMoney 1000 with payments 600 and an
        ' adjustment of -100 leaves 500, so the lines are copied; 1000 fully paid leaves 0, so
        ' they are not. This test ignores parChkOffSetFlag and the prepay flag.
        SqlStr &= " WHERE  M.acmYear =" & NBgtYear - 1 & " AND (M.acmNo IN " & vbCrLf _
                & " ((SELECT  Z.acmNo  " & vbCrLf _
                & " FROM actMain Z " & vbCrLf _
                & " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbCrLf _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf _
                & " AND" & ZWordSqlStr _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf _
                & " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbCrLf _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf _
                & " FROM actPayVisa PVD " & vbCrLf _
                & " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbCrLf _
                & "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbCrLf _
                & "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbCrLf _
                & "   ) >0  " & vbCrLf
        ' Each statement is appended to one SqlStr, separated by semicolons. The whole batch runs
        ' in one call, in the order in which it is built here.
        SqlStr &= " ; " & vbCrLf & vbCrLf

        ' Product header rows use the same join and the same remaining-money test as the detail
        ' lines. They are keyed by the new year and NewAcmNo and keep their acmNo1.
        SqlStr &= " INSERT INTO actMainProd(acmYear, acmNo, acmNo1, acmProdAssFlag, acmProdAssDate, acmProdAssDTime, " & vbCrLf _
                & "acmProdAssUser, acmProdCaseKind, acmProdChkFlag, acmProdChkDTime, " & vbCrLf _
                & "acmProdChkUser, acmProdCaseFlag, acmProdCaseDTime, acmProdCaseUser, " & vbCrLf _
                & "acmProdCaseNum, acmProdCaseName, acmProdCaseDate, " & vbCrLf _
                & "acmProdCaseVDate, acmProdFactory, acmProdFactory1, acmProdFactory2, " & vbCrLf _
                & "acmProdFactory3) " & vbCrLf _
                & " SELECT " & NBgtYear & " as acmYear," & NewAcmNo & " as acmNo, DD.acmNo1, " & vbCrLf _
                & "DD.acmProdAssFlag, DD.acmProdAssDate, DD.acmProdAssDTime, " & vbCrLf _
                & "DD.acmProdAssUser, DD.acmProdCaseKind, DD.acmProdChkFlag, DD.acmProdChkDTime, " & vbCrLf _
                & "DD.acmProdChkUser, DD.acmProdCaseFlag, DD.acmProdCaseDTime, DD.acmProdCaseUser, " & vbCrLf _
                & "DD.acmProdCaseNum, DD.acmProdCaseName, DD.acmProdCaseDate, " & vbCrLf _
                & "DD.acmProdCaseVDate, DD.acmProdFactory, DD.acmProdFactory1, DD.acmProdFactory2, " & vbCrLf _
                & "DD.acmProdFactory3 " & vbCrLf _
                & " FROM actMainProd DD " & vbCrLf _
                & " JOIN " & vbCrLf _
                & " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbCrLf _
                & " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf

        SqlStr &= " WHERE  M.acmYear =" & NBgtYear - 1 & " AND (M.acmNo IN " & vbCrLf _
                & " ((SELECT  Z.acmNo  " & vbCrLf _
                & " FROM actMain Z " & vbCrLf _
                & " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbCrLf _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf _
                & " AND" & ZWordSqlStr _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf _
                & " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbCrLf _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf _
                & " FROM actPayVisa PVD " & vbCrLf _
                & " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbCrLf _
                & "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbCrLf _
                & "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbCrLf _
                & "   ) >0  "

        ' ChgOutlayYearPlan is a comma-separated list of plan-code prefixes whose top-level visa
        ' lines get a new outlay year. With "A1, B2", ChgOutlayYear 0 and NBgtYear 113, the column
        ' expression becomes "(CASE WHEN acvPlanCode LIKE 'A1%' OR acvPlanCode LIKE 'B2%' THEN 113
        ' ELSE V.acvOutlayYear END),".
        If ChgOutlayYearPlan <> Nothing Then
            Dim Plans As String() = ChgOutlayYearPlan.Split(",")
            For J As Integer = 0 To Plans.Length - 1
                If Trim(Plans(J)) <> Nothing Then
                    If PlanSqlStr <> Nothing Then
                        PlanSqlStr = PlanSqlStr & " OR "
                    End If
                    ' Each entry is trimmed and has its quotes doubled before it becomes a prefix
                    ' pattern. Blank entries are skipped, and the patterns are joined with OR.
                    PlanSqlStr = PlanSqlStr & "acvPlanCode LIKE '" & Trim(Plans(J)).Replace("'", "''") & "%'"
                End If
            Next
            ' An empty or all-blank list leaves PlanSqlStr at Nothing. In that case the visa copy
            ' keeps V.acvOutlayYear unchanged, the same as when no list is given at all.
            If PlanSqlStr <> Nothing Then
                ' An omitted ChgOutlayYear arrives as 0, so the replaced outlay year defaults to
                ' the target year.
                If ChgOutlayYear <= 0 Then ChgOutlayYear = NBgtYear
                PlanSqlStr = "(CASE WHEN " & PlanSqlStr & " THEN " & ChgOutlayYear & " ELSE V.acvOutlayYear END),"
            Else
                PlanSqlStr = "V.acvOutlayYear,"
            End If
        Else
            PlanSqlStr = "V.acvOutlayYear,"
        End If

        SqlStr &= " ; " & vbCrLf & vbCrLf
        ' Top-level visa lines are copied next. Only these actVisa rows receive the outlay-year
        ' replacement. The actVisa1 and actVisa2 copies keep their own outlay year.
        SqlStr &= " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag) "
        SqlStr &= " SELECT DISTINCT  " & NBgtYear & " as acmYear," & NewAcmNo & " as acmNo, V.acvNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode,"
        SqlStr &= PlanSqlStr
        ' The line's amount is a sum over its effective rows. On each path the deepest existing
        ' amount wins: actVisa2 over actVisa1 over actVisa. The payment subtraction appended next
        ' depends on parChkOffSetFlag.
        SqlStr &= "V.acvOutlayCode " & vbCrLf _
               & ", ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbCrLf _
               & " FROM actVisa VD " & vbCrLf _
               & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " & vbCrLf _
               & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbCrLf _
               & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbCrLf _
               & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbCrLf _
               & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbCrLf _
               & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbCrLf _
               & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbCrLf
        ' With flag "0", every actPayVisa row of the visa line is subtracted. Otherwise prepaid
        ' rows are left out and actPayVisa1 totals are subtracted as well. Example: total 1000,
        ' ordinary payments 300, prepaid payments 200 and actPayVisa1 100 give 600 with the
        ' default flag, and 500 with "0".
        If parChkOffSetFlag = "0" Then
            SqlStr &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa PVD " & vbCrLf _
                 & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo  ) " & vbCrLf
        Else
            SqlStr &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa PVD " & vbCrLf _
                 & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbCrLf _
                 & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa1 PVD1 " & vbCrLf _
                 & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo )  " & vbCrLf
        End If

        ' Only columns of V and computed values are selected. The duplicate rows produced by
        ' joining several V1 and V2 children therefore collapse under the DISTINCT, leaving one
        ' row per source visa line.
        SqlStr &= "  AS acvMoney " & vbCrLf _
            & " , V.acvMemo " & vbCrLf _
            & " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag" & vbCrLf _
            & " FROM actVisa V " & vbCrLf _
            & " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf _
            & " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf _
            & "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf _
            & " Where  V.acmYear = " & (NBgtYear - 1) & "   And  V.acmNo in ( " & TableSqlStr & " ) " & vbCrLf _
            & " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbCrLf _
            & " FROM actVisa VD " & vbCrLf _
            & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " & vbCrLf _
            & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbCrLf _
            & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbCrLf _
            & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbCrLf _
            & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbCrLf _
            & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbCrLf _
            & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbCrLf
        If parChkOffSetFlag = "0" Then
            SqlStr &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa PVD " & vbCrLf _
                 & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo  ) " & vbCrLf
        Else
            SqlStr &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa PVD " & vbCrLf _
                 & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbCrLf _
                 & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                 & " FROM  actPayVisa1 PVD1 " & vbCrLf _
                 & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo )  " & vbCrLf
        End If
        ' The WHERE repeats the value expression and keeps only lines with a positive remainder. A
        ' line that is fully paid or overpaid is not carried.
        SqlStr &= "              >0  " & vbCrLf
        SqlStr &= " ; " & vbCrLf & vbCrLf

        ' The new header is written with acmMonth 1, acmDay 1 and acmBgtKind '1', the kind the
        ' existence check looks for. acmBgtYear and acmBgtAcmNo keep the source year and source
        ' acmNo. The later adjustment statements join back to the source payments through exactly
        ' these two columns.
        SqlStr &= " INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmDay, acmBgtKind, acmBgtYear, " & vbCrLf _
                & "acmBgtMonth, acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " & vbCrLf _
                & "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " & vbCrLf _
                & "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " & vbCrLf _
                & "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " & vbCrLf _
                & "acmWorkLevelKind, acmWorkMapNo, acmMoney, acmMemo, acmSubMemo, " & vbCrLf _
                & "acmBillCnt, acmRepayKind, acmDtlMoney, acmProdLevelKind, " & vbCrLf _
                & "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " & vbCrLf _
                & "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " & vbCrLf _
                & "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " & vbCrLf _
                & "acmFinalKind, acmFinalDate, acmBgtAcmNo ) " & vbCrLf _
                & " SELECT DISTINCT " & NBgtYear & " as acmYear," & NewAcmNo & " as acmNo, " & vbCrLf _
                & "M.acmKidNum, 1,1, '1', M.acmYear as acmBgtYear, M.acmMonth as acmBgtMonth, " & vbCrLf _
                & "M.acmBgtUnitNo, M.acmBgtUnitSubNo, M.acmWord, M.acmWordNum, " & vbCrLf _
                & "M.acmWordNumSubNo, M.acmMarkDate, M.acmMarkUnitNo, M.acmMarkUserNo, " & vbCrLf _
                & "M.acmMarkUnitSubNo, M.acmWorkUnitNo, M.acmWorkUnitSubNo, M.acmWorkUserNo, " & vbCrLf _
                & "M.acmWorkRankNo, M.acmWorkRankKind, M.acmWorkLevelNo, M.acmWorkLevelName, " & vbCrLf _
                & "M.acmWorkLevelKind, M.acmWorkMapNo, " & vbCrLf _
                & "  ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " & vbCrLf _
                & " FROM  actMain MD " & vbCrLf _
                & " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo  " & vbCrLf _
                & " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo)  " & vbCrLf _
                & " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " & vbCrLf _
                & " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) -  " & vbCrLf
        ' Header payments are matched on IsNull(acmNoPrv, acmNo), so payment rows that carry an
        ' acmNoPrv are counted under that number. The flag works as it does for visa lines: "0"
        ' subtracts all payments, otherwise prepaid rows are skipped and actPayVisa1 is subtracted
        ' too.
        If parChkOffSetFlag = "0" Then
            SqlStr &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)   )  " & vbCrLf
        Else
            SqlStr &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " & vbCrLf _
                & " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD1.acmNoPrv, PVD1.acmNo) = IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo) ) " & vbCrLf
        End If

        ' acmDtlMoney reads the actDtlProd rows that the first statement of this batch already
        ' wrote for the new year and NewAcmNo, with acmNo1 0. If that insert were moved after this
        ' one, the value would be 0.
        SqlStr &= "   AS acmMoney, " & vbCrLf _
                & "M.acmMemo, M.acmSubMemo, " & vbCrLf _
                & "M.acmBillCnt, M.acmRepayKind, " & vbCrLf _
                & "(SELECT ISNULL(SUM(acdMoney),0) FROM actDtlProd as D WHERE D.acmYear=" & NBgtYear & " AND D.acmNo=" & NewAcmNo & " And D.acmNo1= 0) as acmDtlMoney, " & vbCrLf _
                & "M.acmProdLevelKind, " & vbCrLf _
                & "M.acmProdVisaKind, M.acmProdKind, M.acmPayName, M.acmPayReMoney, " & vbCrLf _
                & "M.acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, " & vbCrLf _
                & "M.acmModifyUser, M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, " & vbCrLf _
                & "M.acmFinalKind, M.acmFinalDate, M.acmNo As acmBgtAcmNo " & vbCrLf _
                & " FROM actMain M " & vbCrLf _
                & " Left Join actMain1 M1 On M.acmYear = M1.acmYear And M.acmNo=M1.acmNo  " & vbCrLf _
                & " Left Join actMain2 M2 On M2.acmYear = IsNull(M1.acmYear, M.acmYear) And M2.acmNo=IsNull(M1.acmNo, M.acmNo) And M2.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf _
                & " WHERE  M.acmYear =" & (NBgtYear - 1) & " AND (M.acmNo IN " & vbCrLf _
                & " ((SELECT  Z.acmNo  " & vbCrLf _
                & " FROM actMain Z " & vbCrLf _
                & " WHERE Z.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear)   " & vbCrLf _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf _
                & " AND" & ZWordSqlStr _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))    " & vbCrLf _
                & " And ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney))   " & vbCrLf _
                & " FROM  actMain MD " & vbCrLf _
                & " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo   " & vbCrLf _
                & " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo)  " & vbCrLf _
                & " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " & vbCrLf _
                & " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) -   " & vbCrLf
        If parChkOffSetFlag = "0" Then
            SqlStr &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)   )  " & vbCrLf
        Else
            SqlStr &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " & vbCrLf _
                & " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                & " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf _
                & " AND IsNull(PVD1.acmNoPrv, PVD1.acmNo) = IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo) ) " & vbCrLf
        End If
        ' The header is created only when the summed remainder across all its levels is positive.
        ' The product copies above apply their own per-row remainder test independently of this
        ' one.
        SqlStr &= "   >0 "

        SqlStr &= " ; " & vbCrLf & vbCrLf

        ' Split-level visa lines are copied from actVisa1. Each actVisa2 child produces its own
        ' row, whose keys and most values come from actVisa2 where it exists. acvOutlayYear is
        ' taken from V1 unchanged, acvAdjustMoney restarts at 0, and acmNoPrv is set to NewAcmNo.
        Lv1SqlStr &= "  Insert Into actVisa1 ( " & vbCrLf _
           & "  acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbCrLf _
           & ", acvBgtYear, acvBgtMonth " & vbCrLf _
           & ", acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
           & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
           & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
           & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf _
           & ") " & vbCrLf _
           & " Select  " & vbCrLf _
           & "   " & NBgtYear & " AS acmYear, " & NewAcmNo & " AS acmNo " & vbCrLf _
           & " , ISNULL(V2.acvNo, V1.acvNo) AS acvNo, ISNULL(V2.acmNo1, V1.acmNo1) AS acmNo1 " & vbCrLf _
           & " , ISNULL(V2.acvNo1, V1.acvNo1) AS acvNo1 " & vbCrLf _
           & " , ISNULL(V2.acvBgtYear, V1.acvBgtYear) AS acvBgtYear " & vbCrLf _
           & " , ISNULL(V2.acvBgtMonth, V1.acvBgtMonth) AS acvBgtMonth, ISNULL(V2.acvPlanCode, V1.acvPlanCode) AS acvPlanCode " & vbCrLf _
           & " , V1.acvOutlayYear " & vbCrLf _
           & " , ISNULL(V2.acvOutlayCode, V1.acvOutlayCode) AS acvOutlayCode " & vbCrLf _
           & " , ISNULL(V1.acvBgtSourceCode, V1.acvBgtSourceCode) AS acvBgtSourceCode " & vbCrLf _
           & " , ISNULL(V2.acvAccKind, V1.acvAccKind) AS acvAccKind, ISNULL(V1.acvBizCode, V1.acvBizCode) AS acvBizCode " & vbCrLf _
           & " , ISNULL(V1.acvPrePayFlag, V1.acvPrePayFlag) AS acvPrePayFlag, ISNULL(V2.acvVisaMoney, V1.acvVisaMoney) AS acvVisaMoney " & vbCrLf _
           & " ,  ISNULL(V2.acvMoney, V1.acvMoney) - "
        ' Payments here are matched on the full key, including acmNo2 and acvNo2. When no actVisa2
        ' row exists, 0 is used for those two keys, so each split or sub-split line loses only its
        ' own payments.
        If parChkOffSetFlag = "0" Then
            Lv1SqlStr &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                         & " FROM  actPayVisa PVD " & vbCrLf _
                         & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf _
                         & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf _
                         & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf _
                         & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf _
                         & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf _
                         & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " & vbCrLf _
                         & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0))" & vbCrLf
        Else
            Lv1SqlStr &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & " FROM  actPayVisa PVD " & vbCrLf _
                     & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf _
                     & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf _
                     & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf _
                     & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf _
                     & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf _
                     & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " & vbCrLf _
                     & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0) And IsNull(PVD.acvPrePayFlag,'0')='0' )" & vbCrLf _
                     & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "              WHERE  PVD1.acmYear = IsNull(V2.acmYear, V1.acmYear) AND PVD1.acmNo =IsNull(V2.acmNo, V1.acmNo) And PVD1.acvNo=IsNull(V2.acvNo, V1.acvNo) " & vbCrLf _
                     & "                      And PVD1.acmNo1=IsNull(V2.acmNo1, V1.acmNo1) And PVD1.acvNo1=IsNull(V2.acvNo1, V1.acvNo1) And PVD1.acmNo2=IsNull(V2.acmNo2,0) And PVD1.acvNo2=IsNull(V2.acvNo2,0)    )  " & vbCrLf
        End If

        ' The same remainder is repeated in the WHERE, so only split lines with money left are
        ' inserted.
        Lv1SqlStr &= "  AS acvMoney " & vbCrLf _
           & " , ISNULL(V2.acvMemo, V1.acvMemo) AS acvMemo,  ISNULL(V1.acvFinalKind, V1.acvFinalKind) AS acvFinalKind " & vbCrLf _
           & " , ISNULL(V2.acvFinalDate, V1.acvFinalDate) AS acvFinalDate, 0 AS acvAdjustMoney," & NewAcmNo & " AS acmNoPrv  " & vbCrLf _
           & " From actVisa1 V1 Left Join actVisa2 V2 On V1.acmYear = V2.acmYear And V1.acmNo=V2.acmNo And V1.acmNo=V2.acmNo And V1.acmNo1=V2.acmNo1 And V1.acvNo=V2.acvNo And V1.acvNo1=V2.acvNo1 " & vbCrLf _
           & " Where  V1.acmYear = " & (NBgtYear - 1) & vbCrLf _
           & "   And  V1.acmNo in ( " & TableSqlStr & " )    " & vbCrLf _
           & "   And  ISNULL(V2.acvMoney, V1.acvMoney) - " & vbCrLf
        If parChkOffSetFlag = "0" Then
            Lv1SqlStr &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0)  " & vbCrLf _
                         & " FROM  actPayVisa PVD " & vbCrLf _
                         & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear)  " & vbCrLf _
                         & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo)  " & vbCrLf _
                         & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1)  " & vbCrLf _
                         & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf _
                         & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo)  " & vbCrLf _
                         & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1)  " & vbCrLf _
                         & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0))" & vbCrLf
        Else
            Lv1SqlStr &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0)  " & vbCrLf _
                     & " FROM  actPayVisa PVD " & vbCrLf _
                     & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf _
                     & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf _
                     & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf _
                     & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf _
                     & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf _
                     & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " & vbCrLf _
                     & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0) And IsNull(PVD.acvPrePayFlag,'0')='0' )" & vbCrLf _
                     & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "              WHERE  PVD1.acmYear = IsNull(V2.acmYear, V1.acmYear) AND PVD1.acmNo =IsNull(V2.acmNo, V1.acmNo) And PVD1.acvNo=IsNull(V2.acvNo, V1.acvNo) " & vbCrLf _
                     & "                      And PVD1.acmNo1=IsNull(V2.acmNo1, V1.acmNo1) And PVD1.acvNo1=IsNull(V2.acvNo1, V1.acvNo1) And PVD1.acmNo2=IsNull(V2.acmNo2,0) And PVD1.acvNo2=IsNull(V2.acvNo2,0)    )  " & vbCrLf
        End If
        Lv1SqlStr &= " >0 " & vbCrLf
        Lv1SqlStr &= " ;" & vbCrLf & vbCrLf

        ' Split headers are copied from actMain1. Where a level-two row exists, its values are
        ' used for the mark fields, acmNo1 and money. Month and day are set to 1. The
        ' remaining-money test uses the same flag-dependent payment sums as the visa splits,
        ' matched down to acmNo2.
        Lv1SqlStr &= "  Insert Into actMain1 ( " & vbCrLf _
           & "   acmYear, acmNo, acmNo1, acmMonth, acmDay " & vbCrLf _
           & " , acmBgtUnitNo, acmBgtUnitSubNo, acmMarkDate, acmTeaCode " & vbCrLf _
           & " , acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo, acmWorkUnitNo " & vbCrLf _
           & " , acmWorkUnitSubNo, acmWorkUserNo, acmWorkRankNo, acmWorkLevelNo " & vbCrLf _
           & " , acmWorkLevelName, acmWorkRankKind, acmWorkLevelKind, acmWorkMapNo " & vbCrLf _
           & " , acmMoney, acmMemo, acmBillCnt, acmRepayKind, acmProdLevelKind " & vbCrLf _
           & " , acmProdVisaKind, acmProdKind, acmPayName " & vbCrLf _
           & " , acmPayReMoney, acmPayReMemo  " & vbCrLf _
           & " , acmCreateDTime, acmCreateUser, acmModifyDTime, acmModifyUser  " & vbCrLf _
           & " , acmPassFlag, acmPassDate, acmPassDTime, acmPassUser  " & vbCrLf _
           & " , acmFinalKind, acmFinalDate " & vbCrLf _
           & " ) " & vbCrLf _
           & "  Select " & vbCrLf _
           & "   " & NBgtYear & " AS acmYear," & NewAcmNo & " AS acmNo " & vbCrLf _
           & " , ISNULL(M2.acmNo1, M1.acmNo1) AS acmNo1, 1 AS acmMonth " & vbCrLf _
           & " , 1 AS acmDay, M1.acmBgtUnitNo, M1.acmBgtUnitSubNo " & vbCrLf _
           & " , ISNULL(M2.acmMarkDate, M1.acmMarkDate) AS acmMarkDate, ISNULL(M2.acmTeaCode, M1.acmTeaCode) AS acmTeaCode " & vbCrLf _
           & " , ISNULL(M2.acmMarkUnitNo, M1.acmMarkUnitNo) AS acmMarkUnitNo " & vbCrLf _
           & " , ISNULL(M2.acmMarkUnitSubNo, M1.acmMarkUnitSubNo) AS acmMarkUnitSubNo " & vbCrLf _
           & " , ISNULL(M2.acmMarkUserNo, M1.acmMarkUserNo) AS acmMarkUserNo, M1.acmWorkUnitNo " & vbCrLf _
           & " , M1.acmWorkUnitSubNo, M1.acmWorkUserNo, M1.acmWorkRankNo, M1.acmWorkLevelNo " & vbCrLf _
           & " , M1.acmWorkLevelName, M1.acmWorkRankKind, M1.acmWorkLevelKind, M1.acmWorkMapNo " & vbCrLf _
           & " , ISNULL(M2.acmMoney, M1.acmMoney) - "
        If parChkOffSetFlag = "0" Then
            Lv1SqlStr &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf _
                         & " FROM actPayVisa PVD " & vbCrLf _
                         & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                         & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                         & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                         & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) )  " & vbCrLf
        Else
            Lv1SqlStr &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf _
                     & " FROM actPayVisa PVD " & vbCrLf _
                     & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                     & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                     & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                     & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) And IsNull(PVD.acvPrePayFlag,'0') ='0')  " & vbCrLf _
                     & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "                                      WHERE PVD1.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                     & "   AND PVD1.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                     & "   AND PVD1.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                     & "   AND PVD1.acmNo2 = IsNull(M2.acmNo2, 0) )  " & vbCrLf
        End If
        Lv1SqlStr &= "  As acmMoney " & vbCrLf _
           & " , M1.acmMemo, M1.acmBillCnt, M1.acmRepayKind, M1.acmProdLevelKind " & vbCrLf _
           & " , M1.acmProdVisaKind,M1.acmProdKind, M1.acmPayName " & vbCrLf _
           & " , M1.acmPayReMoney,M1.acmPayReMemo " & vbCrLf _
           & " , M1.acmCreateDTime, M1.acmCreateUser,M1.acmModifyDTime, M1.acmModifyUser " & vbCrLf _
           & " , M1.acmPassFlag, M1.acmPassDate, M1.acmPassDTime, M1.acmPassUser " & vbCrLf _
           & " , M1.acmFinalKind, M1.acmFinalDate " & vbCrLf _
           & " FROM actMain1 M1 " & vbCrLf _
           & " LEFT OUTER JOIN actMain2 M2 ON M1.acmYear = M2.acmYear AND  M1.acmNo = M2.acmNo And M1.acmNo1 = M2.acmNo1 " & vbCrLf _
           & " WHERE  M1.acmYear =" & (NBgtYear - 1) & " AND (M1.acmNo IN " & vbCrLf _
           & " ((SELECT  Z.acmNo  " & vbCrLf _
           & " FROM actMain Z " & vbCrLf _
           & " WHERE Z.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
           & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf _
           & " AND" & ZWordSqlStr _
           & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf _
           & " And  ISNULL(M2.acmMoney, M1.acmMoney) - " & vbCrLf
        If parChkOffSetFlag = "0" Then
            Lv1SqlStr &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf _
                         & " FROM actPayVisa PVD " & vbCrLf _
                         & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                         & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                         & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                         & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) )  " & vbCrLf
        Else
            Lv1SqlStr &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf _
                     & " FROM actPayVisa PVD " & vbCrLf _
                     & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                     & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                     & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                     & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) And IsNull(PVD.acvPrePayFlag,'0') ='0')  " & vbCrLf _
                     & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "                                      WHERE PVD1.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                     & "   AND PVD1.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                     & "   AND PVD1.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                     & "   AND PVD1.acmNo2 = IsNull(M2.acmNo2, 0) )  " & vbCrLf
        End If
        Lv1SqlStr &= " > 0 "
        ' The level-one statements are appended after the top-level ones, so they run in that
        ' order inside the same batch.
        SqlStr = SqlStr & Lv1SqlStr & ";" & vbCrLf

        ' Level-two visa lines are copied row for row from actVisa2 for the documents listed by
        ' TableSqlStr. Every key is kept, acvAdjustMoney is reset to 0 and acmNoPrv is set to
        ' NewAcmNo. Payments are matched on the full seven-part key.
        Lv2SqlStr &= "  Insert Into actVisa2 ( " & vbCrLf _
              & "  acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf _
              & ", acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
              & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
              & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
              & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf _
              & " ) " & vbCrLf _
              & " Select    " & vbCrLf _
              & "  " & NBgtYear & " As acmYear, " & NewAcmNo & " as acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf _
              & ", acvBgtYear, acvBgtMonth, acvPlanCode" & vbCrLf _
              & " ,  acvOutlayYear" & vbCrLf _
              & ", acvOutlayCode " & vbCrLf _
              & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
              & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
              & ", acvMoney - " & vbCrLf
        ' As at the other levels, flag "0" subtracts every matching payment. Any other flag skips
        ' prepaid actPayVisa rows and subtracts matching actPayVisa1 rows as well.
        If parChkOffSetFlag = "0" Then
            Lv2SqlStr &= "          ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                         & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf _
                         & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf _
                         & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf _
                         & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 )   " & vbCrLf
        Else
            Lv2SqlStr &= "          ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                     & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf _
                     & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf _
                     & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf _
                     & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' )  " & vbCrLf _
                     & "        - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "              WHERE  PVD1.acmYear = V2.acmYear AND PVD1.acmNo =V2.acmNo And PVD1.acvNo=V2.acvNo" & vbCrLf _
                     & "                      And PVD1.acmNo1= V2.acmNo1  And PVD1.acvNo1= V2.acvNo1  And PVD1.acmNo2= V2.acmNo2 And PVD1.acvNo2= V2.acvNo2 )  " & vbCrLf
        End If
        Lv2SqlStr &= "  As acvMoney " & vbCrLf _
              & ", acvMemo, acvFinalKind, acvFinalDate, 0 As acvAdjustMoney , " & NewAcmNo & " as acmNoPrv " & vbCrLf _
              & " From actVisa2 V2 " & vbCrLf _
              & " Where  V2.acmYear = " & (NBgtYear - 1) & vbCrLf _
              & "   And  V2.acmNo in ( " & TableSqlStr & " ) " & vbCrLf _
              & "   And  V2.acvMoney - "
        If parChkOffSetFlag = "0" Then
            Lv2SqlStr &= "          ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                         & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf _
                         & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf _
                         & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf _
                         & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 )   " & vbCrLf
        Else
            Lv2SqlStr &= "          ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                     & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf _
                     & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf _
                     & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf _
                     & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' )  " & vbCrLf _
                     & "        - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "              WHERE  PVD1.acmYear = V2.acmYear AND PVD1.acmNo =V2.acmNo And PVD1.acvNo=V2.acvNo" & vbCrLf _
                     & "                      And PVD1.acmNo1= V2.acmNo1  And PVD1.acvNo1= V2.acvNo1  And PVD1.acmNo2= V2.acmNo2 And PVD1.acvNo2= V2.acvNo2 )  " & vbCrLf
        End If
        Lv2SqlStr &= " > 0 "
        Lv2SqlStr &= " ;" & vbCrLf & vbCrLf

        ' Level-two headers are copied from actMain2 with month and day 1. Their amount is reduced
        ' by payments at the same acmNo1 and acmNo2, and headers with nothing left are dropped.
        Lv2SqlStr &= " Insert Into actMain2 (  " & vbCrLf _
           & "  acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay, acmMarkDate, acmTeaCode " & vbCrLf _
           & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf _
           & ", acmMoney, acmMemo, acmCreateDTime " & vbCrLf _
           & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf _
           & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf _
           & " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf _
           & " ) " & vbCrLf _
           & " Select " & vbCrLf _
           & "  " & NBgtYear & " as acmYear, " & NewAcmNo & "  acmNo, acmNo1, acmNo2, 1 as acmMonth, 1 as  acmDay, acmMarkDate, acmTeaCode " & vbCrLf _
           & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf _
           & ", acmMoney - " & vbCrLf
        If parChkOffSetFlag = "0" Then
            Lv2SqlStr &= "              ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf _
                         & " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 ) " & vbCrLf
        Else
            Lv2SqlStr &= "              ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf _
                     & " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 ) " & vbCrLf _
                     & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "                                     WHERE PVD1.acmYear = M2.acmYear " & vbCrLf _
                     & "                             AND PVD1.acmNo = M2.acmNo " & vbCrLf _
                     & "                             AND PVD1.acmNo1 =M2.acmNo1 " & vbCrLf _
                     & "                             AND PVD1.acmNo2 = M2.acmNo2 )  " & vbCrLf
        End If
        Lv2SqlStr &= " as acmMoney" & vbCrLf _
           & ", acmMemo, acmCreateDTime " & vbCrLf _
           & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf _
           & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf _
           & " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf _
           & " From actMain2 M2 " & vbCrLf _
           & " Where  M2.acmYear = " & (NBgtYear - 1) _
           & "   And  M2.acmNo in ( " & TableSqlStr & " ) " & vbCrLf _
           & "   And  M2.acmMoney - "
        If parChkOffSetFlag = "0" Then
            Lv2SqlStr &= "    ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf _
                         & "               From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 ) "
        Else
            Lv2SqlStr &= "    ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf _
                     & "               From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2  ) " & vbCrLf _
                     & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf _
                     & "                      FROM  actPayVisa1 PVD1 " & vbCrLf _
                     & "                                     WHERE PVD1.acmYear = M2.acmYear " & vbCrLf _
                     & "                             AND PVD1.acmNo = M2.acmNo " & vbCrLf _
                     & "                             AND PVD1.acmNo1 =M2.acmNo1 " & vbCrLf _
                     & "                             AND PVD1.acmNo2 = M2.acmNo2 )  " & vbCrLf
        End If

        Lv2SqlStr &= " >0 "
        ' The level-two statements close the budget-document part of the batch; payment copies, if
        ' any, follow.
        SqlStr = SqlStr & Lv2SqlStr & ";" & vbCrLf

        ''保留結轉支付數
        If parChkOffSetFlag <> "0" Then
            ' Prepaid payment lines and their pay headers are copied only when parChkOffSetFlag is
            ' not "0". That is the same mode in which prepaid rows were left out of the
            ' subtractions above.
            Dim TablePaySqlStr As String = ""

            ' Each prepaid actPayVisa row (acvPrePayFlag '1') is copied with its amount reduced by
            ' matching actPayVisa1 rows, on the full key including pay year, pay number and
            ' acvSubNo. It is copied only when the result stays positive, with acmNoPrv written as
            ' NULL and acvPassAdjustMoney as 0. The line starting with -- is an SQL comment ended
            ' by its vbCrLf; removing that line break would comment out the line that follows.
            TablePaySqlStr &= "  Insert Into actPayVisa ( " & vbCrLf _
             & "   acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf _
             & " , acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
             & " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbCrLf _
             & " , acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbCrLf _
             & " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbCrLf _
             & " , acvExchNo, acvPassMoney, acvPassAdjustMoney, inspect   " & vbCrLf _
             & " ) " & vbCrLf _
             & " Select    " & vbCrLf _
             & "   " & NBgtYear & " As acmYear, " & NewAcmNo & " as acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf _
             & "--2015.01.15  , acvNo2, acvSubNo,  " & NewAcmNo & " as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
             & " , acvNo2, acvSubNo,  NULL as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
             & " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbCrLf _
             & " , acvMoney - " & vbCrLf _
             & "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
             & " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbCrLf _
             & " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbCrLf _
             & " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbCrLf _
             & " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbCrLf _
             & " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) as acvMoney  " & vbCrLf _
             & " , acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbCrLf _
             & " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbCrLf _
             & " , acvExchNo, acvPassMoney, 0  As acvPassAdjustMoney, inspect   " & vbCrLf _
             & " From actPayVisa PV " & vbCrLf _
             & " Where  PV.acmYear = " & (NBgtYear - 1) & vbCrLf _
             & "   And  PV.acvPrePayFlag ='1' " & vbCrLf _
             & "   And  PV.acmNo in ( " & TableSqlStr & " ) " & vbCrLf _
             & "   And  PV.acvMoney - " & vbCrLf _
             & "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
             & " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbCrLf _
             & " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbCrLf _
             & " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbCrLf _
             & " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbCrLf _
             & " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) >0" & vbCrLf
            TablePaySqlStr &= " ;" & vbCrLf & vbCrLf

            ' Pay headers are copied with month and day 1. acpMoney is reduced by actPayVisa1
            ' totals and by ordinary, non-prepaid actPayVisa totals at the same document, acmNo1,
            ' pay year and pay number. Example: acpMoney 800 with actPayVisa1 100 and ordinary
            ' payments 300 leaves 400, so the header is copied with 400.
            TablePaySqlStr &= " Insert Into actPay (  " & vbCrLf _
         & "   acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay " & vbCrLf _
         & " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf _
         & " , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo, acpDtlMoney " & vbCrLf _
         & " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbCrLf _
         & " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbCrLf _
         & " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbCrLf _
         & " ) " & vbCrLf _
         & " Select " & vbCrLf _
         & "   " & NBgtYear & " as acmYear, " & NewAcmNo & "  acmNo, acpPayYear, acpPayNo, 1 As acpPayMonth, 1 As acpPayDay " & vbCrLf _
         & " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf _
         & " , acpMarkUnitSubNo, acpMarkUserNo " & vbCrLf _
         & " , acpMoney " & vbCrLf _
         & "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbCrLf _
         & " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbCrLf _
         & " And PVD1.acmNo= P.acmNo  And PVD1.acmNo1= P.acmNo1 " & vbCrLf _
         & " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ) ,0) " & vbCrLf _
         & "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbCrLf _
         & " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbCrLf _
         & " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf _
         & " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And  IsNull(PVD.acvPrePayFlag,'0')='0' ),0) As acpMoney " & vbCrLf _
         & " , acpMemo, acpDtlMoney " & vbCrLf _
         & " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbCrLf _
         & " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbCrLf _
         & " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbCrLf _
         & " From actPay P " & vbCrLf _
         & " Where  P.acmYear = " & (NBgtYear - 1) _
         & "   And  P.acmNo in ( " & TableSqlStr & " ) " & vbCrLf _
         & "   And  (acpMoney " & vbCrLf _
         & "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbCrLf _
         & " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbCrLf _
         & " And PVD1.acmNo= P.acmNo And PVD1.acmNo1= P.acmNo1 " & vbCrLf _
         & " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ),0) " & vbCrLf _
         & "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0))  " & vbCrLf _
         & " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbCrLf _
         & " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf _
         & " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) ) >0  " & vbCrLf
            ' The payment statements are appended last, after every budget-document level.
            SqlStr = SqlStr & TablePaySqlStr
        End If

        ' A connection that was passed in closed is opened here. This method closes it again only
        ' if it created the connection itself.
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Dim OwnTrans As SqlTransaction = Nothing
        ' A transaction is started only when this method created the connection and the caller
        ' supplied none. If the caller passed its own connection without a transaction, the
        ' statements run without one. A transaction passed in is used but never committed or
        ' rolled back here.
        If TransFlag AndAlso parSqlTrans Is Nothing Then
            OwnTrans = Conn.BeginTransaction()
            parSqlTrans = OwnTrans
        End If
        Try
            ' The whole insert batch runs in one call. If it throws, the Catch rolls back only a
            ' transaction that was started here.
            MsDbFun.GetDbVal(SqlStr, Nothing, Conn, parSqlTrans, -1)

            ' The second batch reworks the freshly written rows. First, every new top-level line
            ' is marked acvBgtKindSet '1'. Doing this before the insert below keeps the '2' on the
            ' rows that insert adds.
            rVisaSub = " Update actVisa Set acvBgtKindSet='1' Where acmYear=" & NBgtYear & " And acmNo=" & NewAcmNo & ";" & vbCrLf
            ' The update adds to each new line the matching nonzero source-year payment amount
            ' from pay headers of acpPayKind '2'. The match is on the same acvNo, with all level
            ' keys 0.
            rVisaSub &= " Update actVisa Set  " & vbCrLf _
                       & "                       acvMoney=IsNull(V.acvMoney,0) + IsNull(PV.acvMoney,0)  "
            Dim rVisaSub_Temp As String = " Insert Into actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode " & vbCrLf _
                       & "              , acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind " & vbCrLf _
                       & "              , acvBizCode, acvPrePayFlag, acvMoney, acvMemo, acmNoPrv, inspect " & vbCrLf _
                       & "              , acvPassAdjustMoney, acvNextYearFlag, acvPassMoney, acvBgtKindSet " & vbCrLf _
                       & "                     )" & vbCrLf
            ' The insert adds one extra line per matching payment. Each is numbered one past the
            ' current highest acvNo of the new document, with money equal to the payment's
            ' acvAdjustMoney and acvBgtKindSet '2'.
            Dim rVisaSub2 As String = " Select  " & vbCrLf _
                       & "           V.acmYear, V.acmNo, IsNull((Select Top 1 acvNo From actVisa VD Where VD.acmYear=V.acmYear And VD.acmNo=V.acmNo Order By VD.acvNo Desc),0) +1 , V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf _
                       & "           , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf _
                       & "           , V.acvBizCode, V.acvPrePayFlag, PV.acvAdjustMoney As acvmoney , V.acvMemo, V.acmNoPrv, V.inspect " & vbCrLf _
                       & "           , V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvPassMoney, '2' As acvBgtKindSet  " & vbCrLf
            ' This FROM clause is shared by the update and the insert. It reaches the source
            ' payments through the new header's acmBgtYear and acmBgtAcmNo, so it depends on the
            ' actMain row written by the first batch.
            Dim rVisaFrom As String = "           From actVisa V " & vbCrLf _
            & "           Join actMain M On M.acmYear=" & NBgtYear & " And M.acmNo=" & NewAcmNo & " And M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf _
            & "           Join ( actPay P Join actPayVisa PV On P.acpPayKind ='2' And IsNull(PV.acvMoney,0) <>0  And P.acmYear=PV.acmYear And P.acmNo=PV.acmNo And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo )" & vbCrLf _
            & "            On PV.acmYear =M.acmBgtYear And PV.acmNo =acmBgtAcmNo And V.acvNo=PV.acvNo " & vbCrLf _
            & "                     And PV.acmNo1 = 0  And PV.acvNo1=0 And PV.acmNo2=0 And PV.acvNo2=0 " & vbCrLf
            ' At each level the statements run in the same order: mark '1', update, insert, then
            ' delete.
            UpdSqlStr = UpdSqlStr & rVisaSub & rVisaFrom & ";" _
                        & rVisaSub_Temp & rVisaSub2 & rVisaFrom & ";"
            ' After the additions, new lines whose amount has fallen below 0 are deleted. Lines at
            ' exactly 0 are kept.
            UpdSqlStr &= " Delete From actVisa Where acmYear=" & NBgtYear & " And acmNo=" & NewAcmNo & " And IsNull(acvMoney, 0)<0 ;" & vbCrLf

            ' Level one repeats the pattern on actVisa1, matching payments on acmNo1 and acvNo1
            ' with the level-two keys at 0. Its extra lines carry the negated payment amount
            ' instead of the adjustment.
            rVisaSub = " Update actVisa1 Set acvBgtKindSet='1' Where acmYear=" & NBgtYear & " And acmNo=" & NewAcmNo & ";" & vbCrLf
            rVisaSub &= " Update actVisa1 Set  " & vbCrLf _
                       & "                       acvMoney= IsNull(V1.acvMoney,0) + IsNull(PV.acvMoney,0)  "
            rVisaSub_Temp = "  Insert Into actVisa1(  acmYear, acmNo, acvNo, acmNo1, acvNo1, acvBgtYear, acvBgtMonth " & vbCrLf _
               & "                      , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind " & vbCrLf _
               & "                      , acvBizCode, acvPrePayFlag, acvVisaMoney, acvMoney, acvMemo, acvFinalKind " & vbCrLf _
               & "                      , acvFinalDate, acvAdjustMoney, acmNoPrv, inspect " & vbCrLf _
               & "                      , acvPassAdjustMoney, acvPassMoney, acvBgtKindSet " & vbCrLf _
               & "                       ) " & vbCrLf
            ' The new acvNo1 is one past the highest acvNo1 under the same acvNo and acmNo1 of the
            ' new document.
            rVisaSub2 = " Select  " & vbCrLf _
                   & "           V1.acmYear, V1.acmNo, V1.acvNo, V1.acmNo1,  IsNull((Select Top 1 acvNo1 From actVisa1 V1D Where V1D.acmYear=V1.acmYear And V1D.acmNo=V1.acmNo And V1D.acvNo=V1.acvNo And V1D.acmNo1=V1.acmNo1 Order By V1D.acvNo1 Desc),0) +1 , V1.acvBgtYear, V1.acvBgtMonth " & vbCrLf _
                   & "           , V1.acvPlanCode, V1.acvOutlayYear, V1.acvOutlayCode, V1.acvBgtSourceCode, V1.acvAccKind  " & vbCrLf _
                   & "           , V1.acvBizCode, V1.acvPrePayFlag, V1.acvVisaMoney, PV.acvMoney *-1 As acvMoney, V1.acvMemo, V1.acvFinalKind  " & vbCrLf _
                   & "           , V1.acvFinalDate, V1.acvAdjustMoney, V1.acmNoPrv, V1.inspect  " & vbCrLf _
                   & "           , V1.acvPassAdjustMoney, V1.acvPassMoney, '2' As acvBgtKindSet  " & vbCrLf _
                   & "           "
            rVisaFrom = "           From actVisa1 V1 " & vbCrLf _
            & "           Join actMain M On M.acmYear=" & NBgtYear & " And M.acmNo=" & NewAcmNo & " And M.acmYear=V1.acmYear And M.acmNo=V1.acmNo " & vbCrLf _
            & "           Join ( actPay P Join actPayVisa PV On P.acpPayKind ='2' And IsNull(PV.acvMoney,0) <>0  And P.acmYear=PV.acmYear And P.acmNo=PV.acmNo And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo)" & vbCrLf _
            & "            On PV.acmYear =M.acmBgtYear And PV.acmNo =acmBgtAcmNo And V1.acvNo=PV.acvNo " & vbCrLf _
            & "                     And V1.acmNo1=PV.acmNo1 And V1.acvNo1=PV.acvNo1 And PV.acmNo2=0 And PV.acvNo2=0 " & vbCrLf
            UpdSqlStr = UpdSqlStr & rVisaSub & rVisaFrom & ";" _
                        & rVisaSub_Temp & rVisaSub2 & rVisaFrom & ";"
            UpdSqlStr &= " Delete From actVisa1 Where acmYear=" & NBgtYear & " And acmNo=" & NewAcmNo & " And IsNull(acvMoney, 0) <0 ;" & vbCrLf

            ' Level two repeats the pattern on actVisa2, matching payments on all level keys. Its
            ' extra lines are numbered after the highest acvNo2 and carry the negated payment
            ' amount.
            rVisaSub = " Update actVisa2 Set acvBgtKindSet='1' Where acmYear =" & NBgtYear & " And acmNo=" & NewAcmNo
            rVisaSub &= " Update actVisa2 Set  " & vbCrLf _
                       & "                       acvMoney=IsNull(V2.acvMoney,0) + IsNull(PV.acvMoney,0) "
            rVisaSub_Temp = "  Insert Into actVisa2(acmYear, acmNo, acvNo, acmNo1, acvNo1  " & vbCrLf _
                       & "                       , acmNo2, acvNo2, acvBgtYear, acvBgtMonth  " & vbCrLf _
                       & "                       , acvPlanCode, acvOutlayYear, acvOutlayCode  " & vbCrLf _
                       & "                       , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag  " & vbCrLf _
                       & "                       , acvVisaMoney, acvMoney, acvMemo  " & vbCrLf _
                       & "                       , acvFinalKind, acvFinalDate, acvAdjustMoney, inspect  " & vbCrLf _
                       & "                       , acvPassAdjustMoney, acmNoPrv, acvPassMoney, acvBgtKindSet  " & vbCrLf _
                       & "                       ) " & vbCrLf
            rVisaSub2 = " Select  " & vbCrLf _
                           & "       V2.acmYear, V2.acmNo, V2.acvNo, V2.acmNo1, V2.acvNo1, V2.acmNo2, IsNull((Select Top 1 acvNo2 From actVisa2 V2D Where V2D.acmYear=V2.acmYear And V2D.acmNo=V2.acmNo And V2D.acvNo= V2.acvNo And V2D.acmNo1=V2.acmNo1 And V2D.acvNo1=V2.acvNo1 And V2D.acmNo2=V2.acmNo2 Order By V2D.acvNo2 Desc ),0) +1" & vbCrLf _
                           & "       , V2.acvBgtYear, V2.acvBgtMonth " & vbCrLf _
                           & "       , V2.acvPlanCode, V2.acvOutlayYear, V2.acvOutlayCode " & vbCrLf _
                           & "       , V2.acvBgtSourceCode, V2.acvAccKind, V2.acvBizCode, V2.acvPrePayFlag " & vbCrLf _
                           & "       , V2.acvVisaMoney,  PV.acvMoney *-1 As acvMoney, V2.acvMemo " & vbCrLf _
                           & "       , V2.acvFinalKind, V2.acvFinalDate, V2.acvAdjustMoney, V2.inspect " & vbCrLf _
                           & "       , V2.acvPassAdjustMoney, V2.acmNoPrv, V2.acvPassMoney, '2' As acvBgtKindSet " & vbCrLf
            rVisaFrom = "           From actVisa2 V2 " & vbCrLf _
            & "           Join actMain M On M.acmYear=" & NBgtYear & " And M.acmNo=" & NewAcmNo & " And M.acmYear=V2.acmYear And M.acmNo=V2.acmNo " & vbCrLf _
            & "           Join ( actPay P Join actPayVisa PV On P.acpPayKind ='2' And IsNull(PV.acvMoney,0) <>0  And P.acmYear=PV.acmYear And P.acmNo=PV.acmNo And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo)" & vbCrLf _
            & "            On PV.acmYear =M.acmBgtYear And PV.acmNo =acmBgtAcmNo And V2.acvNo=PV.acvNo " & vbCrLf _
            & "                     And V2.acmNo1=PV.acmNo1 And V2.acvNo1=PV.acvNo1 And V2.acmNo2=PV.acmNo2 And  V2.acvNo2= PV.acvNo2 " & vbCrLf
            UpdSqlStr = UpdSqlStr & rVisaSub & rVisaFrom & ";" _
                        & rVisaSub_Temp & rVisaSub2 & rVisaFrom & ";"
            UpdSqlStr &= " Delete From actVisa2 Where acmYear=" & NBgtYear & " And acmNo=" & NewAcmNo & " And IsNull(acvMoney, 0) <0 ;" & vbCrLf
            ' The adjustments use the same connection and transaction as the inserts. When the
            ' transaction is owned here, a failure at this point also rolls back the copies.
            MsDbFun.GetDbExec(UpdSqlStr, Nothing, Conn, parSqlTrans, -1)


            ' The query walks every new visa line of NBgtYear and NewAcmNo, joining actVisa1 and
            ' actVisa2 with their headers. For each value it takes the deepest level present, and
            ' it yields one row per leaf path, shaped like a bgtBudget row.
            TableSqlStr = " SELECT   " & vbCrLf _
               & NBgtYear & ", Null As bgtNo, IsNull(M1.acmTeaCode, M.acmTeaCode) as bgtTeaCode, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) as bgtMarkUnitNo, Null as bgtMarkUnitSubNo " & vbCrLf _
               & ", IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) as bgtMarkUserNo,  IsNull(M1.acmBgtUnitNo, M.acmBgtUnitNo) As bgtDepCode,  Null As bgtDptwCode, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as bgtWorkUnitNo " & vbCrLf _
               & ", Null As bgtWorkUnitSubNo  "
            TableSqlStr &= " , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear "
            TableSqlStr &= "  , IsNull(IsNull( V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As bgtPlanCode, IsNull(IsNull( V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As bgtOutlayCode " & vbCrLf _
               & " , IsNull(IsNull( V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As bgtBgtSourceCode, IsNull(IsNull( V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As bgtAccKind " & vbCrLf _
               & " , IsNull(IsNull( V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As bgtBizCode , '3' As bgtKind , '2' As bgtIndepFlag " & vbCrLf _
               & " , Null As bgtValKind,  IsNull(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) As bgtMoney "
            ' The date strings put NBgtYear plus 1911 in the year part, with month and day fixed
            ' at 01/01. The memo and creator texts are fixed labels, and every row gets bgtKind
            ' '3' and bgtIndepFlag '2'.
            TableSqlStr &= " , Null As bgtFreezeMoney,  '" & NBgtYear + 1911 & "/01/01' As bgtDate " & vbCrLf _
               & " , '【保留結轉簽證數】' As bgtMemo " & vbCrLf _
               & " , '1' As PassFlag, '" & (NBgtYear + 1911) & "/01/01' As PassDTime, IsNull( M1.acmPassUser, M.acmPassUser) As PassUser, Null As bgsNo " & vbCrLf _
               & " , getdate() As CreateDTime,  '系統結轉保留' as CreateUser, Null As ModifyDTime, Null As  ModifyUser " & vbCrLf _
               & " , " & NewAcmNo & " As AcmNo , " & NBgtYear & " As AcmYear , IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) As BgtKindSet" & vbCrLf _
               & " FROM ( actVisa V Join ActMain M on M.acmYear =V.acmYear And M.acmNo=V.acmNo)  " & vbCrLf _
               & " LEFT OUTER JOIN " & vbCrLf _
               & "               (actVisa1 V1 Join actMain1 M1 On M1.acmYear =V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) " & vbCrLf _
               & " ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo  And V1.acvNo=V.acvNo  " & vbCrLf _
               & " LEFT OUTER JOIN " & vbCrLf _
               & " (actVisa2 V2 Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf _
               & " ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
               & " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) " & vbCrLf _
               & " And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acvNo1=IsNull(V1.acvNo1, 0) " & vbCrLf _
               & " Where  V.acmYear = " & NBgtYear & " And V.acmNo=" & NewAcmNo
            ' The table is read with the same connection and transaction as the writes above.
            Dim BgtDt As DataTable = MsDbFun.GetDbTable(TableSqlStr, Nothing, Conn, parSqlTrans, -1)
            For J As Integer = 0 To BgtDt.Rows.Count - 1
                ' Only lines whose outlay year is set and lies before the target year get a budget
                ' row. With NBgtYear 113, year 112 qualifies and 113 does not, while an empty
                ' value gives Val 0 and is skipped. Because the deepest level's outlay year wins,
                ' a year replaced through ChgOutlayYearPlan counts only for lines that have no
                ' split rows.
                If Val(BgtDt.Rows(J)("acvOutlayYear") & "") <> 0 _
                    AndAlso Val(BgtDt.Rows(J)("acvOutlayYear") & "") < NBgtYear Then
                    ' Each qualifying row requests its own bgtNo, so the numbers are fetched one
                    ' at a time as the loop runs.
                    Dim rBgtNo As Integer = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", NBgtYear, "bgtNo", 1, False, Nothing, Nothing)
                    rtnStr &= " Insert Into bgtBudget ( " & vbCrLf _
                    & " bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUnitSubNo " & vbCrLf _
                    & " , bgtMarkUserNo, bgtDepCode, bgtDptwCode, bgtWorkUnitNo " & vbCrLf _
                    & " , bgtWorkUnitSubNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode " & vbCrLf _
                    & " , bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag " & vbCrLf _
                    & " , bgtValKind, bgtMoney, bgtFreezeMoney, bgtDate, bgtMemo " & vbCrLf _
                    & " , PassFlag, PassDTime, PassUser, bgsNo " & vbCrLf _
                    & " , CreateDTime, CreateUser, ModifyDTime, ModifyUser " & vbCrLf _
                    & " ,  acmNo, acmYear, bgtKindSet " & vbCrLf _
                    & " ) "

                    ' Values are written directly into the statement text. An empty field becomes
                    ' Null, quoted columns are wrapped in single quotes, and the remaining columns
                    ' are written bare.
                    rtnStr &= " Values ( "
                    rtnStr = rtnStr & NBgtYear & " , " & rBgtNo
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtTeaCode") & "" = "", "Null", BgtDt.Rows(J)("bgtTeaCode")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtMarkUnitNo") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtMarkUnitNo") & "'") & "," _
                        & IIf(BgtDt.Rows(J)("bgtMarkUnitSubNo") & "" = "", "Null", BgtDt.Rows(J)("bgtMarkUnitSubNo"))

                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtMarkUserNo") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtMarkUserNo") & "'") & "," _
                        & IIf(BgtDt.Rows(J)("bgtDepCode") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtDepCode") & "'") & "," _
                        & IIf(BgtDt.Rows(J)("bgtDptwCode") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtDptwCode") & "'")
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtWorkUnitNo") & "" = "", "Null", BgtDt.Rows(J)("bgtWorkUnitNo"))
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtWorkUnitSubNo") & "" = "", "Null", BgtDt.Rows(J)("bgtWorkUnitSubNo")) & "," _
                        & IIf(BgtDt.Rows(J)("acvOutlayYear") & "" = "", "Null", BgtDt.Rows(J)("acvOutlayYear")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtPlanCode") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtPlanCode") & "'")
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtOutlayCode") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtOutlayCode") & "'")
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtBgtSourceCode") & "" = "", "Null", BgtDt.Rows(J)("bgtBgtSourceCode")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtAccKind") & "" = "", "Null", BgtDt.Rows(J)("bgtAccKind")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtBizCode") & "" = "", "Null", BgtDt.Rows(J)("bgtBizCode"))

                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtKind") & "" = "", "Null", BgtDt.Rows(J)("bgtKind")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtIndepFlag") & "" = "", "Null", BgtDt.Rows(J)("bgtIndepFlag"))
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgtValKind") & "" = "", "Null", BgtDt.Rows(J)("bgtValKind")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtMoney") & "" = "", "Null", BgtDt.Rows(J)("bgtMoney")) & "," _
                        & IIf(BgtDt.Rows(J)("bgtFreezeMoney") & "" = "", "Null", BgtDt.Rows(J)("bgtFreezeMoney"))
                    rtnStr &= ", " & IIf(BgtDt.Rows(J)("bgtDate") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtDate") & "'") & ", " _
                        & IIf(BgtDt.Rows(J)("bgtMemo") & "" = "", "Null", "'" & BgtDt.Rows(J)("bgtMemo") & "'")

                    rtnStr &= "," & IIf(BgtDt.Rows(J)("PassFlag") & "" = "", "Null", "'" & BgtDt.Rows(J)("PassFlag") & "'")
                    ' Date-time fields are parsed with CDate and rewritten as yyyy/MM/dd HH:mm:ss.
                    ' For PassDTime this turns the '/01/01' string built in the query into
                    ' midnight of that day.
                    If BgtDt.Rows(J)("PassDTime") & "" = "" Then
                        rtnStr = rtnStr & ", Null"
                    Else
                        rtnStr = rtnStr & " , '" & Format(CDate(BgtDt.Rows(J)("PassDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
                    End If
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("PassUser") & "" = "", "Null", "'" & BgtDt.Rows(J)("PassUser") & "'")
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("bgsNo") & "" = "", "Null", BgtDt.Rows(J)("bgsNo"))

                    If BgtDt.Rows(J)("CreateDTime") & "" = "" Then
                        rtnStr = rtnStr & ", Null"
                    Else
                        rtnStr = rtnStr & ", '" & Format(CDate(BgtDt.Rows(J)("CreateDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
                    End If
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("CreateUser") & "" = "", "Null", "'" & BgtDt.Rows(J)("CreateUser") & "'")

                    If BgtDt.Rows(J)("ModifyDTime") & "" = "" Then
                        rtnStr = rtnStr & ", Null"
                    Else
                        rtnStr = rtnStr & " , '" & Format(CDate(BgtDt.Rows(J)("ModifyDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
                    End If
                    rtnStr &= "," & IIf(BgtDt.Rows(J)("ModifyUser") & "" = "", "Null", "'" & BgtDt.Rows(J)("ModifyUser") & "'")
                    ' acmNo and acmYear always come from the query, so they are written without a
                    ' Null test.
                    rtnStr &= "," & BgtDt.Rows(J)("acmNo") & "," & BgtDt.Rows(J)("acmYear") & "," _
                        & IIf(BgtDt.Rows(J)("bgtKindSet") & "" = "", "Null", BgtDt.Rows(J)("bgtKindSet") & "")
                    rtnStr &= " ) "

                    rtnStr &= " ; " & vbCrLf & vbCrLf
                End If
            Next
            ' rtnStr starts as Nothing, and appending to it treats Nothing as empty. When no line
            ' qualified it is still Nothing, and no budget batch is run.
            If rtnStr <> Nothing Then MsDbFun.GetDbExec(rtnStr, Nothing, Conn, parSqlTrans, -1)
            ' The commit happens only after both batches and the budget inserts have succeeded,
            ' and only for a transaction started here.
            If OwnTrans IsNot Nothing Then OwnTrans.Commit()
        Catch ex As Exception
            ' A completed SqlTransaction drops its Connection, so this check skips the rollback
            ' for a transaction that has already finished.
            If OwnTrans IsNot Nothing AndAlso OwnTrans.Connection IsNot Nothing Then OwnTrans.Rollback()
            ' An owned connection is closed before the exception is rethrown. A connection
            ' supplied by the caller stays open.
            If TransFlag = True Then MsDbFun.CloseConn(Conn)
            Throw ex
        End Try
        If TransFlag = True Then MsDbFun.CloseConn(Conn)
        ' Success returns the new positive acmNo, which callers can tell apart from the 0 and
        ' negative results of the checks above.
        Return NewAcmNo

    End Function


End Class
