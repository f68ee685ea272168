Imports System.Data.SqlClient, System.Data.SqlDbType
Imports System.Web.HttpContext
Imports ToolsFun
Imports DB.CarryOver.DAT

Partial Public Class BudgetDT

    '正式上 Function ActNoToNextYearRest
    Public Shared Function ActNoToNextYearRest_Old(Optional WordNum As String = Nothing _
                            , Optional ByVal WorkYear As Integer = 0 _
                            , Optional ByVal WordNumSubNo As Integer = -1 _
                            , Optional CheckExistFlag As Boolean = True _
                            , Optional ByRef Conn As SqlConnection = Nothing _
                            , Optional ByVal ChgOutlayYearPlan As String = Nothing _
                            , Optional ByVal ChgOutlayYear As Integer = 0 _
                            , Optional ByVal parCarryTmpPayFlag As String = "1" _
                            , Optional ByVal parResMoney1 As Double = 0 _
                            , Optional ByVal parSqlCm As SqlCommand = Nothing _
                            , Optional ByVal parSqlTran As SqlTransaction = Nothing _
            ) As Integer  'parCarryTmpPayFlag = 1 暫付不結轉 0:全結轉

        ' Carries one passed source-year document into year NowYear under a new acmNo. It returns
        ' the new acmNo, 0 when nothing qualifies, or the existing new-year acmNo negated when the
        ' document was carried before. VB treats a Nothing string as equal to "", so both Nothing
        ' and an empty WordNum return 0 without touching the database.
        If WordNum = Nothing Then
            ' Zero is also what the existence checks return when no single eligible source is
            ' found, so a caller gets the same result for a missing word number and for one that
            ' matches nothing. On this path no acmNo is reserved and no connection is opened.
            Return 0
        End If

        ' The target year is one past the working year, and every source filter reads NowYear - 1.
        ' If GetWorkCYear returns 112, rows from 112 are copied into 113.
        Dim NowYear As Integer = WebDateFun.GetWorkCYear(WorkYear, 0) + 1
        ' Arithmetic binds tighter than &, so NowYear - 1 is computed before it is appended. With
        ' NowYear 113 the filter starts " WHERE A.acmYear=112". strwhere feeds only the existence
        ' query under CheckExistFlag; the copy statements rebuild their own source filter from
        ' sqlstr_TmpActNo.
        Dim strwhere As String = " WHERE A.acmYear=" & NowYear - 1
        ' The early return above has already handled Nothing and "", so WordNum is non-empty here
        ' and exactly one of the two filters below is added.
        If WordNum <> Nothing Then
            ' "@" followed by digits selects by document number instead of word number, so "@12"
            ' filters A.acmNo = 12. Integer.Parse throws on anything else after the "@". In this
            ' mode WordNumSubNo stays as passed, so the default -1 adds no sub-number filter.
            If WordNum.StartsWith("@") Then
                ' The parsed number is appended as digits, so it needs no quoting. Integer.Parse
                ' accepts surrounding spaces and a leading sign, so "@ 12" builds the same filter
                ' as "@12". The same parse is repeated in each copy statement that re-selects the
                ' document, so all of them name the same acmNo.
                strwhere &= " AND A.acmNo = " & Integer.Parse(WordNum.Substring(1))
            Else
                ' Only this check matches by LIKE; the copy statements below compare acmWordNum
                ' with '='. Quotes in WordNum are doubled.
                strwhere &= " AND ISNULL(A.acmWordNum,'') Like '" & Replace(WordNum, "'", "''") & "'"
                ' Word-number lookups always filter on a sub-number; a negative one becomes 0.
                If WordNumSubNo < 0 Then WordNumSubNo = 0
            End If
        End If
        ' ISNULL lets a NULL sub-number match 0.
        If WordNumSubNo >= 0 Then strwhere &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        ' The semicolon ends the existence query only. A full example for word number X with the
        ' default sub-number: " WHERE A.acmYear=112 AND ISNULL(A.acmWordNum,'') Like 'X' AND
        ' ISNULL(A.acmWordNumSubNo,0)= 0;".
        strwhere &= ";"

        ' CloseFlag records whether this call owns Conn, and it is True only when the connection
        ' is created just below. Every exit path tests it, so a connection handed in by the caller
        ' is left for the caller to close.
        Dim CloseFlag As Boolean
        ' When no connection is passed, one is created here, and CloseFlag makes every exit path
        ' close it. Because Conn is ByRef, the caller's variable receives the new connection.
        If Conn Is Nothing Then
            ' The same Conn object serves the existence query, the temporary-table build and the
            ' final batch. Because the parameter is ByRef, the caller's variable refers to this
            ' object once the method returns, even though the method closes it.
            Conn = MsDbFun.NewConn("", Nothing)
            ' Setting this here makes the early returns, the Catch block and the normal exit all
            ' close this connection.
            CloseFlag = True
        Else
            ' With a caller's connection the method neither closes it nor assumes it is open; it
            ' is opened below, before the transaction begins, if its state is not Open.
            CloseFlag = False
        End If

        ' strSQL first holds the single existence query. It is later reassigned to the actDtlProd
        ' insert and grows by appending until it holds the whole copy batch.
        Dim strSQL As String

        ' With CheckExistFlag False, none of the three checks run and the copy always proceeds.
        If CheckExistFlag Then
            ' Counts the matching source documents, takes their highest acmFinalKind, and looks
            ' for a next-year copy through the join. Under '=', a NULL acmWordNumSubNo on either
            ' side never matches a copy.
            strSQL =
                "SELECT  Count(A.acmNo) as Cnt,Max(A.acmFinalKind) as acmFinalKind,Max(N.acmNo) as acmNoNew" _
                & " FROM actMain A LEFT OUTER JOIN actMain N ON N.acmYear=A.acmYear+1 AND N.acmBgtKind='1'" _
                & " AND A.acmWordNum=N.acmWordNum AND A.acmWordNumSubNo=N.acmWordNumSubNo AND A.acmKidNum=N.acmKidNum " _
                & strwhere
            ' An aggregate query without GROUP BY returns one row even when nothing matches, so DR
            ' always has a row here. On no match Cnt is 0 and both Max columns are NULL. Because
            ' of the LEFT OUTER JOIN, a source with no next-year copy still counts once in Cnt.
            Dim DR As SortedList = MsDbFun.GetDbRow(strSQL, Nothing, Conn, Nothing, -1)
            ' A next-year actMain row with acmBgtKind '1' and the same word number, sub-number and
            ' acmKidNum means this document was carried already. Its acmNo is returned negated,
            ' e.g. -57 for new document 57, so callers can tell it apart from a fresh number
            ' (positive) and from no work (0).
            If StrFun.GetDef(DR.Item("acmNoNew"), 0) > 0 Then
                ' Each early return closes a connection this method opened. A connection supplied
                ' by the caller stays open.
                If CloseFlag Then MsDbFun.CloseConn(Conn)
                ' DR was filled by the query above, so it can still be read after CloseConn
                ' without a connection. The Object from the SortedList is multiplied by -1 and
                ' converted to Integer on return, so an acmNoNew of 57 comes back as -57.
                Return DR.Item("acmNoNew") * (-1)
            End If
            ' Exactly one source document must match. None, or several (from a LIKE pattern, or
            ' '@' mode across sub-numbers), returns 0.
            If StrFun.GetDef(DR.Item("Cnt"), 0) <> 1 Then
                ' A LIKE pattern such as 'A%' can match several word numbers and give a Cnt of 2
                ' or more. That case ends here with 0, before any acmNo is reserved.
                If CloseFlag Then MsDbFun.CloseConn(Conn)
                ' No acmNo or bgtNo has been fetched yet at this point, so this return leaves year
                ' NowYear untouched.
                Return 0
            End If
            ' A source whose acmFinalKind is anything but "0" is not carried; this returns 0.
            If StrFun.GetDef(DR.Item("acmFinalKind"), "0") <> "0" Then
                ' With Cnt exactly 1, Max(acmFinalKind) is that one document's own value. GetDef
                ' is given "0" as the fallback for a missing value, and in that case the copy goes
                ' on.
                If CloseFlag Then MsDbFun.CloseConn(Conn)
                ' This returns before any sequence number is fetched, so nothing in year NowYear
                ' is reserved or written.
                Return 0
            End If
        End If

        ' This variable holds a parenthesised subquery, not a value. It is pasted into the IN
        ' filter of the temporary-table build, the budget read, both actVisa reads, and the
        ' actVisa1, actVisa2, actMain2, actPayVisa and actPay copies, so changing it changes which
        ' source rows all of them see. The actMain and actMain1 copies carry their own inline
        ' version, which ties the year to the outer row.
        Dim sqlstr_TmpActNo As String
        ' Lists the source-year documents with acmPassFlag '1' whose acmWordNum equals WordNum
        ' exactly, or the one an "@" WordNum names by acmNo. Every copy statement uses this list in
        ' its IN filter. The GROUP BY includes acmNo, so each document number appears once.
        sqlstr_TmpActNo =
            " (SELECT  Z.acmNo " _
            & " FROM actMain Z " _
            & " Where Z.acmYear= " & NowYear - 1 & " And IsNull(Z.acmPassFlag,'0') = '1' " _
            & If(WordNum.StartsWith("@"), " And Z.acmNo= " & Integer.Parse(WordNum.Substring(1)), " And Z.acmWordNum= '" & Replace(WordNum, "'", "''") & "'") _
            & " GROUP BY   ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear, Z.acmNo ) "


        ' The variable starts as Nothing. VB compares Nothing as equal to "", so the first prefix
        ' added below gets no leading " OR ".
        Dim strOutlayYear As String
        ' ChgOutlayYearPlan is a comma list of plan-code prefixes; lines whose acvPlanCode starts
        ' with one of them get ChgOutlayYear as acvOutlayYear instead of their own. For example, "
        ' A1, ,B2" with ChgOutlayYear 113 gives "(CASE WHEN acvPlanCode LIKE 'A1%' OR acvPlanCode
        ' LIKE 'B2%' THEN 113 ELSE V.acvOutlayYear END) As acvOutlayYear,". Blank entries are
        ' skipped, and quotes in a prefix are doubled.
        If ChgOutlayYearPlan <> Nothing Then
            ' Splitting on commas keeps empty pieces. "A1,,B2" gives three entries, and the middle
            ' one is empty.
            Dim tmpPlanCode() As String = ChgOutlayYearPlan.Split(",")
            ' Entries are visited in list order, and that order becomes the order of the OR terms
            ' in the CASE.
            For i As Integer = 0 To tmpPlanCode.Length - 1 Step +1
                ' Trim turns a space-only entry into "", which compares equal to Nothing. Entries
                ' such as " " are therefore dropped instead of producing LIKE '%', which would
                ' match every plan code.
                If Trim(tmpPlanCode(i)) <> Nothing Then
                    ' The separator is added only when a term already exists, so dropped entries
                    ' never leave a dangling OR.
                    If strOutlayYear <> Nothing Then strOutlayYear &= " OR "
                    ' Each trimmed prefix gets a trailing %, so "A1" matches A1, A10 and A1X.
                    ' Characters such as _ or % inside a prefix are not escaped and keep their
                    ' LIKE meaning.
                    strOutlayYear &= "acvPlanCode LIKE '" & Replace(Trim(tmpPlanCode(i)), "'", "''") & "%'"
                End If
            Next
            ' The fragment is non-empty only if at least one entry survived trimming. A list made
            ' only of commas and spaces falls to the Else branch.
            If strOutlayYear <> Nothing Then
                ' A ChgOutlayYear of 0 or less means the new year itself.
                If ChgOutlayYear <= 0 Then ChgOutlayYear = NowYear
                ' ChgOutlayYear is an Integer and goes in as a bare number. The fragment feeds the
                ' temporary table, the budget read and both actVisa reads. The actVisa1, actVisa2
                ' and actPayVisa copies select their own acvOutlayYear, so they keep the source
                ' value.
                strOutlayYear = "(CASE WHEN " & strOutlayYear & " THEN " & ChgOutlayYear & " ELSE V.acvOutlayYear END) As acvOutlayYear,"
            Else
                ' Every branch ends the fragment with a comma because it is spliced in front of
                ' the next column in each select. With no usable prefix, the source outlay year is
                ' kept.
                strOutlayYear = "V.acvOutlayYear,"
            End If
        Else
            ' This branch runs when ChgOutlayYearPlan is Nothing or "". No plan code gets a
            ' changed outlay year, and ChgOutlayYear is ignored.
            strOutlayYear = "V.acvOutlayYear,"
        End If

        '準備新增預算檔預算流水號
        Dim BgtNo As Integer = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", NowYear, "bgtNo", 1, False, Conn, Nothing)

        '準備新增主檔 流水號
        Dim ActNo As Integer = MsDbFun.GetDbTableYearInc("actMain", "acmYear", NowYear, "acmNo", 1, False, Conn, Nothing)
        ' Every statement below embeds ActNo and NowYear as literals, so all new rows belong to
        ' that single reserved document.
        Dim strSQL_VisaT As String = ""
        ' The variable starts as Nothing and is built with &=. VB treats a Nothing string as "" in
        ' concatenation, so the first append simply yields the actVisa1 insert. It later also
        ' gains the actMain1 insert.
        Dim strSQL_VisaT1 As String
        ' Collects the actVisa2 and actMain2 inserts, built with &= starting from Nothing in the
        ' same way.
        Dim strSQL_Visa2 As String
        ' Accumulates one bgtBudget INSERT per row of the budget read. If that read returns no
        ' rows, it stays Nothing, and appending it to strSQL adds nothing.
        Dim strSQL_Main1 As String
        ' Holds the SELECT that produces one budget row per qualifying source visa line. Its
        ' columns are aliased to the bgtBudget names that the loop below reads by name.
        Dim strSQL_Main2 As String

        '【複本-詳細資料】
        strSQL_VisaT =
            " SELECT DISTINCT IDENTITY(int, 1,1) As NewAcvNo , " _
            & NowYear & " as acmYear," _
            & ActNo & " as acmNo, V.acvNo As OldAcvNo, V.acmNo As OldAcmNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode," _
            & strOutlayYear _
            & "V.acvOutlayCode " _
            & vbCrLf & ", ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " _
            & vbCrLf & " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & " )  -" & parResMoney1 & " AS acvMoney " _
            & vbCrLf & " , V.acvMemo " _
            & vbCrLf & " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag, '0' As acvBgtKindSet, ISNULL(V1.acmNo1, 0) As acmNo1 " _
            & vbCrLf & "   Into #TempActVisa " _
            & vbCrLf & " FROM actVisa V " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " _
            & vbCrLf & "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " _
            & vbCrLf & "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " _
            & vbCrLf & " Where  V.acmYear = " & NowYear - 1 _
            & vbCrLf & "   And  V.acmNo in ( " & sqlstr_TmpActNo & " ) " _
            & vbCrLf & " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " _
            & vbCrLf & " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & " ) - " & parResMoney1 & " >0 " _
            & vbCrLf & "   Order By V.acmYear, V.acmNo, V.acvNo "

        ' Remaining balance per visa line is the summed amount, taken from actVisa2 where present,
        ' else actVisa1, else actVisa. From it are subtracted the non-advance actPayVisa payments
        ' (acvPrePayFlag '0' or NULL), all actPayVisa1 amounts, and parResMoney1; each payment
        ' counts with its acvAdjustMoney. Example: 1000 - 600 - 100 - 50 = 250. Only lines above 0
        ' are kept. This runs on Conn before the transaction below begins, so the rollback does
        ' not cover it.
        MsDbFun.GetDbExec(strSQL_VisaT, Nothing, Conn, Nothing, -1)

        '執行產製【複本-分項】
        strSQL =
            " INSERT INTO actDtlProd(acmYear, acmNo, acmNo1, acdNo, acdProdCode, acdProdName, acdProdRule, 
acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, 
acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, 
acdProdPriceFac3, acdProdMoneyFac3) 
 SELECT " & NowYear & " as acmYear," & ActNo & " as acmNo, DD.acmNo1, DD.acdNo, DD.acdProdCode, DD.acdProdName, DD.acdProdRule, 
DD.acdProdSup, DD.acdProdUnit, DD.acdProdQry, DD.acdMemo, DD.acdProdPrice, DD.acdMoney, 
DD.acdProdPriceFac1, DD.acdProdMoneyFac1, DD.acdProdPriceFac2, DD.acdProdMoneyFac2, 
DD.acdProdPriceFac3, DD.acdProdMoneyFac3 
 FROM actDtlProd DD 
 JOIN 
 (SELECT DISTINCT acmYear, OldAcmNo, acmNo1 FROM #TempActVisa) TV On TV.acmYear -1 =DD.acmYear And TV.OldAcmNo=DD.acmNo And TV.acmNo1=DD.acmNo1   "

        ' actDtlProd rows are copied under the new year and ActNo with acmNo1 and acdNo unchanged.
        ' The temp rows carry the new year, so TV.acmYear - 1 is used to meet the source year: 113
        ' - 1 = 112.
        strSQL &= " ; " & vbCrLf & vbCrLf

        ' This copy reads #TempActVisa in the same way as the actDtlProd copy. A local temporary
        ' table is visible only to the session that created it, so this batch must run on the same
        ' Conn that GetDbExec used above. The DISTINCT subquery gives one row per source document
        ' and acmNo1, so each actMainProd row is copied once even when several visa lines share
        ' it.
        strSQL &=
            " INSERT INTO actMainProd(acmYear, acmNo, acmNo1, acmProdAssFlag, acmProdAssDate, acmProdAssDTime, 
acmProdAssUser, acmProdCaseKind, acmProdChkFlag, acmProdChkDTime, 
acmProdChkUser, acmProdCaseFlag, acmProdCaseDTime, acmProdCaseUser, 
acmProdCaseNum, acmProdCaseName, acmProdCaseDate, 
acmProdCaseVDate, acmProdFactory, acmProdFactory1, acmProdFactory2, 
acmProdFactory3) 
 SELECT " & NowYear & " as acmYear," & ActNo & " as acmNo, DD.acmNo1, 
DD.acmProdAssFlag, DD.acmProdAssDate, DD.acmProdAssDTime, 
DD.acmProdAssUser, DD.acmProdCaseKind, DD.acmProdChkFlag, DD.acmProdChkDTime, 
DD.acmProdChkUser, DD.acmProdCaseFlag, DD.acmProdCaseDTime, DD.acmProdCaseUser, 
DD.acmProdCaseNum, DD.acmProdCaseName, DD.acmProdCaseDate, 
DD.acmProdCaseVDate, DD.acmProdFactory, DD.acmProdFactory1, DD.acmProdFactory2, 
DD.acmProdFactory3 
 FROM actMainProd DD 
 JOIN 
 (SELECT DISTINCT acmYear, OldAcmNo, acmNo1 FROM #TempActVisa) TV On TV.acmYear -1 =DD.acmYear And TV.OldAcmNo=DD.acmNo And TV.acmNo1=DD.acmNo1  "

        ' Statements are separated by ';' and only accumulate in strSQL. None of them runs until
        ' the single batch inside the transaction.
        strSQL &= " ; " & vbCrLf & vbCrLf

        '【複本-預算】

        strSQL_Main2 &=
            " SELECT   IsNull(M1.acmTeaCode, M.acmTeaCode) as bgtTeaCode, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) as bgtMarkUnitNo, Null as bgtMarkUnitSubNo 
, IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) as bgtMarkUserNo,  IsNull(M1.acmBgtUnitNo, M.acmBgtUnitNo) as bgtDepCode, Null As bgtDptwCode, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as bgtWorkUnitNo 
,  Null As bgtWorkUnitSubNo, " _
            & strOutlayYear _
            & "   IsNull(IsNull( V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As bgtPlanCode, IsNull(IsNull( V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As bgtOutlayCode 
 , IsNull(IsNull( V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As bgtBgtSourceCode, IsNull(IsNull( V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As bgtAccKind 
 , IsNull(IsNull( V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As bgtBizCode , '3' As bgtKind , '2' As bgtIndepFlag 
 , Null As bgtValKind " _
            & "  , ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) " _
            & vbCrLf & " And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo   " _
            & vbCrLf & " AND ISNULL( VD1.acmNo1, 0) = ISNULL(V1.acmNo1, 0)  " _
            & vbCrLf & " And ISNULL( VD1.acvNo1,0) = ISNULL(V1.acvNo1, 0) ) " _
            & vbCrLf & " -  (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo " _
            & vbCrLf & "   AND PVD.acmNo1 = IsNull(V1.acmNo1 ,0) " _
            & vbCrLf & "   And PVD.acvNo1=IsNull(V1.acvNo1,0) And IsNull(PVD.acvPrePayFlag,'0')='0' )   " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & "   AND PVD1.acmNo1 = IsNull(V1.acmNo1 ,0)  " _
            & vbCrLf & "   And PVD1.acvNo1=IsNull(V1.acvNo1,0)  " _
            & vbCrLf & " And IsNull(PVD1.acvPrePayFlag,'0')='0' ) AS bgtMoney " _
            & vbCrLf & ""

        ' For both bgtDate and PassDTime, the year part is NowYear plus 1911, with month and day
        ' fixed at 01/01. Rows are marked passed ('1') and carry ActNo and NowYear so each budget
        ' row points at the new document. Only source lines whose remaining amount is above 0
        ' produce a row.
        strSQL_Main2 = strSQL_Main2 _
            & " , Null As bgtFreezeMoney,  '" & NowYear + 1911 & "/01/01' As bgtDate " _
            & vbCrLf & " , '保留結轉簽證數' As bgtMemo " _
            & vbCrLf & " , '1' As PassFlag, '" & NowYear + 1911 & "/01/01' As PassDTime, IsNull( M1.acmPassUser, M.acmPassUser) As PassUser, Null As bgsNo " _
            & vbCrLf & " , getdate() As CreateDTime, IsNull(M1.acmCreateUser, M.acmCreateUser) as CreateUser, Null As ModifyDTime, Null As  ModifyUser " _
            & vbCrLf & " , " & ActNo & " As AcmNo , " & NowYear & " As AcmYear " _
            & vbCrLf & " FROM ( actVisa V Join ActMain M on M.acmYear =V.acmYear And M.acmNo=V.acmNo)  " _
            & vbCrLf & " LEFT OUTER JOIN " _
            & vbCrLf & "               (actVisa1 V1 Join actMain1 M1 On M1.acmYear =V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) " _
            & vbCrLf & " ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo  And V1.acvNo=V.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN " _
            & vbCrLf & " (actVisa2 V2 Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " _
            & vbCrLf & " ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " _
            & vbCrLf & " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) " _
            & vbCrLf & " And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acvNo1=IsNull(V1.acvNo1, 0) " _
            & vbCrLf & " Where  V.acmYear = " & NowYear - 1 _
            & "   And  V.acmNo in ( " & sqlstr_TmpActNo & " ) " _
            & "                       And  IsNull(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) - " _
            & vbCrLf & "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " _
            & vbCrLf & " AND PVD.acmNo = IsNull( IsNull(V2.acmNo, V1.acmNo) , V.acmNo)" _
            & vbCrLf & " AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) " _
            & vbCrLf & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " _
            & vbCrLf & " AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo),V.acvNo) " _
            & vbCrLf & " AND PVD.acvNo1 = IsNull(Isnull(V2.acvno1, V1.acvNo1),0) " _
            & vbCrLf & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)   " _
            & vbCrLf & " And IsNull(PVD.acvPrePayFlag,'0') = '0')   " _
            & vbCrLf & "        -   (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE PVD1.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " _
            & vbCrLf & " AND PVD1.acmNo = IsNull( IsNull(V2.acmNo, V1.acmNo) , V.acmNo)" _
            & vbCrLf & " AND PVD1.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) " _
            & vbCrLf & " AND PVD1.acmNo2 = IsNull(V2.acmNo2, 0)  " _
            & vbCrLf & " AND PVD1.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo),V.acvNo) " _
            & vbCrLf & " AND PVD1.acvNo1 = IsNull(Isnull(V2.acvno1, V1.acvNo1),0) " _
            & vbCrLf & " AND PVD1.acvNo2 = IsNull(V2.acvNo2, 0)   " _
            & vbCrLf & " And IsNull(PVD1.acvPrePayFlag,'0') = '0') > 0 "

        ' This read runs before anything in strSQL is written. It is not given Conn or the
        ' transaction.
        Dim DT As DataTable = MsDbFun.GetDbTable(strSQL_Main2, Nothing, Nothing, Nothing, -1)

        '執行新增【複本-預算】
        For iRow As Integer = 0 To DT.Rows.Count - 1
            ' The statement lists 33 columns. The Values part below appends exactly 33 values in
            ' the same order, so a column added or moved here must be added or moved at the same
            ' place below.
            strSQL_Main1 &= " Insert Into bgtBudget ( " _
                & vbCrLf & " bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUnitSubNo " _
                & vbCrLf & " , bgtMarkUserNo, bgtDepCode, bgtDptwCode, bgtWorkUnitNo " _
                & vbCrLf & " , bgtWorkUnitSubNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode " _
                & vbCrLf & " , bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag " _
                & vbCrLf & " , bgtValKind, bgtMoney, bgtFreezeMoney, bgtDate, bgtMemo " _
                & vbCrLf & " , PassFlag, PassDTime, PassUser, bgsNo " _
                & vbCrLf & " , CreateDTime, CreateUser, ModifyDTime, ModifyUser " _
                & vbCrLf & " ,  acmNo, acmYear " _
                & vbCrLf & " ) "

            ' bgtYear is the literal NowYear. bgtNo is a new number for each row and is appended
            ' right after it.
            strSQL_Main1 &= " Values ( "
            ' bgtNo is fetched row by row from GetDbTableYearInc for the new year, without Conn or
            ' the transaction.
            strSQL_Main1 &= NowYear & " , " _
                    & MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", NowYear, "bgtNo", 1, False, Nothing, Nothing)
            ' Each value becomes SQL Null when empty; appending "" turns DBNull into an empty
            ' string, so both cases match. Text columns are quoted with single quotes doubled, and
            ' numeric codes are written unquoted.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtTeaCode") & "" = "", "Null", DT.Rows(iRow).Item("bgtTeaCode")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtMarkUnitNo") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtMarkUnitNo") & "", "'", "''") & "'") & "," _
                    & IIf(DT.Rows(iRow).Item("bgtMarkUnitSubNo") & "" = "", "Null", DT.Rows(iRow).Item("bgtMarkUnitSubNo")) _
                    & "," _
                    & IIf(DT.Rows(iRow).Item("bgtMarkUserNo") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtMarkUserNo") & "", "'", "''") & "'") & "," _
                    & IIf(DT.Rows(iRow).Item("bgtDepCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtDepCode") & "", "'", "''") & "'") & "," _
                    & IIf(DT.Rows(iRow).Item("bgtDptwCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtDptwCode") & "", "'", "''") & "'")
            ' bgtWorkUnitNo is written without quotes, so a non-empty value must read as a SQL
            ' number; otherwise the whole batch fails and is rolled back.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtWorkUnitNo") & "" = "", "Null", DT.Rows(iRow).Item("bgtWorkUnitNo"))
            ' bgtWorkUnitSubNo is selected as Null, so it always becomes Null. acvOutlayYear is
            ' the column produced by the strOutlayYear fragment and is written unquoted.
            ' bgtPlanCode is written as quoted text.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtWorkUnitSubNo") & "" = "", "Null", DT.Rows(iRow).Item("bgtWorkUnitSubNo")) & "," _
                    & IIf(DT.Rows(iRow).Item("acvOutlayYear") & "" = "", "Null", DT.Rows(iRow).Item("acvOutlayYear")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtPlanCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtPlanCode") & "", "'", "''") & "'")
            ' bgtOutlayCode is quoted text with single quotes doubled, so its characters go in
            ' exactly as read.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtOutlayCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtOutlayCode") & "", "'", "''") & "'")
            ' These three codes go in unquoted, so SQL Server reads each one as a number literal.
            ' A non-empty value must therefore be numeric text.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtBgtSourceCode") & "" = "", "Null", DT.Rows(iRow).Item("bgtBgtSourceCode")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtAccKind") & "" = "", "Null", DT.Rows(iRow).Item("bgtAccKind")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtBizCode") & "" = "", "Null", DT.Rows(iRow).Item("bgtBizCode"))

            ' The query fixes bgtKind at '3' and bgtIndepFlag at '2'. Written unquoted, they
            ' arrive as the numbers 3 and 2, so every carried budget row gets these two values.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtKind") & "" = "", "Null", DT.Rows(iRow).Item("bgtKind")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtIndepFlag") & "" = "", "Null", DT.Rows(iRow).Item("bgtIndepFlag"))
            ' bgtValKind and bgtFreezeMoney are selected as Null and always go in as Null.
            ' bgtMoney is the remaining balance from the query. It is turned to text by VB's
            ' conversion, which follows the current culture's number format.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgtValKind") & "" = "", "Null", DT.Rows(iRow).Item("bgtValKind")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtMoney") & "" = "", "Null", DT.Rows(iRow).Item("bgtMoney")) & "," _
                    & IIf(DT.Rows(iRow).Item("bgtFreezeMoney") & "" = "", "Null", DT.Rows(iRow).Item("bgtFreezeMoney"))

            ' bgtDate is the yyyy/01/01 text built in the query and is stored as quoted text.
            ' bgtMemo is the fixed memo from the query.
            strSQL_Main1 &= ", " _
                    & IIf(DT.Rows(iRow).Item("bgtDate") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtDate") & "", "'", "''") & "'") & ", " _
                    & IIf(DT.Rows(iRow).Item("bgtMemo") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("bgtMemo") & "", "'", "''") & "'")
            ' PassFlag is the constant '1' from the query, so every carried budget row is inserted
            ' as passed.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("PassFlag") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("PassFlag") & "", "'", "''") & "'")

            ' PassDTime comes back as the yyyy/01/01 text built in the query. CDate parses it, and
            ' it is rewritten as yyyy/MM/dd HH:mm:ss with a time of 00:00:00.
            If DT.Rows(iRow).Item("PassDTime") & "" = "" Then
                ' This value starts with a comma like every other value, which keeps the count at
                ' 33.
                strSQL_Main1 &= ", Null"
            Else
                ' With NowYear 113 the query yields "2024/01/01", which is written as '2024/01/01
                ' 00:00:00'.
                strSQL_Main1 &= " , '" & Strings.Format(CDate(DT.Rows(iRow).Item("PassDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
            End If
            ' PassUser comes from the actMain1 header when the line has one, and from the actMain
            ' header otherwise.
            strSQL_Main1 &= "," _
                & IIf(DT.Rows(iRow).Item("PassUser") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("PassUser") & "", "'", "''") & "'")

            ' bgsNo is selected as Null, so this value is always Null.
            strSQL_Main1 &= "," _
                    & IIf(DT.Rows(iRow).Item("bgsNo") & "" = "", "Null", DT.Rows(iRow).Item("bgsNo"))

            ' CreateDTime is getdate() at the time of the read above, not the time the batch
            ' commits.
            If DT.Rows(iRow).Item("CreateDTime") & "" = "" Then
                ' getdate() in the query always yields a value, so the non-Null branch below is
                ' the one that runs.
                strSQL_Main1 &= ", Null"
            Else
                ' Formatting drops milliseconds, so a getdate() of 10:15:30.457 is written as
                ' 10:15:30.
                strSQL_Main1 &= ", '" & Strings.Format(CDate(DT.Rows(iRow).Item("CreateDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
            End If
            ' CreateUser is the actMain1 creator when present and the actMain creator otherwise.
            ' It is taken from the source rows, not from whoever runs this carry-over.
            strSQL_Main1 &= "," _
                & IIf(DT.Rows(iRow).Item("CreateUser") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("CreateUser") & "", "'", "''") & "'")

            ' The query selects Null As ModifyDTime and Null As ModifyUser, so both always go in
            ' as Null.
            If DT.Rows(iRow).Item("ModifyDTime") & "" = "" Then
                ' Appends Null with a leading comma, keeping the value count in step with the
                ' column list.
                strSQL_Main1 &= ", Null"
            Else
                ' Formats the same way as CreateDTime, so any value would drop its milliseconds.
                strSQL_Main1 &= " , '" & Strings.Format(CDate(DT.Rows(iRow).Item("ModifyDTime")), "yyyy/MM/dd HH:mm:ss") & "'"
            End If

            ' ModifyUser is also selected as Null, so this appends Null.
            strSQL_Main1 &= "," _
                & IIf(DT.Rows(iRow).Item("ModifyUser") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("ModifyUser") & "", "'", "''") & "'")

            ' acmNo and acmYear come back from the query as the ActNo and NowYear literals.
            strSQL_Main1 &= "," _
                    & DT.Rows(iRow).Item("acmNo") & ","
            ' acmYear is the last value, so no comma follows it. It comes back from the query as
            ' NowYear.
            strSQL_Main1 &= DT.Rows(iRow).Item("acmYear")

            ' Closes the Values list. The statement is ended by the ; appended next.
            strSQL_Main1 &= " ) "

            ' The ; ends each INSERT, so each budget row is its own statement in the batch. The
            ' blank lines only separate the statements in the batch text.
            strSQL_Main1 &= " ; " & vbCrLf & vbCrLf
        Next

        ' Budget inserts follow the product copies in the batch.
        strSQL &= strSQL_Main1

        '【複本-詳細資料】
        strSQL_VisaT = ""
        strSQL_VisaT =
            " SELECT DISTINCT " _
            & NowYear & " as acmYear," _
            & ActNo & " as acmNo, V.acvNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode," _
            & strOutlayYear _
            & "V.acvOutlayCode " _
            & vbCrLf & ", ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " _
            & vbCrLf & " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & " )  -" & parResMoney1 & " AS acvMoney " _
            & vbCrLf & " , V.acvMemo " _
            & vbCrLf & " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag, '0' As acvBgtKindSet " _
            & vbCrLf & " FROM actVisa V " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " _
            & vbCrLf & "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " _
            & vbCrLf & "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " _
            & vbCrLf & " Where  V.acmYear = " & NowYear - 1 _
            & "   And  V.acmNo in ( " & sqlstr_TmpActNo & " ) " _
            & vbCrLf & " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " _
            & vbCrLf & " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & " ) - " & parResMoney1 & " >0 " _
            & vbCrLf & "   Order By V.acmYear, V.acmNo, V.acvNo "

        ' First group of new actVisa lines: each source line's remaining balance less
        ' parResMoney1, for lines where that result is above 0.
        DT = MsDbFun.GetDbTable(strSQL_VisaT, Nothing, Nothing, Nothing, -1)

        '執行新增【複本-完訂/不足】
        Dim acvNo As Integer = 0
        ' acvNo was reset to 0 just above and is shared by both groups of inserts, so the new
        ' document's lines are numbered 1, 2, 3 and so on across both groups; source acvNo values
        ' are not kept. With three rows here, the first group gets 1 to 3 and the second group
        ' starts at 4.
        For iRow As Integer = 0 To DT.Rows.Count - 1
            ' acvNo is incremented before use, so the first new line is numbered 1.
            acvNo += 1 '流水號+1
            ' acvMemo is written as an N'' literal so Unicode text keeps its characters.
            strSQL &= " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvBgtKindSet) "
            ' acmYear and acmNo come from the read as the NowYear and ActNo literals. acvPlanCode,
            ' acvOutlayCode, acvAccKind, acvBizCode, acvPrePayFlag and acvBgtKindSet are always
            ' quoted, so an empty value is stored as '' rather than Null. Only acvBgtYear,
            ' acvBgtMonth and acvBgtSourceCode turn an empty value into Null. acvOutlayYear and
            ' acvMoney are written unquoted.
            strSQL &= " Values ( " & vbCrLf &
                "          " & DT.Rows(iRow).Item("acmYear") & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acmNo") & vbCrLf &
                "       , " & acvNo & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtYear") & "" = "", "Null", DT.Rows(iRow).Item("acvBgtYear")) & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtMonth") & "" = "", "Null", DT.Rows(iRow).Item("acvBgtMonth")) & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvPlanCode") & "", "'", "''") & "'" & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acvOutlayYear") & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvOutlayCode") & "", "'", "''") & "'" & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acvMoney") & vbCrLf &
                "       , N'" & Replace(DT.Rows(iRow).Item("acvMemo") & "", "'", "''") & "'" & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtSourceCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("acvBgtSourceCode") & "", "'", "''") & "'") & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvAccKind") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvBizCode") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvPrePayFlag") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvBgtKindSet") & "", "'", "''") & "'" & vbCrLf &
                " ) ;" & vbCrLf
        Next

        ' Second group: one more line per source visa line, carrying exactly parResMoney1 and
        ' flagged '1', where the remaining balance is at least parResMoney1. With a balance of 300
        ' and parResMoney1 of 50, the first group writes 250 and this group writes 50, so the 300
        ' is split across two lines. A balance equal to parResMoney1 appears only here, because
        ' the first group needs a result above 0. With parResMoney1 = 0, this still adds a
        ' zero-amount line for every line whose balance is 0 or more.
        strSQL_VisaT =
            " SELECT DISTINCT  " _
            & NowYear & " as acmYear," _
            & ActNo & " as acmNo, V.acvNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode," _
            & strOutlayYear _
            & "V.acvOutlayCode " _
            & vbCrLf & "  , " & parResMoney1 & " AS acvMoney " _
            & vbCrLf & " , V.acvMemo " _
            & vbCrLf & " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag, '1' As acvBgtKindSet " _
            & vbCrLf & " FROM actVisa V " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " _
            & vbCrLf & "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " _
            & vbCrLf & "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " _
            & vbCrLf & " Where  V.acmYear = " & NowYear - 1 _
            & "   And  V.acmNo in ( " & sqlstr_TmpActNo & " ) " _
            & vbCrLf & " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " _
            & vbCrLf & " FROM actVisa VD " _
            & vbCrLf & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " _
            & vbCrLf & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " _
            & vbCrLf & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " _
            & vbCrLf & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " _
            & vbCrLf & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " _
            & vbCrLf & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " _
            & vbCrLf & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " _
            & vbCrLf & " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " _
            & vbCrLf & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa1 PVD1 " _
            & vbCrLf & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo   " _
            & vbCrLf & " ) >= " & parResMoney1 _
            & vbCrLf & "   Order By V.acmYear, V.acmNo, V.acvNo " & vbCrLf

        ' Like the first read, this one runs before the batch, so both groups reflect the source
        ' data as it stands at this moment.
        DT = MsDbFun.GetDbTable(strSQL_VisaT, Nothing, Nothing, Nothing, -1)

        ' Each read is ordered by acmYear, acmNo and acvNo, so within each group the new lines
        ' follow the source line order.
        For iRow As Integer = 0 To DT.Rows.Count - 1
            ' Counting continues from the last number of the first group, so no acvNo repeats
            ' within ActNo.
            acvNo += 1 '流水號+1
            ' This uses the same 15-column list as the first group, so the values below must stay
            ' in this order.
            strSQL &= " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvBgtKindSet) "
            ' acvMoney here is parResMoney1 from the read. acvBgtKindSet is '1', which sets these
            ' lines apart from the first group's '0'.
            strSQL &= " Values ( " & vbCrLf &
                "          " & DT.Rows(iRow).Item("acmYear") & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acmNo") & vbCrLf &
                "       , " & acvNo & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtYear") & "" = "", "Null", DT.Rows(iRow).Item("acvBgtYear")) & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtMonth") & "" = "", "Null", DT.Rows(iRow).Item("acvBgtMonth")) & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvPlanCode") & "", "'", "''") & "'" & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acvOutlayYear") & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvOutlayCode") & "", "'", "''") & "'" & vbCrLf &
                "       , " & DT.Rows(iRow).Item("acvMoney") & vbCrLf &
                "       , N'" & Replace(DT.Rows(iRow).Item("acvMemo") & "", "'", "''") & "'" & vbCrLf &
                "       , " & IIf(DT.Rows(iRow).Item("acvBgtSourceCode") & "" = "", "Null", "'" & Replace(DT.Rows(iRow).Item("acvBgtSourceCode") & "", "'", "''") & "'") & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvAccKind") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvBizCode") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvPrePayFlag") & "", "'", "''") & "'" & vbCrLf &
                "       , '" & Replace(DT.Rows(iRow).Item("acvBgtKindSet") & "", "'", "''") & "'" & vbCrLf &
                " ) ;" & vbCrLf
        Next

        ' The new header gets acmBgtKind '1', which is the marker the existence check looks for. A
        ' second call for the same document with CheckExistFlag True therefore returns this
        ' header's acmNo negated instead of copying again. acmBgtYear and acmBgtMonth keep the
        ' source year and month, and acmBgtAcmNo keeps the source acmNo. acmMonth and acmDay are
        ' set to 1.
        strSQL &= " INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmDay, acmBgtKind, acmBgtYear, " _
               & vbCrLf & "acmBgtMonth, acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " _
               & vbCrLf & "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " _
               & vbCrLf & "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " _
               & vbCrLf & "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " _
               & vbCrLf & "acmWorkLevelKind, acmWorkMapNo, acmMoney, acmMemo, acmSubMemo, " _
               & vbCrLf & "acmBillCnt, acmRepayKind, acmDtlMoney, acmProdLevelKind, " _
               & vbCrLf & "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " _
               & vbCrLf & "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " _
               & vbCrLf & "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " _
               & vbCrLf & "acmFinalKind, acmFinalDate, acmBgtAcmNo ) " _
               & vbCrLf & " SELECT DISTINCT " & NowYear & " as acmYear," & ActNo & " as acmNo, " _
                & vbCrLf & "M.acmKidNum, 1,1, '1', M.acmYear as acmBgtYear, M.acmMonth as acmBgtMonth, " _
                & vbCrLf & "M.acmBgtUnitNo, M.acmBgtUnitSubNo, M.acmWord, M.acmWordNum, " _
                & vbCrLf & "M.acmWordNumSubNo, M.acmMarkDate, M.acmMarkUnitNo, M.acmMarkUserNo, " _
                & vbCrLf & "M.acmMarkUnitSubNo, M.acmWorkUnitNo, M.acmWorkUnitSubNo, M.acmWorkUserNo, " _
                & vbCrLf & "M.acmWorkRankNo, M.acmWorkRankKind, M.acmWorkLevelNo, M.acmWorkLevelName, " _
                & vbCrLf & "M.acmWorkLevelKind, M.acmWorkMapNo, " _
                & vbCrLf & "  ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " _
                & vbCrLf & " FROM  actMain MD " _
                & vbCrLf & " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo " _
                & vbCrLf & " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo) " _
                & vbCrLf & " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " _
                & vbCrLf & " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) - " _
                & vbCrLf & " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
                & vbCrLf & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " _
                & vbCrLf & " AND PVD.acmNo = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " _
                & vbCrLf & " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
                & vbCrLf & " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " _
                & vbCrLf & " AND PVD1.acmNo = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  " _
                & vbCrLf & "  ) AS acmMoney, " _
                & vbCrLf & "M.acmMemo, M.acmSubMemo, " _
                & vbCrLf & "M.acmBillCnt, M.acmRepayKind, " _
                & vbCrLf & "(SELECT ISNULL(SUM(acdMoney),0) FROM actDtlProd as D WHERE D.acmYear=" & NowYear & " AND D.acmNo=" & ActNo & " And D.acmNo1= 0) as acmDtlMoney, " _
                & vbCrLf & "M.acmProdLevelKind, " _
                & vbCrLf & "M.acmProdVisaKind, M.acmProdKind, M.acmPayName, M.acmPayReMoney, " _
                & vbCrLf & "M.acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, " _
                & vbCrLf & "M.acmModifyUser, M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, " _
                & vbCrLf & "M.acmFinalKind, M.acmFinalDate, M.acmNo As acmBgtAcmNo " _
                & vbCrLf & " FROM actMain M " _
                & vbCrLf & " Left Join actMain1 M1 On M1.acmYear = M.acmYear And M.acmNo=M1.acmNo  " _
                & vbCrLf & " Left Join actMain2 M2 On M2.acmYear = M1.acmYear And M2.acmNo=M1.acmNo And M2.acmNo1=M1.acmNo1 " _
                & vbCrLf & " WHERE  M.acmYear =" & NowYear - 1 & " AND (M.acmNo IN " _
                & vbCrLf & " ((" & "SELECT  Z.acmNo  " _
                & vbCrLf & " FROM actMain Z " _
                & vbCrLf & " WHERE Z.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " _
                & vbCrLf & " AND IsNull(Z.acmPassFlag, '0') = '1' " _
                & vbCrLf & If(WordNum.StartsWith("@"), " AND Z.acmNo = " & Integer.Parse(WordNum.Substring(1)), " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'") _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " _
                & vbCrLf & " And ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " _
                & vbCrLf & " FROM  actMain MD " _
                & vbCrLf & " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo " _
                & vbCrLf & " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo) " _
                & vbCrLf & " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " _
                & vbCrLf & " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) - " _
                & vbCrLf & " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
                & vbCrLf & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " _
                & vbCrLf & " AND PVD.acmNo = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " _
                & vbCrLf & " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " _
                & vbCrLf & " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " _
                & vbCrLf & " AND PVD1.acmNo = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  " _
                & vbCrLf & "  ) >0 "

        ' Ends the actMain header insert. Only product lines with acmNo1 0 count toward its
        ' acmDtlMoney; product lines under other acmNo1 values do not.
        strSQL &= " ; " & vbCrLf & vbCrLf

        ' Reads second-level visa lines from actVisa1. A line uses the actVisa2 value when an
        ' actVisa2 row matches on every key, and the actVisa1 value otherwise. The amount
        ' subtracts every actPayVisa payment at the same keys, advance or not: 800 - 300 = 500 is
        ' copied, while 300 - 300 = 0 is not. acvAdjustMoney restarts at 0, and acmNoPrv is ActNo.
        strSQL_VisaT = " Select  " & vbCrLf _
            & "   " & NowYear & " AS acmYear, " & ActNo & " AS acmNo " _
            & vbCrLf & " , ISNULL(V2.acvNo, V1.acvNo) AS acvNo, ISNULL(V2.acmNo1, V1.acmNo1) AS acmNo1 " _
            & vbCrLf & " , ISNULL(V2.acvNo1, V1.acvNo1) AS acvNo1 " _
            & vbCrLf & " , ISNULL(V2.acvBgtYear, V1.acvBgtYear) AS acvBgtYear " _
            & vbCrLf & " , ISNULL(V2.acvBgtMonth, V1.acvBgtMonth) AS acvBgtMonth, ISNULL(V2.acvPlanCode, V1.acvPlanCode) AS acvPlanCode " _
            & vbCrLf & " , V1.acvOutlayYear " _
            & vbCrLf & " , ISNULL(V2.acvOutlayCode, V1.acvOutlayCode) AS acvOutlayCode " _
            & vbCrLf & " , ISNULL(V1.acvBgtSourceCode, V1.acvBgtSourceCode) AS acvBgtSourceCode " _
            & vbCrLf & " , ISNULL(V2.acvAccKind, V1.acvAccKind) AS acvAccKind, ISNULL(V1.acvBizCode, V1.acvBizCode) AS acvBizCode " _
            & vbCrLf & " , ISNULL(V1.acvPrePayFlag, V1.acvPrePayFlag) AS acvPrePayFlag, ISNULL(V2.acvVisaMoney, V1.acvVisaMoney) AS acvVisaMoney " _
            & vbCrLf & " , ISNULL(V2.acvMoney, V1.acvMoney) - " _
            & vbCrLf & "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " _
            & vbCrLf & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " _
            & vbCrLf & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " _
            & vbCrLf & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " _
            & vbCrLf & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " _
            & vbCrLf & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " _
            & vbCrLf & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)) AS acvMoney " _
            & vbCrLf & " , ISNULL(V2.acvMemo, V1.acvMemo) AS acvMemo,  ISNULL(V1.acvFinalKind, V1.acvFinalKind) AS acvFinalKind " _
            & vbCrLf & " , ISNULL(V2.acvFinalDate, V1.acvFinalDate) AS acvFinalDate, 0 AS acvAdjustMoney," _
            & ActNo & " AS acmNoPrv  " _
            & vbCrLf & " From actVisa1 V1 Left Join actVisa2 V2 On V1.acmYear = V2.acmYear And V1.acmNo=V2.acmNo And V1.acmNo=V2.acmNo And V1.acmNo1=V2.acmNo1 And V1.acvNo=V2.acvNo And V1.acvNo1=V2.acvNo1 " _
            & vbCrLf & " Where  V1.acmYear = " & NowYear - 1 _
            & "   And  V1.acmNo in ( " & sqlstr_TmpActNo & " ) " _
            & vbCrLf & "   And  ISNULL(V2.acvMoney, V1.acvMoney) - " _
            & vbCrLf & "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " _
            & vbCrLf & " FROM  actPayVisa PVD " _
            & vbCrLf & " WHERE PVD.acmYear = IsNull(V2.acmYear, V1.acmYear) " _
            & vbCrLf & " AND PVD.acmNo = IsNull(V2.acmNo, V1.acmNo) " _
            & vbCrLf & " AND PVD.acmNo1 = IsNull(V2.acmNo1, V1.acmNo1) " _
            & vbCrLf & " AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " _
            & vbCrLf & " AND PVD.acvNo = IsNull(V2.acvNo, V1.acvNo) " _
            & vbCrLf & " AND PVD.acvNo1 = Isnull(V2.acvno1, V1.acvNo1) " _
            & vbCrLf & " AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)) >0 "

        ' Puts the actVisa1 column list in front of the select. The list names 21 columns, and the
        ' select yields 21 in the same order; they are matched by position, not by name.
        strSQL_VisaT1 &= "  Insert Into actVisa1 ( " & vbCrLf _
            & "  acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbCrLf _
            & ", acvBgtYear, acvBgtMonth " & vbCrLf _
            & ", acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
            & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
            & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
            & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf _
            & ") " & strSQL_VisaT
        ' Separates the actVisa1 insert from the actMain1 insert that follows in the same string.
        strSQL_VisaT1 &= " ;" & vbCrLf & vbCrLf

        ' actMain1 rows are copied with acmNo1 kept and month and day set to 1. The amount is the
        ' actMain2 value where present, else the actMain1 value, less every actPayVisa payment at
        ' that level. Advance payments are not excluded here, unlike the visa lines. Only rows
        ' left above 0 are copied.
        strSQL_VisaT1 &= "  Insert Into actMain1 ( " & vbCrLf _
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
                & "   " & NowYear & " AS acmYear," & ActNo & " AS acmNo " & vbCrLf _
                & " , ISNULL(M2.acmNo1, M1.acmNo1) AS acmNo1, 1 AS acmMonth " & vbCrLf _
                & " , 1 AS acmDay, M1.acmBgtUnitNo, M1.acmBgtUnitSubNo " & vbCrLf _
                & " , ISNULL(M2.acmMarkDate, M1.acmMarkDate) AS acmMarkDate, ISNULL(M2.acmTeaCode, M1.acmTeaCode) AS acmTeaCode " & vbCrLf _
                & " , ISNULL(M2.acmMarkUnitNo, M1.acmMarkUnitNo) AS acmMarkUnitNo " & vbCrLf _
                & " , ISNULL(M2.acmMarkUnitSubNo, M1.acmMarkUnitSubNo) AS acmMarkUnitSubNo " & vbCrLf _
                & " , ISNULL(M2.acmMarkUserNo, M1.acmMarkUserNo) AS acmMarkUserNo, M1.acmWorkUnitNo " & vbCrLf _
                & " , M1.acmWorkUnitSubNo, M1.acmWorkUserNo, M1.acmWorkRankNo, M1.acmWorkLevelNo " & vbCrLf _
                & " , M1.acmWorkLevelName, M1.acmWorkRankKind, M1.acmWorkLevelKind, M1.acmWorkMapNo " & vbCrLf _
                & " , ISNULL(M2.acmMoney, M1.acmMoney) - " & vbCrLf _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbCrLf _
                & " FROM actPayVisa PVD " & vbCrLf _
                & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0)) As acmMoney " & vbCrLf _
                & " , M1.acmMemo, M1.acmBillCnt, M1.acmRepayKind, M1.acmProdLevelKind " & vbCrLf _
                & " , M1.acmProdVisaKind,M1.acmProdKind, M1.acmPayName " & vbCrLf _
                & " , M1.acmPayReMoney,M1.acmPayReMemo " & vbCrLf _
                & " , M1.acmCreateDTime, M1.acmCreateUser,M1.acmModifyDTime, M1.acmModifyUser " & vbCrLf _
                & " , M1.acmPassFlag, M1.acmPassDate, M1.acmPassDTime, M1.acmPassUser " & vbCrLf _
                & " , M1.acmFinalKind, M1.acmFinalDate " & vbCrLf _
                & " FROM actMain1 M1 " & vbCrLf _
                & " LEFT OUTER JOIN actMain2 M2 ON M1.acmYear = M2.acmYear AND  M1.acmNo = M2.acmNo And M1.acmNo1 = M2.acmNo1 " & vbCrLf _
                & " WHERE  M1.acmYear =" & NowYear - 1 & " AND (M1.acmNo IN " & vbCrLf _
                & " ((" & "SELECT  Z.acmNo  " & vbCrLf _
                & " FROM actMain Z " & vbCrLf _
                & " WHERE Z.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbCrLf _
                & If(WordNum.StartsWith("@"), " AND Z.acmNo = " & Integer.Parse(WordNum.Substring(1)), " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'") _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbCrLf _
                & " And  ISNULL(M2.acmMoney, M1.acmMoney) - " & vbCrLf _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbCrLf _
                & " FROM actPayVisa PVD " & vbCrLf _
                & " WHERE PVD.acmYear = IsNull(M2.acmYear, M1.acmYear) " & vbCrLf _
                & "   AND PVD.acmNo = IsnUll(M2.acmNo, M1.acmNo) " & vbCrLf _
                & "   AND PVD.acmNo1 = IsNull(M2.acmNo1, M1.acmNo1) " & vbCrLf _
                & "   AND PVD.acmNo2 = IsNull(M2.acmNo2, 0)) >0  "

        ' Adds both second-level inserts to the batch after the actMain header, so they run after
        ' the top-level copies.
        strSQL &= strSQL_VisaT1 & ";" & vbCrLf

        ' actVisa2 lines keep all their keys. acmNoPrv is set to ActNo, and acvAdjustMoney
        ' restarts at 0 in the new year.
        strSQL_Visa2 &= "  Insert Into actVisa2 ( " & vbCrLf _
                & "  acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf _
                & ", acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
                & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
                & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
                & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbCrLf _
                & " ) " & vbCrLf _
                & " Select    " & vbCrLf _
                & "  " & NowYear & " As acmYear, " & ActNo & " as acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf _
                & ", acvBgtYear, acvBgtMonth, acvPlanCode" & vbCrLf _
                & " ,  acvOutlayYear" & vbCrLf _
                & ", acvOutlayCode " & vbCrLf _
                & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf _
                & ", acvPrePayFlag, acvVisaMoney " & vbCrLf _
                & ", acvMoney - " & vbCrLf _
                & "          ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbCrLf _
                & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbCrLf _
                & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbCrLf _
                & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2) as acvMoney  " & vbCrLf _
                & ", acvMemo, acvFinalKind, acvFinalDate, 0 As acvAdjustMoney , " & ActNo & " as acmNoPrv " & vbCrLf _
                & " From actVisa2 V2 " & vbCrLf _
                & " Where  V2.acmYear = " & NowYear - 1 & vbCrLf _
                & "   And  V2.acmNo in ( " & sqlstr_TmpActNo & " ) " & vbCrLf _
                & "   And  V2.acvMoney - ( " & vbCrLf _
                & " Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney From actPayVisa PVD Where PVD.acmYear= V2.acmYear " _
                & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1  and PVD.acmNo2= V2.acmNo2   " & vbCrLf _
                & " And PVD.acvNo= V2.acvNo  And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2) >0  " & vbCrLf

        ' Separates the actVisa2 insert from the actMain2 insert that follows it.
        strSQL_Visa2 &= " ;" & vbCrLf & vbCrLf

        ' actMain2 rows get month and day set to 1. Their amount is reduced by all actPayVisa
        ' payments matched on year, document, acmNo1 and acmNo2. IsNull lets a row with no
        ' payments keep its full amount; only positive results are copied.
        strSQL_Visa2 &= " Insert Into actMain2 (  " & vbCrLf _
                & "  acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay, acmMarkDate, acmTeaCode " & vbCrLf _
                & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf _
                & ", acmMoney, acmMemo, acmCreateDTime " & vbCrLf _
                & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf _
                & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf _
                & " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf _
                & " ) " & vbCrLf _
                & " Select " & vbCrLf _
                & "  " & NowYear & " as acmYear, " & ActNo & "  acmNo, acmNo1, acmNo2, 1 as acmMonth, 1 as  acmDay, acmMarkDate, acmTeaCode " & vbCrLf _
                & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbCrLf _
                & ", acmMoney - " & vbCrLf _
                & "              ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbCrLf _
                & " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2) as acmMoney" & vbCrLf _
                & ", acmMemo, acmCreateDTime " & vbCrLf _
                & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbCrLf _
                & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbCrLf _
                & " , acmProdCaseSDate, acmProdCaseEDate " & vbCrLf _
                & " From actMain2 M2 " & vbCrLf _
                & " Where  M2.acmYear = " & NowYear - 1 _
                & "   And  M2.acmNo in ( " & sqlstr_TmpActNo & " ) " & vbCrLf _
                & "   And  M2.acmMoney - ( " & vbCrLf _
                & " Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2)>0  "

        ' Adds the third-level inserts after the second level, so the batch runs the header first,
        ' then level 1, then level 2.
        strSQL &= strSQL_Visa2 & ";" & vbCrLf

        ' Only the value "1" carries advance payment lines (acvPrePayFlag '1') and the actPay
        ' headers. Any other value leaves them behind. The visa lines above subtract only
        ' non-advance payments either way.
        If parCarryTmpPayFlag = "1" Then
            ' Holds the advance-payment inserts. It is built, and appended to the batch, only when
            ' parCarryTmpPayFlag is "1".
            Dim strSQL_VisaT2 As String = ""
            ' Advance payment lines are copied with their payment keys kept and acmNoPrv set to
            ' ActNo. Their amount is reduced by the actPayVisa1 rows that match on every key,
            ' including acpPayYear, acpPayNo and acvSubNo. Only lines left above 0 go across, and
            ' acvPassAdjustMoney restarts at 0.
            strSQL_VisaT2 = "  Insert Into actPayVisa ( " & vbCrLf _
                    & "   acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf _
                    & " , acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
                    & " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbCrLf _
                    & " , acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbCrLf _
                    & " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbCrLf _
                    & " , acvExchNo, acvPassMoney, acvPassAdjustMoney, inspect   " & vbCrLf _
                    & " ) " & vbCrLf _
                    & " Select    " & vbCrLf _
                    & "   " & NowYear & " As acmYear, " & ActNo & " as acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbCrLf _
                    & " , acvNo2, acvSubNo,  " & ActNo & " as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf _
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
                    & " Where  PV.acmYear = " & NowYear - 1 & vbCrLf _
                    & "   And  PV.acvPrePayFlag ='1' " & vbCrLf _
                    & "   And  PV.acmNo in ( " & sqlstr_TmpActNo & " ) " & vbCrLf _
                    & "   And  PV.acvMoney - " & vbCrLf _
                    & "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbCrLf _
                    & " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbCrLf _
                    & " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbCrLf _
                    & " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbCrLf _
                    & " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbCrLf _
                    & " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) >0" & vbCrLf

            ' Separates the actPayVisa insert from the actPay insert.
            strSQL_VisaT2 &= " ;" & vbCrLf & vbCrLf

            ' actPay header amount = acpMoney - actPayVisa1 total - non-advance actPayVisa total,
            ' each total taken as 0 when there are no rows. Example: 500 - 100 - 150 = 250.
            ' Headers left at 0 or below are not carried.
            strSQL_VisaT2 &= " Insert Into actPay (  " & vbCrLf _
                     & "   acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay " & vbCrLf _
                     & " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf _
                     & " , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo, acpDtlMoney " & vbCrLf _
                     & " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbCrLf _
                     & " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbCrLf _
                     & " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbCrLf _
                     & " ) " & vbCrLf _
                     & " Select " & vbCrLf _
                     & "   " & NowYear & " as acmYear, " & ActNo & "  acmNo, acpPayYear, acpPayNo, 1 As acpPayMonth, 1 As acpPayDay " & vbCrLf _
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
                     & " Where  P.acmYear = " & NowYear - 1 _
                     & "   And  P.acmNo in ( " & sqlstr_TmpActNo & " ) " & vbCrLf _
                     & "   And  (acpMoney " & vbCrLf _
                     & "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbCrLf _
                     & " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbCrLf _
                     & " And PVD1.acmNo= P.acmNo And PVD1.acmNo1= P.acmNo1 " & vbCrLf _
                     & " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ),0) " & vbCrLf _
                     & "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0))  " & vbCrLf _
                     & " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbCrLf _
                     & " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbCrLf _
                     & " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) ) >0  " & vbCrLf

            ' The payment inserts are the last statements in the batch.
            strSQL &= strSQL_VisaT2
        End If

        '建立資料庫連結
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        '開始交易
        If Conn.State <> ConnectionState.Open Then Conn.Open()

        ' Holds either the caller's transaction or a new one on Conn. In both cases this method
        ' ends it with Commit or Rollback.
        Dim sqlTran As SqlTransaction

        ' A transaction passed in is still committed or rolled back by this method. It must belong
        ' to Conn, and the caller cannot add more work to it after this call returns.
        If parSqlTran Is Nothing = False Then
            ' Reuses the caller's transaction. Conn must be the connection that transaction was
            ' started on, because the batch runs on Conn with this transaction.
            sqlTran = parSqlTran
        Else
            ' Conn was opened just above if needed, so the transaction can begin on it here.
            sqlTran = Conn.BeginTransaction
        End If
        ' Declared in advance so that Catch sqlErr below assigns the caught exception to this
        ' local, which VB allows.
        Dim sqlErr As Exception
        ' Only the batch and its commit are inside Try. The temporary-table build and the reads
        ' above run earlier, so an exception from any of them leaves from that call, before any
        ' transaction exists.
        Try

            ' Every copy statement built above runs as one batch in one transaction, so all
            ' new-year rows are written or none are. Statement order inside the batch matters:
            ' actDtlProd comes before the actMain header that sums it.
            MsDbFun.GetDbVal(strSQL, Nothing, Conn, sqlTran, -1)

            ' The commit happens only after the whole batch has run. If the commit itself throws,
            ' the Catch below still attempts the rollback.
            sqlTran.Commit() '執行提交交易
        Catch sqlErr
            ' Roll back, close a connection opened here, then pass the error on. A caller-supplied
            ' connection stays open.
            sqlTran.Rollback() '發生SQL例外，執行復原交易
            ' The rollback runs before the close because it needs the connection to be open.
            If CloseFlag Then MsDbFun.CloseConn(Conn)
            ' Rethrows the caught exception so the caller sees the SQL error. Nothing is returned,
            ' and the reserved ActNo is not passed back.
            Throw sqlErr
        End Try

        ' Close only a connection this method opened.
        If CloseFlag Then MsDbFun.CloseConn(Conn)

        ' On success, the return value is the positive new acmNo in year NowYear.
        Return ActNo

    End Function

End Class
