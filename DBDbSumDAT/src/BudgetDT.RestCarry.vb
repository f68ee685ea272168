' Copies one prior-year account record into the next year, chosen either by word number or by an
' "@"-prefixed acmNo, and carries forward only the part of each amount that actPayVisa and
' actPayVisa1 rows have not yet covered. ActNoToNextYearRest can first check that exactly one
' non-final source row exists and that no next-year copy exists yet. It then reserves a new acmNo
' and joins INSERT…SELECT statements for the detail, product, visa, main, revision and payment
' tables into one SQL batch. That batch runs in a single call on a given or new connection, using
' its own transaction only when it opened the connection and none was passed.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports DB.CarryOver.DAT
Imports System.Data.Common
Imports System.Data
Imports DB.CarryOver.DAT.CarryOverDT
Imports DB.DbSum.TABLE
Imports System.Web
Imports ToolsFun


Partial Public Class BudgetDT
    '--------------------------------
    Public Shared Function ActNoToNextYearRest(
        Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = 0, Optional ByVal WordNumSubNo As Integer = -1,
        Optional ByVal CheckExistFlag As Boolean = True,
        Optional ByRef Conn As System.Data.SqlClient.SqlConnection = Nothing,
               Optional ByVal ChgOutlayYearPlan As String = Nothing, Optional ByVal ChgOutlayYear As Integer = 0, Optional ByVal parChkOffSetFlag As String = "1",
        Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing,
        Optional ByVal parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing
    ) As Integer
        ' Accumulates the whole batch of INSERT statements. It is also briefly used for the
        ' existence-check query before being reset to empty.
        Dim SqlStr As String
        Dim ActNextYear As Integer
        ' acmNo reserved for the new next-year record. Every INSERT below writes it together with
        ' TargYear, and it is the positive return value.
        Dim ActNo As Integer
        Dim SqlWhere As String
        ' True only when this method created the connection. That makes it responsible for closing
        ' the connection on every exit path and lets it start its own transaction.
        Dim TransFlag As Boolean
        ' Starts as Nothing. VB string concatenation treats Nothing as empty, so the first +=
        ' simply yields the subquery text.
        Dim LastSql As String
        Dim PayprodSql As String
        ' VisaSql1 gathers the actVisa1 and actMain1 statements, and VisaSql2 the actVisa2 and
        ' actMain2 statements; each is appended to SqlStr as a whole.
        Dim VisaSql1, VisaSql2 As String
        ' Holds the single row returned by the existence check, read by column alias: Cnt,
        ' acmFinalKind and acmNoNew.
        Dim ExistInfo As System.Collections.SortedList
        Dim AcmParts() As String
        ' Holds either a CASE expression or the plain column. It always ends in a comma because it
        ' is spliced in just before V.acvOutlayCode in the actVisa SELECT list.
        Dim OutlayYearSql As String
        ' Year that receives the copy; every source filter below uses TargYear - 1.
        Dim TargYear As Integer
        ' In VB, = against Nothing also matches an empty string, so both Nothing and "" return 0
        ' at once, before any connection is opened.
        If WordNum = Nothing Then
            Return 0
        End If

        ' The base year comes from WebDateFun.GetWorkCYear applied to WorkYear. For example, a
        ' result of 112 makes TargYear 113, so year-112 rows are read and year-113 rows are
        ' written.
        TargYear = WebDateFun.GetWorkCYear(WorkYear, 0) + 1


        ' SqlWhere filters the A alias and is used only by the "@" lookup and the existence check.
        ' The copy statements build their own filters from WordNum.
        SqlWhere = " WHERE A.acmYear=" & (TargYear - 1) ' wyear -1 = 前年度
        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then '2014.08.09 新增以ActNo傳回(以重新更新某件)
                ' Example: "@57" becomes "AND A.acmNo = 57" through Val on the text after the "@".
                ' WordNumSubNo keeps the value passed in, so with the default -1 no sub-number
                ' condition is added and the record is found by acmNo alone.
                SqlWhere += " AND A.acmNo = " & Val(WordNum.Substring(1))
                ' The copy statements below select by word number, so take it from that case.
                WordNum = StrFun.GetDef(MsDbFun.GetDbVal("SELECT A.acmWordNum FROM actMain A " & SqlWhere, Nothing, Nothing, Nothing, -1), "")
            Else
                ' This match uses LIKE, so % or _ inside WordNum act as wildcards, while the
                ' statements below compare acmWordNum with =. Doubled single quotes keep the value
                ' inside the SQL literal, and a null acmWordNum is compared as ''.
                SqlWhere += " AND ISNULL(A.acmWordNum,'') Like '" & Replace(WordNum, "'", "''") & "'"

                ' When selecting by word number, an omitted sub-number means 0, and the filter
                ' below also treats a null acmWordNumSubNo as 0. For example, WordNum "A12" with
                ' no sub-number matches only the row whose sub-number is 0 or null.
                If WordNumSubNo < 0 Then WordNumSubNo = 0
            End If
        End If
        ' The value is negative here only on the "@" path, and then no sub-number condition is
        ' added.
        If WordNumSubNo >= 0 Then SqlWhere += " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        ' The trailing semicolon ends the statement, so SqlWhere must be the last text appended to
        ' any query that uses it.
        SqlWhere += ";"

        '--------------------------------------------------------

        If Conn Is Nothing Then
            ' Conn is ByRef, so a connection created here is also handed back in the caller's
            ' variable.
            Conn = MsDbFun.NewConn("", Nothing)
            TransFlag = True
        Else
            ' A connection supplied by the caller is never closed here, and this method never
            ' starts a transaction on it.
            TransFlag = False
        End If
        ' Passing False skips every guard below, so the copy runs even when a next-year record
        ' already exists or the source row has a non-zero acmFinalKind.
        If CheckExistFlag Then
            '---
            ' 00. 檢查已有第二年度的資料
            '---
            SqlStr = "SELECT  Count(A.acmNo) as Cnt,Max(A.acmFinalKind) as acmFinalKind,Max(N.acmNo) as acmNoNew FROM actMain A LEFT OUTER JOIN actMain N ON N.acmYear=A.acmYear+1 AND N.acmBgtKind='1' AND A.acmWordNum=N.acmWordNum AND A.acmWordNumSubNo=N.acmWordNumSubNo AND A.acmKidNum=N.acmKidNum " & SqlWhere

            ' Counts the matching source rows and, through the LEFT JOIN, looks for a next-year
            ' actMain row with acmBgtKind '1' and the same word number, sub-number and acmKidNum.
            ' That is the shape of the header row the batch below inserts. GetDbRow is called
            ' without Conn or parSqlTrans.
            ExistInfo = MsDbFun.GetDbRow(SqlStr, Nothing, Nothing, Nothing, -1)
            ' An existing copy short-circuits with its acmNo negated; for example, next-year
            ' record 57 returns -57. This lets the caller tell "already carried" apart from a
            ' fresh copy (positive) and from "nothing done" (0).
            If StrFun.GetDef(ExistInfo("acmNoNew"), 0) > 0 Then
                ' Each early return closes the connection only when this method opened it.
                If TransFlag Then MsDbFun.CloseConn(Conn)
                Return ExistInfo("acmNoNew") * -1
            End If

            ' Exactly one source row is required. Zero rows, or several (for example a LIKE
            ' pattern hitting more than one word number), return 0 without copying anything.
            If StrFun.GetDef(ExistInfo("Cnt"), 0) <> 1 Then
                If TransFlag Then MsDbFun.CloseConn(Conn)
                Return 0
            End If

            ' A null acmFinalKind counts as "0". Any other value returns 0 and leaves the record
            ' in its own year.
            If StrFun.GetDef(ExistInfo("acmFinalKind"), "0") <> "0" Then
                If TransFlag Then MsDbFun.CloseConn(Conn)
                Return 0
            End If

        End If

        ' Subquery listing the source-year acmNo values whose acmPassFlag is '1' and whose
        ' acmWordNum equals WordNum exactly. Unlike the existence check, it filters by neither
        ' sub-number nor acmKidNum, so every such record qualifies. It is spliced into the
        ' actVisa, actVisa1, actVisa2, actMain2, actPayVisa and actPay statements.
        LastSql += " (SELECT  Z.acmNo "
        LastSql += " FROM actMain Z "
        LastSql += " Where Z.acmYear= " & (TargYear - 1) & " And IsNull(Z.acmPassFlag,'0') = '1' "
        LastSql += " And Z.acmWordNum= '" & Replace(WordNum, "'", "''") & "'"
        ' Because Z.acmNo is one of the GROUP BY keys, each acmNo appears once; the first key
        ' never merges rows further.
        LastSql += " GROUP BY   ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear, Z.acmNo ) "

        '---
        ' 99. 檢查已有第二年度的資料
        '---

        ActNextYear = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", TargYear, "bgtNo", 1, False, Nothing, Nothing)
        ' The number reserved here for actMain in TargYear, on Conn and parSqlTrans, becomes acmNo
        ' for every inserted row. When this method later starts its own transaction, this call has
        ' already run with parSqlTrans still Nothing.
        ActNo = MsDbFun.GetDbTableYearInc("actMain", "acmYear", TargYear, "acmNo", 1, False, Conn, parSqlTrans)

        ' From here on, SqlStr only gathers statements. Nothing runs until the single call inside
        ' the Try, so the INSERTs execute in the order they are appended.
        SqlStr = ""

        '--------------------------------------------------
        ' 產生 actDtlProd
        '--------------------------------------------------

        SqlStr += " INSERT INTO actDtlProd(acmYear, acmNo, acmNo1, acdNo, acdProdCode, acdProdName, acdProdRule, " & vbCrLf
        SqlStr += "acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, " & vbCrLf
        SqlStr += "acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, " & vbCrLf
        SqlStr += "acdProdPriceFac3, acdProdMoneyFac3) " & vbCrLf
        ' Each detail row is re-keyed to TargYear and ActNo while acmNo1 and acdNo keep their old
        ' values, so the sub-record numbering carries over. acdMoney and the other columns are
        ' copied unchanged.
        SqlStr += " SELECT " & TargYear & " as acmYear," & ActNo & " as acmNo, DD.acmNo1, DD.acdNo, DD.acdProdCode, DD.acdProdName, DD.acdProdRule, " & vbCrLf
        SqlStr += "DD.acdProdSup, DD.acdProdUnit, DD.acdProdQry, DD.acdMemo, DD.acdProdPrice, DD.acdMoney, " & vbCrLf
        SqlStr += "DD.acdProdPriceFac1, DD.acdProdMoneyFac1, DD.acdProdPriceFac2, DD.acdProdMoneyFac2, " & vbCrLf
        SqlStr += "DD.acdProdPriceFac3, DD.acdProdMoneyFac3 " & vbCrLf
        SqlStr += " FROM actDtlProd DD " & vbCrLf
        SqlStr += " JOIN " & vbCrLf
        SqlStr += " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbCrLf
        ' Details are matched through actMain1 when the record has sub-rows, and otherwise at
        ' acmNo1 0. For example, record 57 with actMain1 rows 1 and 2 copies details under acmNo1
        ' 1 and 2, while a record without actMain1 copies those under 0.
        SqlStr += " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf

        ' Correlated IN subquery: only source-year records with acmPassFlag '1' and exactly this
        ' word number are eligible.
        SqlStr += " WHERE  M.acmYear =" & (TargYear - 1) & " AND (M.acmNo IN " & vbCrLf
        SqlStr += " ((SELECT  Z.acmNo  " & vbCrLf
        SqlStr += " FROM actMain Z " & vbCrLf
        SqlStr += " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf
        SqlStr += " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'"
        SqlStr += " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf
        ' Only sub-records with money left are copied. The remainder is the actMain1 amount (or
        ' the actMain amount when there is no actMain1 row) minus all actPayVisa acvMoney plus
        ' acvAdjustMoney for the same year, acmNo and acmNo1. Example: 1000 with payments of 600
        ' and adjustments of 50 leaves 350 and is copied; a fully paid 1000 leaves 0 and is not.
        SqlStr += " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbCrLf
        SqlStr += " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf
        SqlStr += " FROM actPayVisa PVD " & vbCrLf
        SqlStr += " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbCrLf
        SqlStr += "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbCrLf
        SqlStr += "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbCrLf
        SqlStr += "   ) >0  "
        ' Statements in the one batch are separated by semicolons and blank lines.
        SqlStr += " ; " & vbCrLf & vbCrLf

        '--------------------------------------------------
        ' 產生 actMainProd
        '--------------------------------------------------


        SqlStr += " INSERT INTO actMainProd(acmYear, acmNo, acmNo1, acmProdAssFlag, acmProdAssDate, acmProdAssDTime, " & vbCrLf
        SqlStr += "acmProdAssUser, acmProdCaseKind, acmProdChkFlag, acmProdChkDTime, " & vbCrLf
        SqlStr += "acmProdChkUser, acmProdCaseFlag, acmProdCaseDTime, acmProdCaseUser, " & vbCrLf
        SqlStr += "acmProdCaseNum, acmProdCaseName, acmProdCaseDate, " & vbCrLf
        SqlStr += "acmProdCaseVDate, acmProdFactory, acmProdFactory1, acmProdFactory2, " & vbCrLf
        SqlStr += "acmProdFactory3) " & vbCrLf
        ' Product header rows are re-keyed the same way as the details, keeping acmNo1, and all
        ' product and case fields are copied verbatim.
        SqlStr += " SELECT " & TargYear & " as acmYear," & ActNo & " as acmNo, DD.acmNo1, " & vbCrLf
        SqlStr += "DD.acmProdAssFlag, DD.acmProdAssDate, DD.acmProdAssDTime, " & vbCrLf
        SqlStr += "DD.acmProdAssUser, DD.acmProdCaseKind, DD.acmProdChkFlag, DD.acmProdChkDTime, " & vbCrLf
        SqlStr += "DD.acmProdChkUser, DD.acmProdCaseFlag, DD.acmProdCaseDTime, DD.acmProdCaseUser, " & vbCrLf
        SqlStr += "DD.acmProdCaseNum, DD.acmProdCaseName, DD.acmProdCaseDate, " & vbCrLf
        SqlStr += "DD.acmProdCaseVDate, DD.acmProdFactory, DD.acmProdFactory1, DD.acmProdFactory2, " & vbCrLf
        SqlStr += "DD.acmProdFactory3 " & vbCrLf
        SqlStr += " FROM actMainProd DD " & vbCrLf
        SqlStr += " JOIN " & vbCrLf
        SqlStr += " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbCrLf
        SqlStr += " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf

        SqlStr += " WHERE  M.acmYear =" & (TargYear - 1) & " AND (M.acmNo IN " & vbCrLf
        SqlStr += " ((SELECT  Z.acmNo  " & vbCrLf
        SqlStr += " FROM actMain Z " & vbCrLf
        SqlStr += " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf
        SqlStr += " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'"
        SqlStr += " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf
        ' Same eligibility test as the detail copy above, so product headers and details are
        ' carried for the same sub-records.
        SqlStr += " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbCrLf
        SqlStr += " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf
        SqlStr += " FROM actPayVisa PVD " & vbCrLf
        SqlStr += " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbCrLf
        SqlStr += "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbCrLf
        SqlStr += "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbCrLf
        SqlStr += "   ) >0  "

        '---
        ' 02. 建立 actVisa
        '--
        If ChgOutlayYearPlan <> Nothing Then
            ' ChgOutlayYearPlan is a comma list of plan-code prefixes. Each non-blank, trimmed
            ' part becomes one LIKE 'prefix%' term, and the terms are joined with OR.
            AcmParts = ChgOutlayYearPlan.Split(",")
            For ii As Integer = 0 To AcmParts.Length - 1
                If Trim(AcmParts(ii)) <> Nothing Then
                    If OutlayYearSql <> Nothing Then OutlayYearSql += " OR "
                    OutlayYearSql += "acvPlanCode LIKE '" & Replace(Trim(AcmParts(ii)), "'", "''") & "%'"
                End If
            Next
            If OutlayYearSql <> Nothing Then
                ' A zero or negative ChgOutlayYear falls back to TargYear.
                If ChgOutlayYear <= 0 Then
                    ChgOutlayYear = TargYear
                End If
                ' Example: "A1, B2" with ChgOutlayYear 0 and TargYear 113 yields (CASE WHEN
                ' acvPlanCode LIKE 'A1%' OR acvPlanCode LIKE 'B2%' THEN 113 ELSE V.acvOutlayYear
                ' END), so matching visas get the new outlay year. This affects only the actVisa
                ' copy; actVisa1 and actVisa2 keep their source outlay years.
                OutlayYearSql = "(CASE WHEN " & OutlayYearSql & " THEN " & ChgOutlayYear & " ELSE V.acvOutlayYear END),"
            Else
                ' A list holding only blanks or commas, such as " , ", produces no terms and keeps
                ' the source outlay year.
                OutlayYearSql = "V.acvOutlayYear,"
            End If
        Else
            OutlayYearSql = "V.acvOutlayYear,"
        End If

        ' Visa rows are keyed by TargYear, ActNo and the old acvNo, and the outlay year column
        ' comes from OutlayYearSql.
        SqlStr += " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag) "
        ' DISTINCT is needed because the outer joins to actVisa1 and actVisa2 repeat V once per
        ' matching revision row. Every selected value depends only on V and correlated subqueries,
        ' so the repeats are identical and collapse to one.
        SqlStr += " SELECT DISTINCT  " & TargYear & " as acmYear," & ActNo & " as acmNo, V.acvNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode,"
        SqlStr += OutlayYearSql
        SqlStr += "V.acvOutlayCode " & vbCrLf
        ' acvMoney sums the latest amount in each revision chain (actVisa2 over actVisa1 over
        ' actVisa) for V's key. It then subtracts non-prepaid actPayVisa payments with their
        ' adjustments, and all actPayVisa1 amounts. Example: two actVisa1 rows of 300 and 500 sum
        ' to 800; with 300 paid and 100 in actPayVisa1, 400 is carried.
        SqlStr += ", ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbCrLf
        SqlStr += " FROM actVisa VD " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbCrLf
        SqlStr += " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbCrLf
        SqlStr += " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbCrLf
        SqlStr += " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbCrLf
        SqlStr += " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbCrLf
        SqlStr += " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbCrLf
        SqlStr += " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa PVD " & vbCrLf
        ' A null acvPrePayFlag counts as '0'. Rows flagged '1' are left out of this deduction and
        ' are instead copied into the new record by the actPayVisa statement near the end.
        SqlStr += " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbCrLf
        SqlStr += " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa1 PVD1 " & vbCrLf
        SqlStr += " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " & vbCrLf
        SqlStr += " ) AS acvMoney " & vbCrLf
        SqlStr += " , V.acvMemo " & vbCrLf
        SqlStr += " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag" & vbCrLf
        SqlStr += " FROM actVisa V " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf
        SqlStr += "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf
        SqlStr += "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf
        ' Visas are limited to the records listed by LastSql.
        SqlStr += " Where  V.acmYear = " & (TargYear - 1) & "   And  V.acmNo in ( " & LastSql & " ) " & vbCrLf
        ' The same remainder expression is repeated as the filter, so only visas with a positive
        ' balance are carried.
        SqlStr += " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbCrLf
        SqlStr += " FROM actVisa VD " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbCrLf
        SqlStr += " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbCrLf
        SqlStr += " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbCrLf
        SqlStr += " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbCrLf
        SqlStr += " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbCrLf
        SqlStr += " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbCrLf
        SqlStr += " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa PVD " & vbCrLf
        SqlStr += " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbCrLf
        SqlStr += " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa1 PVD1 " & vbCrLf
        SqlStr += " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " & vbCrLf
        SqlStr += " ) >0 "
        SqlStr += " ; " & vbCrLf & vbCrLf

        '---
        ' 01. 建立 actMain
        '---
        SqlStr += " INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmDay, acmBgtKind, acmBgtYear, " & vbCrLf
        SqlStr += "acmBgtMonth, acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " & vbCrLf
        SqlStr += "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " & vbCrLf
        SqlStr += "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " & vbCrLf
        SqlStr += "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " & vbCrLf
        SqlStr += "acmWorkLevelKind, acmWorkMapNo, acmMoney, acmMemo, acmSubMemo, " & vbCrLf
        SqlStr += "acmBillCnt, acmRepayKind, acmDtlMoney, acmProdLevelKind, " & vbCrLf
        SqlStr += "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " & vbCrLf
        SqlStr += "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " & vbCrLf
        SqlStr += "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " & vbCrLf
        SqlStr += "--2015.01.15 增加寫入acmTopWordNum、acmSourWordNum " & vbCrLf
        SqlStr += "--acmFinalKind, acmFinalDate, acmBgtAcmNo ) " & vbCrLf
        ' Each "--" SQL comment in the batch ends at its own vbCrLf. Dropping that vbCrLf would
        ' comment out the SQL that follows on the same line.
        SqlStr += " acmFinalKind, acmFinalDate, acmBgtAcmNo,acmTopWordNum ,acmSourWordNum  ) " & vbCrLf
        SqlStr += " --  " & vbCrLf
        ' The new header gets month and day 1 and acmBgtKind '1'. acmBgtYear and acmBgtMonth take
        ' the source's year and month, and acmBgtAcmNo points back to the source acmNo.
        SqlStr += " SELECT DISTINCT " & TargYear & " as acmYear," & ActNo & " as acmNo, " & vbCrLf
        SqlStr += "M.acmKidNum, 1,1, '1', M.acmYear as acmBgtYear, M.acmMonth as acmBgtMonth, " & vbCrLf
        SqlStr += "M.acmBgtUnitNo, M.acmBgtUnitSubNo, M.acmWord, M.acmWordNum, " & vbCrLf
        SqlStr += "M.acmWordNumSubNo, M.acmMarkDate, M.acmMarkUnitNo, M.acmMarkUserNo, " & vbCrLf
        SqlStr += "M.acmMarkUnitSubNo, M.acmWorkUnitNo, M.acmWorkUnitSubNo, M.acmWorkUserNo, " & vbCrLf
        SqlStr += "M.acmWorkRankNo, M.acmWorkRankKind, M.acmWorkLevelNo, M.acmWorkLevelName, " & vbCrLf
        SqlStr += "M.acmWorkLevelKind, M.acmWorkMapNo, " & vbCrLf
        ' acmMoney sums the latest amount across actMain, actMain1 and actMain2 for the record,
        ' then subtracts the non-prepaid actPayVisa and the actPayVisa1 totals. Payments are
        ' matched on acmNoPrv when it is set, else on acmNo, so amounts booked under another
        ' record that points back here are deducted too.
        SqlStr += "  ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " & vbCrLf
        SqlStr += " FROM  actMain MD " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo) " & vbCrLf
        SqlStr += " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " & vbCrLf
        SqlStr += " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) - " & vbCrLf
        SqlStr += " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " & vbCrLf
        SqlStr += " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(PVD1.acmNoPrv, PVD1.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  " & vbCrLf
        SqlStr += "  ) AS acmMoney, " & vbCrLf
        SqlStr += "M.acmMemo, M.acmSubMemo, " & vbCrLf
        SqlStr += "M.acmBillCnt, M.acmRepayKind, " & vbCrLf
        ' acmDtlMoney reads the actDtlProd rows inserted earlier in this same batch for TargYear
        ' and ActNo at acmNo1 0. The actDtlProd INSERT must therefore stay ahead of this one;
        ' placed after it, this sum would be 0.
        SqlStr += "(SELECT ISNULL(SUM(acdMoney),0) FROM actDtlProd as D WHERE D.acmYear=" & TargYear & " AND D.acmNo=" & ActNo & " And D.acmNo1= 0) as acmDtlMoney, " & vbCrLf
        SqlStr += "M.acmProdLevelKind, " & vbCrLf
        SqlStr += "M.acmProdVisaKind, M.acmProdKind, M.acmPayName, M.acmPayReMoney, " & vbCrLf
        SqlStr += "M.acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, " & vbCrLf
        SqlStr += "M.acmModifyUser, M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, " & vbCrLf
        SqlStr += "--2015.01.15 補上M.acmTopWordNum ,M.acmSourWordNum  " & vbCrLf
        SqlStr += "--M.acmFinalKind, M.acmFinalDate, M.acmNo As acmBgtAcmNo " & vbCrLf
        ' acmTopWordNum and acmSourWordNum are carried so the copy keeps the values used by the
        ' grouping key in the word-number subqueries.
        SqlStr += " M.acmFinalKind, M.acmFinalDate, M.acmNo As acmBgtAcmNo,M.acmTopWordNum ,M.acmSourWordNum  " & vbCrLf
        SqlStr += "---------------------------------------------------" & vbCrLf
        SqlStr += " FROM actMain M " & vbCrLf
        SqlStr += " Left Join actMain1 M1 On M.acmYear = M1.acmYear And M.acmNo=M1.acmNo  " & vbCrLf
        ' These joins repeat M once per actMain1 or actMain2 row, but all repeats share M's year
        ' and acmNo. Every repeat therefore computes the same values, and DISTINCT leaves one
        ' header row.
        SqlStr += " Left Join actMain2 M2 On M2.acmYear = IsNull(M1.acmYear, M.acmYear) And M2.acmNo=IsNull(M1.acmNo, M.acmNo) And M2.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf
        SqlStr += " WHERE  M.acmYear =" & (TargYear - 1) & " AND (M.acmNo IN " & vbCrLf
        SqlStr += " ((SELECT  Z.acmNo  " & vbCrLf
        SqlStr += " FROM actMain Z " & vbCrLf
        SqlStr += " WHERE Z.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf
        SqlStr += " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'"
        SqlStr += " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf
        ' The filter reuses the acmMoney expression, so a record whose total remainder is zero or
        ' negative gets no header row.
        SqlStr += " And ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " & vbCrLf
        SqlStr += " FROM  actMain MD " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo " & vbCrLf
        SqlStr += " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo) " & vbCrLf
        SqlStr += " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " & vbCrLf
        SqlStr += " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) - " & vbCrLf
        SqlStr += " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " & vbCrLf
        SqlStr += " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        SqlStr += " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf
        SqlStr += " AND IsNull(PVD1.acmNoPrv, PVD1.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  " & vbCrLf
        SqlStr += "  ) >0 " & vbCrLf
        SqlStr += " ; " & vbCrLf & vbCrLf

        ' VisaSql1 starts as Nothing, which concatenation treats as empty.
        VisaSql1 += "  Insert Into actVisa1 ( " & vbCrLf
        VisaSql1 += "  acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbCrLf
        VisaSql1 += ", acvBgtYear, acvBgtMonth " & vbCrLf
        VisaSql1 += ", acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf
        VisaSql1 += ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf
        VisaSql1 += ", acvPrePayFlag, acvVisaMoney " & vbCrLf
        VisaSql1 += ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf
        VisaSql1 += ") " & vbCrLf
        VisaSql1 += " Select  " & vbCrLf
        VisaSql1 += "   " & TargYear & " AS acmYear, " & ActNo & " AS acmNo " & vbCrLf
        ' Key columns take the actVisa2 value when a revision exists, else the actVisa1 value.
        ' acvOutlayYear always comes from actVisa1 and is not changed by ChgOutlayYearPlan.
        VisaSql1 += " , ISNULL(V2.acvNo, V1.acvNo) AS acvNo, ISNULL(V2.acmNo1, V1.acmNo1) AS acmNo1 " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvNo1, V1.acvNo1) AS acvNo1 " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvBgtYear, V1.acvBgtYear) AS acvBgtYear " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvBgtMonth, V1.acvBgtMonth) AS acvBgtMonth, ISNULL(V2.acvPlanCode, V1.acvPlanCode) AS acvPlanCode " & vbCrLf
        VisaSql1 += " , V1.acvOutlayYear " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvOutlayCode, V1.acvOutlayCode) AS acvOutlayCode " & vbCrLf
        VisaSql1 += " , ISNULL(V1.acvBgtSourceCode, V1.acvBgtSourceCode) AS acvBgtSourceCode " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvAccKind, V1.acvAccKind) AS acvAccKind, ISNULL(V1.acvBizCode, V1.acvBizCode) AS acvBizCode " & vbCrLf
        VisaSql1 += " , ISNULL(V1.acvPrePayFlag, V1.acvPrePayFlag) AS acvPrePayFlag, ISNULL(V2.acvVisaMoney, V1.acvVisaMoney) AS acvVisaMoney " & vbCrLf
        ' The remainder deducts payments matched at every key level, with acmNo2 and acvNo2 taken
        ' as 0 when there is no actVisa2 row. Non-prepaid actPayVisa rows and all actPayVisa1 rows
        ' are counted.
        VisaSql1 += " ,  ISNULL(V2.acvMoney, V1.acvMoney) - " & vbCrLf
        VisaSql1 += "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += " FROM  actPayVisa PVD " & vbCrLf
        VisaSql1 += " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf
        VisaSql1 += " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf
        VisaSql1 += " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " & vbCrLf
        VisaSql1 += " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0) And IsNull(PVD.acvPrePayFlag,'0')='0' ) " & vbCrLf
        VisaSql1 += "   - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo1 = IsNull(V2.acvNo1, V1.acvNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo2 = IsNull(V2.acmNo2, 0) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo2 = IsNull(V2.acvNo2, 0) " & vbCrLf
        VisaSql1 += " ) AS acvMoney " & vbCrLf
        VisaSql1 += " , ISNULL(V2.acvMemo, V1.acvMemo) AS acvMemo,  ISNULL(V1.acvFinalKind, V1.acvFinalKind) AS acvFinalKind " & vbCrLf
        VisaSql1 += "--2015.01.16 acmNoPrv改給空值,update時在給正確的值 , ISNULL(V2.acvFinalDate, V1.acvFinalDate) AS acvFinalDate, 0 AS acvAdjustMoney," & ActNo & " AS acmNoPrv  " & vbCrLf
        ' acvAdjustMoney restarts at 0, and acmNoPrv is written as NULL in the new year.
        VisaSql1 += " , ISNULL(V2.acvFinalDate, V1.acvFinalDate) AS acvFinalDate, 0 AS acvAdjustMoney,NULL AS acmNoPrv  " & vbCrLf
        ' The LEFT JOIN yields one row per actVisa2 revision under a given actVisa1 row, or the
        ' actVisa1 row alone when it has no revision.
        VisaSql1 += " From actVisa1 V1 Left Join actVisa2 V2 On V1.acmYear = V2.acmYear And V1.acmNo=V2.acmNo And V1.acmNo=V2.acmNo And V1.acmNo1=V2.acmNo1 And V1.acvNo=V2.acvNo And V1.acvNo1=V2.acvNo1 " & vbCrLf
        VisaSql1 += " Where  V1.acmYear = " & (TargYear - 1) & vbCrLf
        VisaSql1 += "   And  V1.acmNo in ( " & LastSql & " ) " & vbCrLf
        ' The filter repeats the remainder, with IsNull around each subquery, and keeps only
        ' positive balances.
        VisaSql1 += "   And  ISNULL(V2.acvMoney, V1.acvMoney) - " & vbCrLf
        VisaSql1 += "            IsNull((SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += " FROM  actPayVisa PVD " & vbCrLf
        VisaSql1 += " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf
        VisaSql1 += " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf
        VisaSql1 += " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " & vbCrLf
        VisaSql1 += " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) " & vbCrLf
        VisaSql1 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(V2.acmYear, V1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo = IsNull(V2.acmNo, V1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo = IsNull(V2.acvNo, V1.acvNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo1 = IsNull(V2.acvNo1, V1.acvNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo2 = IsNull(V2.acmNo2, 0) " & vbCrLf
        VisaSql1 += " AND PVD1.acvNo2 = IsNull(V2.acvNo2, 0) " & vbCrLf
        VisaSql1 += "),0) >0 "
        VisaSql1 += " ;" & vbCrLf & vbCrLf

        '---
        ' 03. 建立 actMain1
        '--
        VisaSql1 += "  Insert Into actMain1 ( " & vbCrLf
        VisaSql1 += "   acmYear, acmNo, acmNo1, acmMonth, acmDay " & vbCrLf
        VisaSql1 += " , acmBgtUnitNo, acmBgtUnitSubNo, acmMarkDate, acmTeaCode " & vbCrLf
        VisaSql1 += " , acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo, acmWorkUnitNo " & vbCrLf
        VisaSql1 += " , acmWorkUnitSubNo, acmWorkUserNo, acmWorkRankNo, acmWorkLevelNo " & vbCrLf
        VisaSql1 += " , acmWorkLevelName, acmWorkRankKind, acmWorkLevelKind, acmWorkMapNo " & vbCrLf
        VisaSql1 += " , acmMoney, acmMemo, acmBillCnt, acmRepayKind, acmProdLevelKind " & vbCrLf
        VisaSql1 += " , acmProdVisaKind, acmProdKind, acmPayName " & vbCrLf
        VisaSql1 += " , acmPayReMoney, acmPayReMemo  " & vbCrLf
        VisaSql1 += " , acmCreateDTime, acmCreateUser, acmModifyDTime, acmModifyUser  " & vbCrLf
        VisaSql1 += " , acmPassFlag, acmPassDate, acmPassDTime, acmPassUser  " & vbCrLf
        VisaSql1 += " , acmFinalKind, acmFinalDate " & vbCrLf
        VisaSql1 += " ) " & vbCrLf
        VisaSql1 += "  Select " & vbCrLf
        VisaSql1 += "   " & TargYear & " AS acmYear," & ActNo & " AS acmNo " & vbCrLf
        ' Each actMain1 sub-record is re-keyed to TargYear and ActNo, keeps its acmNo1 and gets
        ' month and day 1. Work fields come straight from actMain1.
        VisaSql1 += " , ISNULL(M2.acmNo1, M1.acmNo1) AS acmNo1, 1 AS acmMonth " & vbCrLf
        VisaSql1 += " , 1 AS acmDay, M1.acmBgtUnitNo, M1.acmBgtUnitSubNo " & vbCrLf
        VisaSql1 += " , ISNULL(M2.acmMarkDate, M1.acmMarkDate) AS acmMarkDate, ISNULL(M2.acmTeaCode, M1.acmTeaCode) AS acmTeaCode " & vbCrLf
        VisaSql1 += " , ISNULL(M2.acmMarkUnitNo, M1.acmMarkUnitNo) AS acmMarkUnitNo " & vbCrLf
        VisaSql1 += " , ISNULL(M2.acmMarkUnitSubNo, M1.acmMarkUnitSubNo) AS acmMarkUnitSubNo " & vbCrLf
        VisaSql1 += " , ISNULL(M2.acmMarkUserNo, M1.acmMarkUserNo) AS acmMarkUserNo, M1.acmWorkUnitNo " & vbCrLf
        VisaSql1 += " , M1.acmWorkUnitSubNo, M1.acmWorkUserNo, M1.acmWorkRankNo, M1.acmWorkLevelNo " & vbCrLf
        VisaSql1 += " , M1.acmWorkLevelName, M1.acmWorkRankKind, M1.acmWorkLevelKind, M1.acmWorkMapNo " & vbCrLf
        ' acmMoney is the actMain2 or actMain1 amount minus the non-prepaid actPayVisa and all
        ' actPayVisa1 amounts, matched on year, acmNo, acmNo1 and acmNo2 (taken as 0 when there is
        ' no actMain2 row).
        VisaSql1 += " , ISNULL(M2.acmMoney, M1.acmMoney) - " & vbCrLf
        VisaSql1 += " IsNull((SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf
        VisaSql1 += " FROM actPayVisa PVD " & vbCrLf
        VisaSql1 += " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) " & vbCrLf
        VisaSql1 += "   And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) " & vbCrLf
        VisaSql1 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo = IsNull(M2.acmNo, M1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo2 = IsNull(M2.acmNo2, 0) " & vbCrLf
        VisaSql1 += " ),0) " & vbCrLf
        VisaSql1 += "  As acmMoney " & vbCrLf
        VisaSql1 += " , M1.acmMemo, M1.acmBillCnt, M1.acmRepayKind, M1.acmProdLevelKind " & vbCrLf
        VisaSql1 += " , M1.acmProdVisaKind,M1.acmProdKind, M1.acmPayName " & vbCrLf
        VisaSql1 += " , M1.acmPayReMoney,M1.acmPayReMemo " & vbCrLf
        VisaSql1 += " , M1.acmCreateDTime, M1.acmCreateUser,M1.acmModifyDTime, M1.acmModifyUser " & vbCrLf
        VisaSql1 += " , M1.acmPassFlag, M1.acmPassDate, M1.acmPassDTime, M1.acmPassUser " & vbCrLf
        VisaSql1 += " , M1.acmFinalKind, M1.acmFinalDate " & vbCrLf
        VisaSql1 += " FROM actMain1 M1 " & vbCrLf
        VisaSql1 += " LEFT OUTER JOIN actMain2 M2 ON M1.acmYear = M2.acmYear AND  M1.acmNo = M2.acmNo And M1.acmNo1 = M2.acmNo1 " & vbCrLf
        VisaSql1 += " WHERE  M1.acmYear =" & (TargYear - 1) & vbCrLf
        ' Applies the same passed, same-word-number restriction as the other statements, here
        ' through a correlated subquery instead of LastSql.
        VisaSql1 += " AND (M1.acmNo IN " & vbCrLf
        VisaSql1 += " ((SELECT  Z.acmNo  " & vbCrLf
        VisaSql1 += " FROM actMain Z " & vbCrLf
        VisaSql1 += " WHERE Z.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf
        VisaSql1 += " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf
        VisaSql1 += " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'" & vbCrLf
        VisaSql1 += " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf
        ' Only sub-records with a positive remainder are copied.
        VisaSql1 += " And  ISNULL(M2.acmMoney, M1.acmMoney) - " & vbCrLf
        VisaSql1 += " IsNull((SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf
        VisaSql1 += "--20160112 [mdf]:FROM actPayVisa1 改為 actPayVisa" & vbCrLf
        VisaSql1 += " --FROM actPayVisa1 PVD " & vbCrLf
        VisaSql1 += " FROM actPayVisa PVD " & vbCrLf
        VisaSql1 += " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf
        VisaSql1 += "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0) " & vbCrLf
        VisaSql1 += "   And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) " & vbCrLf
        VisaSql1 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql1 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo = IsNull(M2.acmNo, M1.acmNo) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf
        VisaSql1 += " AND PVD1.acmNo2 = IsNull(M2.acmNo2, 0) " & vbCrLf
        VisaSql1 += " ),0) " & vbCrLf
        VisaSql1 += ">0  "
        ' The semicolon closes the actMain1 statement, whose text ends with its filter.
        SqlStr += VisaSql1 & ";" & vbCrLf

        '---
        ' 04. 建立 actVisa2
        '--
        VisaSql2 += "  Insert Into actVisa2 ( " & vbCrLf
        VisaSql2 += "  acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += ", acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += ", acvPrePayFlag, acvVisaMoney " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += " ) " & vbCrLf
        VisaSql2 += " Select    " & vbCrLf
        ' actVisa2 rows keep all their sub-keys and fields; only the year and acmNo change.
        VisaSql2 += "  " & TargYear & " As acmYear, " & ActNo & " as acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf
        VisaSql2 += vbCrLf
        VisaSql2 += ", acvBgtYear, acvBgtMonth, acvPlanCode" & vbCrLf
        VisaSql2 += " ,  acvOutlayYear" & vbCrLf
        VisaSql2 += ", acvOutlayCode " & vbCrLf
        VisaSql2 += ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf
        VisaSql2 += ", acvPrePayFlag, acvVisaMoney " & vbCrLf
        ' The remainder subtracts non-prepaid actPayVisa amounts and actPayVisa1 amounts, matched
        ' on every key level of the revision row.
        VisaSql2 += ", acvMoney - " & vbCrLf
        VisaSql2 += "          IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbCrLf
        VisaSql2 += " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf
        VisaSql2 += " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf
        VisaSql2 += " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf
        VisaSql2 += " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 " & vbCrLf
        VisaSql2 += " And IsNull(PVD.acvPrePayFlag,'0')='0') ,0)" & vbCrLf
        VisaSql2 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql2 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = V2.acmYear " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo = V2.acmNo " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo = V2.acvNo " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo1 = V2.acmNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo1 = V2.acvNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo2 =V2.acmNo2 " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo2 = V2.acvNo2 " & vbCrLf
        VisaSql2 += " ),0) " & vbCrLf
        VisaSql2 += " as acvMoney  " & vbCrLf
        VisaSql2 += "--2015.01.16 acmNoPrv改給空值,update時在給正確的值, acvMemo, acvFinalKind, acvFinalDate, 0 As acvAdjustMoney , " & ActNo & " as acmNoPrv " & vbCrLf
        ' acvAdjustMoney restarts at 0, and acmNoPrv is written as NULL.
        VisaSql2 += ", acvMemo, acvFinalKind, acvFinalDate, 0 As acvAdjustMoney ,NULL as acmNoPrv " & vbCrLf
        VisaSql2 += " From actVisa2 V2 " & vbCrLf
        ' Only revision rows of the LastSql records that still have a positive balance are copied.
        VisaSql2 += " Where  V2.acmYear = " & (TargYear - 1) & vbCrLf
        VisaSql2 += "   And  V2.acmNo in ( " & LastSql & " ) " & vbCrLf
        VisaSql2 += "   And  V2.acvMoney - IsNull(( " & vbCrLf
        VisaSql2 += " Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney From actPayVisa PVD Where PVD.acmYear= V2.acmYear  And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1  and PVD.acmNo2= V2.acmNo2   " & vbCrLf
        VisaSql2 += " And PVD.acvNo= V2.acvNo  And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 And IsNull(PVD.acvPrePayFlag,'0') ='0' ),0) " & vbCrLf
        VisaSql2 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql2 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = V2.acmYear " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo = V2.acmNo " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo = V2.acvNo " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo1 = V2.acmNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo1 = V2.acvNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo2 =V2.acmNo2 " & vbCrLf
        VisaSql2 += " AND PVD1.acvNo2 = V2.acvNo2 " & vbCrLf
        VisaSql2 += " ),0) " & vbCrLf
        VisaSql2 += "  >0  " & vbCrLf
        VisaSql2 += " ;" & vbCrLf & vbCrLf

        '---
        ' 06. 建立 actMain2
        '--
        VisaSql2 += " Insert Into actMain2 (  " & vbCrLf
        VisaSql2 += "  acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay, acmMarkDate, acmTeaCode " & vbCrLf
        VisaSql2 += ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf
        VisaSql2 += ", acmMoney, acmMemo, acmCreateDTime " & vbCrLf
        VisaSql2 += ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf
        VisaSql2 += ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf
        VisaSql2 += " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf
        VisaSql2 += " ) " & vbCrLf
        VisaSql2 += " Select " & vbCrLf
        ' actMain2 rows keep acmNo1 and acmNo2 and get month and day 1 in the new year.
        VisaSql2 += "  " & TargYear & " as acmYear, " & ActNo & "  acmNo, acmNo1, acmNo2, 1 as acmMonth, 1 as  acmDay, acmMarkDate, acmTeaCode " & vbCrLf
        VisaSql2 += ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf
        ' acmMoney deducts payments matched on year, acmNo, acmNo1 and acmNo2. The WHERE repeats
        ' this expression to keep only positive balances.
        VisaSql2 += ", acmMoney - " & vbCrLf
        VisaSql2 += "             IsNull(( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf
        VisaSql2 += " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 " & vbCrLf
        VisaSql2 += " And IsNull(PVD.acvPrePayFlag,'0')='0'),0) " & vbCrLf
        VisaSql2 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql2 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = M2.acmYear " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo = M2.acmNo " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo1 = M2.acmNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo2 =M2.acmNo2 " & vbCrLf
        VisaSql2 += " ),0) " & vbCrLf
        VisaSql2 += "as acmMoney" & vbCrLf
        VisaSql2 += ", acmMemo, acmCreateDTime " & vbCrLf
        VisaSql2 += ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf
        VisaSql2 += ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf
        VisaSql2 += " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf
        VisaSql2 += " From actMain2 M2 " & vbCrLf
        VisaSql2 += " Where  M2.acmYear = " & (TargYear - 1) & "   And  M2.acmNo in ( " & LastSql & " ) " & vbCrLf
        VisaSql2 += "   And  M2.acmMoney - IsNull(( " & vbCrLf
        VisaSql2 += " Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2  " & vbCrLf
        VisaSql2 += " And IsNull(PVD.acvPrePayFlag,'0')='0'),0) " & vbCrLf
        VisaSql2 += "   - IsNull(( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbCrLf
        VisaSql2 += "           FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = M2.acmYear " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo = M2.acmNo " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo1 = M2.acmNo1 " & vbCrLf
        VisaSql2 += " AND PVD1.acmNo2 =M2.acmNo2 " & vbCrLf
        VisaSql2 += " ),0) " & vbCrLf
        VisaSql2 += "   >0  "
        ' Brings the actVisa2 and actMain2 statements into the batch after the actMain1 group.
        SqlStr += VisaSql2 & ";" & vbCrLf

        '---
        ' 05. 建立 actPayVisa    '20150316 取消建立actPayVisaProd
        '--
        PayprodSql = ""

        ' actPayVisa rows are copied only for prepaid entries. Non-prepaid payments stay with the
        ' source year, and they are what the remainders above subtract.
        PayprodSql += "  Insert Into actPayVisa ( " & vbCrLf
        PayprodSql += "   acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf
        PayprodSql += " , acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf
        PayprodSql += " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbCrLf
        PayprodSql += " , acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbCrLf
        PayprodSql += " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbCrLf
        PayprodSql += " , acvExchNo, acvPassMoney, acvPassAdjustMoney, inspect   " & vbCrLf
        PayprodSql += " ) " & vbCrLf
        PayprodSql += " Select    " & vbCrLf
        ' Prepaid payment rows move into the new record with their pay year, pay number and
        ' sub-keys unchanged, while acmNoPrv becomes NULL.
        PayprodSql += "   " & TargYear & " As acmYear, " & ActNo & " as acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf
        PayprodSql += "--105.01.15 , acvNo2, acvSubNo,  " & ActNo & "  as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf
        PayprodSql += " , acvNo2, acvSubNo, NULL as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf
        PayprodSql += " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbCrLf
        ' acvMoney is reduced only by actPayVisa1 rows with the identical full key, pay year, pay
        ' number and acvSubNo. acvAdjustMoney is copied as is, and acvPassAdjustMoney is set to 0.
        PayprodSql += " , acvMoney - " & vbCrLf
        PayprodSql += "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf
        PayprodSql += " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbCrLf
        PayprodSql += " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbCrLf
        PayprodSql += " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbCrLf
        PayprodSql += " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbCrLf
        PayprodSql += " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) as acvMoney  " & vbCrLf
        PayprodSql += " , acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbCrLf
        PayprodSql += " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbCrLf
        PayprodSql += " , acvExchNo, acvPassMoney, 0  As acvPassAdjustMoney, inspect   " & vbCrLf
        PayprodSql += " From actPayVisa PV " & vbCrLf
        PayprodSql += " Where  PV.acmYear = " & (TargYear - 1) & vbCrLf
        ' Requires exactly '1': a null acvPrePayFlag is not treated as prepaid here. This matches
        ' the deductions above, which treat null as '0'.
        PayprodSql += "   And  PV.acvPrePayFlag ='1' " & vbCrLf
        PayprodSql += "   And  PV.acmNo in ( " & LastSql & " ) " & vbCrLf
        ' Only prepaid rows with money left after the actPayVisa1 deduction are carried.
        PayprodSql += "   And  PV.acvMoney - " & vbCrLf
        PayprodSql += "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf
        PayprodSql += " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbCrLf
        PayprodSql += " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbCrLf
        PayprodSql += " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbCrLf
        PayprodSql += " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbCrLf
        PayprodSql += " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) >0" & vbCrLf
        PayprodSql += " ;" & vbCrLf & vbCrLf

        ' Creates one actPay header for each pay year and number referenced by the carried
        ' record's payment rows.
        PayprodSql += " Insert Into actPay (  " & vbCrLf
        PayprodSql += "   acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay " & vbCrLf
        PayprodSql += " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf
        PayprodSql += " , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo, acpDtlMoney " & vbCrLf
        PayprodSql += " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbCrLf
        PayprodSql += " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbCrLf
        PayprodSql += " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbCrLf
        PayprodSql += " ) " & vbCrLf
        PayprodSql += "--20150317 [mdf] : 出現PK錯誤,增加 Distinct " & vbCrLf
        ' Each actPay row joins to every actPayVisa row that points to it, directly or through
        ' acmNoPrv, so the same pay row appears once per payment visa row. Every selected value
        ' depends only on P, so DISTINCT reduces the repeats to one.
        PayprodSql += " Select Distinct " & vbCrLf
        ' Pay headers keep acpPayYear and acpPayNo, which match the values on the actPayVisa rows
        ' copied above under the same new acmNo.
        PayprodSql += "   " & TargYear & " as acmYear, " & ActNo & " as acmNo, P.acpPayYear, P.acpPayNo, 1 As acpPayMonth, 1 As acpPayDay " & vbCrLf
        PayprodSql += " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf
        PayprodSql += " , acpMarkUnitSubNo, acpMarkUserNo " & vbCrLf
        PayprodSql += " , acpMoney " & vbCrLf
        ' acpMoney deducts the actPayVisa1 amounts and the non-prepaid actPayVisa amounts for the
        ' same pay year and number. Both are matched on acmNoPrv when set, otherwise on acmNo.
        PayprodSql += "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbCrLf
        PayprodSql += " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbCrLf
        PayprodSql += "--2015.02.04 要扣除加簽金額 And PVD1.acmNo= P.acmNo  And PVD1.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And IsNull(PVD1.acmNoPrv, PVD1.acmNo) = P.acmNo  And PVD1.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ) ,0) " & vbCrLf
        PayprodSql += "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbCrLf
        PayprodSql += " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbCrLf
        PayprodSql += "--2015.02.04 要扣除加簽金額 And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And IsNull(PVD.acmNoPrv, PVD.acmNo) = P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And  IsNull(PVD.acvPrePayFlag,'0')='0' ),0) As acpMoney " & vbCrLf
        PayprodSql += " , acpMemo, acpDtlMoney " & vbCrLf
        PayprodSql += " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbCrLf
        PayprodSql += " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbCrLf
        PayprodSql += " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, P.acmno1 " & vbCrLf
        PayprodSql += "--2015.02.04 修正加簽資料抓取 From actPay P " & vbCrLf
        PayprodSql += " From   actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear  AND ISNULL(PV.acmNoPrv,PV.acmNo) = P.acmNo " & vbCrLf
        ' The "--" opens a SQL comment that runs to the vbCrLf. Only P.acmYear is filtered on this
        ' line, and the acmNo condition written after it is inactive.
        PayprodSql += " Where  P.acmYear = " & (TargYear - 1) & "--2015.02.04 修正加簽資料抓取   And  P.acmNo in ( " & LastSql & " ) " & vbCrLf
        ' The record restriction is applied through the joined actPayVisa row instead.
        PayprodSql += "   And  PV.acmNo in ( " & LastSql & " ) " & vbCrLf
        ' Only pay headers with a positive remainder are copied.
        PayprodSql += "   And  (acpMoney " & vbCrLf
        PayprodSql += "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbCrLf
        PayprodSql += " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbCrLf
        PayprodSql += " And PVD1.acmNo= P.acmNo And PVD1.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ),0) " & vbCrLf
        PayprodSql += "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0))  " & vbCrLf
        PayprodSql += " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbCrLf
        PayprodSql += " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf
        PayprodSql += " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) ) >0  " & vbCrLf
        ' actPay is the last statement, so it needs no trailing semicolon.
        SqlStr += PayprodSql

        '---------------------------------------------------------------------------
        '                                             更新點一(end)........
        '---------------------------------------------------------------------------

        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Dim OwnTrans As System.Data.SqlClient.SqlTransaction = Nothing
        ' A transaction is begun only on a connection created here, and only when none was passed
        ' in. It is stored in parSqlTrans so the execution call below uses it. With a caller's
        ' connection and no transaction, the batch runs without one started here.
        If TransFlag AndAlso parSqlTrans Is Nothing Then
            OwnTrans = Conn.BeginTransaction()
            parSqlTrans = OwnTrans
        End If
        Try
            ' One call runs every INSERT in the order built above. The transaction in use is
            ' passed along with it.
            MsDbFun.GetDbVal(SqlStr, Nothing, Conn, parSqlTrans, -1)
            ' Commits only a transaction this method began. A transaction supplied by the caller
            ' is left for the caller to commit or roll back.
            If OwnTrans IsNot Nothing Then OwnTrans.Commit()
        Catch ex As Exception
            ' SqlTransaction.Connection becomes Nothing once the transaction has completed, so
            ' Rollback is attempted only while it is still active.
            If OwnTrans IsNot Nothing AndAlso OwnTrans.Connection IsNot Nothing Then OwnTrans.Rollback()
            ' The method's own connection is closed before the exception is rethrown; a caller's
            ' connection stays open.
            If TransFlag Then MsDbFun.CloseConn(Conn)
            Throw ex
        End Try
        ' Reached only after success. The positive ActNo is returned even when the filters
        ' excluded every row and nothing was inserted.
        If TransFlag Then MsDbFun.CloseConn(Conn)
        Return ActNo
    End Function
    '--------------------------------
End Class
