' Carries the unpaid remainder of a passed previous-year document into the next year under one new
' acmNo, then records the carried visa amounts as bgtBudget rows. ActNoToNextYearRestV2 first
' finds the document from a word number or an "@acmNo" key. When asked, it stops if a carried copy
' already exists or the source is not a single open document. It then builds one SQL batch that
' copies the product, visa, main, sub-row and, on any flag but "0", prepayment and pay tables.
' Each copy takes only rows whose amount left after payments is above zero, storing that remainder
' in the money columns. The batch runs on one connection and transaction; the copied visa lines
' are read back and each becomes one parameterized bgtBudget insert, with DbParamValue turning
' empty cells into DBNull.
Imports System.Data.SqlClient
Partial Public Class BudgetDT
    ''' <summary>
    ''' 保留結轉
    ''' </summary>
    ''' <param name="WordNum">文號</param>
    ''' <param name="WorkYear">年度</param>
    ''' <param name="WordNumSubNo">文號副編號</param>
    ''' <param name="CheckExistFlag">檢查是已有保留結轉</param>
    ''' <param name="Conn">連線</param>
    ''' <param name="ChgOutlayYearPlan">轉本年數的計劃代碼，以逗號分隔，例如：A,B,C</param>
    ''' <param name="ChgOutlayYear">轉本年數，未提供則使用本年度</param>
    ''' <param name="parChkOffSetFlag">檢查是已沖銷之金額，"1"  是檢查總沖銷，"0" 則檢查已解凍沖銷，已凍結不納入</param>
    ''' <param name="parSqlTrans">SQL交易項目</param>
    ''' <returns>新產生的 acmNo；已有保留結轉時為負的 acmNo；不符條件時為 0</returns>
    Public Shared Function ActNoToNextYearRestV2(Optional WordNum As String = Nothing, Optional WorkYear As Integer = Nothing,
                                                 Optional WordNumSubNo As Integer = -1, Optional CheckExistFlag As Boolean = True, Optional ByRef Conn As SqlConnection = Nothing,
                                                 Optional ChgOutlayYearPlan As String = Nothing, Optional ChgOutlayYear As Integer = Nothing,
                                                 Optional parChkOffSetFlag As String = "1",
                                                 Optional parSqlTrans As SqlTransaction = Nothing) As Integer
        ' VB's = treats Nothing and an empty string as equal, so both an omitted and an empty word
        ' number return 0 before any connection is created.
        If WordNum = Nothing Then Return 0

        ' Every source statement below reads year nextYear - 1 and every inserted row is written
        ' to nextYear. For example, if GetWorkCYear returns 112 for the given WorkYear, documents
        ' of 112 are copied into 113.
        Dim nextYear As Integer = ToolsFun.WebDateFun.GetWorkCYear(WorkYear) + 1
        ' StrWhere is used only by the existence check and the "@" lookup of the word number.
        ' WordNumSubNo and the LIKE match therefore narrow only that check. With CheckExistFlag
        ' False they have no effect, and the copy covers every matching passed document.
        Dim StrWhere As String = " WHERE A.acmYear=" & CStr(nextYear - 1)
        If WordNum <> Nothing Then
            ' With the "@" form WordNumSubNo keeps its -1 default unless the caller passed a
            ' value, so the sub-number condition below is left out.
            If WordNum.StartsWith("@") Then
                ' Val reads the digits after "@", so "@57" gives acmNo = 57, and text that does
                ' not start with a number gives 0.
                StrWhere &= " AND A.acmNo = " & Val(WordNum.Substring(1))
            Else
                ' Quotes are doubled so the word number stays inside the SQL literal, and LIKE
                ' lets the caller pass % or _ wildcards; the existence check then needs exactly
                ' one match among them.
                StrWhere &= " AND ISNULL(A.acmWordNum,'') Like '" & Replace(WordNum, "'", "''") & "'"
                ' A plain word number given without a sub-number pins the check to sub-number 0,
                ' while an explicit value of 0 or more is kept.
                If WordNumSubNo < 0 Then WordNumSubNo = 0
            End If
        End If
        ' ISNULL maps a missing sub-number to 0, so a null acmWordNumSubNo matches a WordNumSubNo
        ' of 0.
        If WordNumSubNo >= 0 Then StrWhere &= " AND ISNULL(A.acmWordNumSubNo,0)= " & CStr(WordNumSubNo)
        ' The trailing semicolon ends StrWhere, so it can only be placed at the very end of a
        ' statement, as the lookup and the existence check do.
        StrWhere &= ";"

        Dim CloseFlag As Boolean
        ' A connection created here is owned by the method: CloseFlag makes each return below
        ' close it, and because Conn is ByRef the caller's variable also receives it. A connection
        ' passed in is left open for the caller.
        If Conn Is Nothing Then
            Conn = ToolsFun.MsDbFun.NewConn("")
            CloseFlag = True
        Else
            CloseFlag = False
        End If
        ' The copy statements below select by word number, so an "@" call takes it from that case.
        If WordNum.StartsWith("@") Then WordNum = ToolsFun.StrFun.GetDef(ToolsFun.MsDbFun.GetDbVal("SELECT A.acmWordNum FROM actMain A " & StrWhere, , Conn, parSqlTrans), "")

        ' When CheckExistFlag is False none of the three guards below runs, so a second call
        ' copies the same document again under another new acmNo.
        If CheckExistFlag Then
            ' The self-join looks for a next-year actMain row with acmBgtKind '1' and the same
            ' word number, sub-number and kid number. The actMain insert below writes exactly such
            ' a row, so a rerun finds the earlier copy. Without GROUP BY the aggregates always
            ' return one row, even when nothing matches.
            Dim sSql As String = "SELECT  Count(A.acmNo) as Cnt,Max(A.acmFinalKind) as acmFinalKind,Max(N.acmNo) as acmNoNew " _
                    & "FROM actMain A LEFT OUTER JOIN actMain N ON N.acmYear=A.acmYear+1 AND N.acmBgtKind='1' AND A.acmWordNum=N.acmWordNum AND A.acmWordNumSubNo=N.acmWordNumSubNo AND A.acmKidNum=N.acmKidNum " & StrWhere
            ' The single aggregate row is read by column name; null aggregates are replaced by the
            ' defaults given to GetDef below.
            Dim dr As SortedList = ToolsFun.MsDbFun.GetDbRow(sSql, , Conn, parSqlTrans)
            ' An existing copy is reported by negating its acmNo. A copy numbered 57 returns -57,
            ' so callers can tell it apart from a fresh acmNo (positive) and from a refusal (0).
            If ToolsFun.StrFun.GetDef(dr("acmNoNew"), 0) > 0 Then
                If CloseFlag Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return dr("acmNoNew") * -1
            End If

            ' No earlier copy was found, so the join added no rows and Cnt is the number of
            ' matching source documents. A count of 0 (not found) or of 2 or more (an ambiguous
            ' LIKE) stops with 0.
            If ToolsFun.StrFun.GetDef(dr("Cnt"), 0) <> 1 Then
                If CloseFlag Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return 0
            End If

            ' A null acmFinalKind counts as "0" through the default; any other value stops the
            ' carry-forward with 0.
            If ToolsFun.StrFun.GetDef(dr("acmFinalKind"), "0") <> "0" Then
                If CloseFlag Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return 0
            End If
        End If

        ' StrWhereWordNum lists the acmNo of every passed source-year document whose top word
        ' number, else source word number, else own word number equals WordNum. It filters the
        ' actVisa, actVisa1, actVisa2, actMain2, actPayVisa and actPay copies. The product,
        ' detail, actMain and actMain1 copies use their own inline subqueries that compare only
        ' Z.acmWordNum.
        Dim StrWhereWordNum As String = ""
        StrWhereWordNum &= " (SELECT  Z.acmNo "
        StrWhereWordNum &= " FROM actMain Z "
        StrWhereWordNum &= " Where Z.acmYear= " & CStr(nextYear - 1) & " And IsNull(Z.acmPassFlag,'0') = '1' " '只抓已通過
        ' NULLIF turns an empty top or source word number into null, so an empty value falls
        ' through to the next one instead of blocking the match.
        StrWhereWordNum &= " And ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum)= '" & Replace(WordNum, "'", "''") & "'"
        ' Grouping on acmNo yields each document once for the IN list; the word-number expression
        ' in the GROUP BY does not change that.
        StrWhereWordNum &= " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear, Z.acmNo ) "

        Dim intBgtBudgetBgtNo As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", nextYear, "bgtNo", 1)

        ' This number serves as the acmNo of every row the batch inserts and the acmNoPrv of
        ' copied visa and payment rows. It is also the key the budget query reads back and the
        ' value returned. When the method opens its own transaction further down, parSqlTrans is
        ' still Nothing at this point.
        Dim intActMainAcmNo As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("actMain", "acmYear", nextYear, "acmNo", 1, , Conn, parSqlTrans)
        Dim sSql2 As String = ""
        ' Product details are copied only for passed documents whose remaining amount is above
        ' zero. That amount is the actMain1 amount when the document has sub-rows, else the
        ' actMain amount, less every actPayVisa payment and adjustment of that sub-row; 1000 less
        ' 600 paid and -100 adjusted leaves 500, so the row is copied. This filter ignores
        ' parChkOffSetFlag. When a document has actMain1 rows, only details at their acmNo1 are
        ' taken; details at acmNo1 0 come only from documents without any actMain1 row.
        sSql2 = sSql2 & " INSERT INTO actDtlProd(acmYear, acmNo, acmNo1, acdNo, acdProdCode, acdProdName, acdProdRule, " & vbNewLine _
                & "acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, " & vbNewLine _
              & "acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, " & vbNewLine _
                & "acdProdPriceFac3, acdProdMoneyFac3) " & vbNewLine _
                & " SELECT " & CStr(nextYear) & " as acmYear," & CStr(intActMainAcmNo) & " as acmNo, DD.acmNo1, DD.acdNo, DD.acdProdCode, DD.acdProdName, DD.acdProdRule, " & vbNewLine _
                & "DD.acdProdSup, DD.acdProdUnit, DD.acdProdQry, DD.acdMemo, DD.acdProdPrice, DD.acdMoney, " & vbNewLine _
                & "DD.acdProdPriceFac1, DD.acdProdMoneyFac1, DD.acdProdPriceFac2, DD.acdProdMoneyFac2, " & vbNewLine _
                & "DD.acdProdPriceFac3, DD.acdProdMoneyFac3 " & vbNewLine _
                & " FROM actDtlProd DD " & vbNewLine _
                & " JOIN " & vbNewLine _
                & " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbNewLine _
                & " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbNewLine _
                & " WHERE  M.acmYear =" & CStr(nextYear - 1) & " AND (M.acmNo IN " & vbNewLine _
                & " ((SELECT  Z.acmNo  " & vbNewLine _
                & " FROM actMain Z " & vbNewLine _
                & " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbNewLine _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbNewLine _
                & " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'" _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbNewLine _
                & " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbNewLine _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbNewLine _
                & " FROM actPayVisa PVD " & vbNewLine _
                & " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbNewLine _
                & "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbNewLine _
                & "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbNewLine _
                & "   ) >0  " & vbNewLine
        ' All statements are joined into one batch in sSql2, separated by semicolons, and run by a
        ' single call. Their order matters because later statements read rows written by earlier
        ' ones.
        sSql2 &= " ; " & vbNewLine & vbNewLine

        ' actMainProd rows are chosen with the same join and remaining-amount filter as
        ' actDtlProd, so a product header and its details are carried together.
        sSql2 = sSql2 & " INSERT INTO actMainProd(acmYear, acmNo, acmNo1, acmProdAssFlag, acmProdAssDate, acmProdAssDTime, " & vbNewLine _
                & "acmProdAssUser, acmProdCaseKind, acmProdChkFlag, acmProdChkDTime, " & vbNewLine _
                & "acmProdChkUser, acmProdCaseFlag, acmProdCaseDTime, acmProdCaseUser, " & vbNewLine _
                & "acmProdCaseNum, acmProdCaseName, acmProdCaseDate, " & vbNewLine _
                & "acmProdCaseVDate, acmProdFactory, acmProdFactory1, acmProdFactory2, " & vbNewLine _
                & "acmProdFactory3) " & vbNewLine _
                & " SELECT " & CStr(nextYear) & " as acmYear," & CStr(intActMainAcmNo) & " as acmNo, DD.acmNo1, " & vbNewLine _
                & "DD.acmProdAssFlag, DD.acmProdAssDate, DD.acmProdAssDTime, " & vbNewLine _
                & "DD.acmProdAssUser, DD.acmProdCaseKind, DD.acmProdChkFlag, DD.acmProdChkDTime, " & vbNewLine _
                & "DD.acmProdChkUser, DD.acmProdCaseFlag, DD.acmProdCaseDTime, DD.acmProdCaseUser, " & vbNewLine _
                & "DD.acmProdCaseNum, DD.acmProdCaseName, DD.acmProdCaseDate, " & vbNewLine _
                & "DD.acmProdCaseVDate, DD.acmProdFactory, DD.acmProdFactory1, DD.acmProdFactory2, " & vbNewLine _
                & "DD.acmProdFactory3 " & vbNewLine _
                & " FROM actMainProd DD " & vbNewLine _
                & " JOIN " & vbNewLine _
                & " (actMain M Left Join actMain1 M1 On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo ) " & vbNewLine _
                & " ON DD.acmYear=IsNulL(M1.acmYear, M.acmYear) AND DD.acmNo= IsNull(M1.acmNo, M.acmNo) And DD.acmNo1=IsNull(M1.acmNo1, 0)  " & vbNewLine _
                & " WHERE  M.acmYear =" & CStr(nextYear - 1) & " AND (M.acmNo IN " & vbNewLine _
                & " ((SELECT  Z.acmNo  " & vbNewLine _
                & " FROM actMain Z " & vbNewLine _
                & " WHERE Z.acmYear = IsNull( M1.acmYear, M.acmYear) " & vbNewLine _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbNewLine _
                & " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'" _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbNewLine _
                & " And  IsNull(  M1.acmMoney , M.acmMoney) - " & vbNewLine _
                & " (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)  " & vbNewLine _
                & " FROM actPayVisa PVD " & vbNewLine _
                & " WHERE PVD.acmYear = IsNull(M1.acmYear, M.acmYear) " & vbNewLine _
                & "   AND PVD.acmNo =  IsNull( M1.acmNo, M.acmNo) " & vbNewLine _
                & "   AND PVD.acmNo1 = IsNull(M1.acmNo1, 0) " & vbNewLine _
                & "   ) >0  "

        '若有要變更轉本年數，則變更
        Dim sMemoAcvOutlayYear As String
        ' Builds the actVisa outlay-year column. For "A, B,,C" it gives acvPlanCode LIKE 'A%' OR
        ' acvPlanCode LIKE 'B%' OR acvPlanCode LIKE 'C%', and matching lines get ChgOutlayYear
        ' instead of their own outlay year. Only the actVisa copy uses this; actVisa1 and actVisa2
        ' keep the source outlay year.
        If ChgOutlayYearPlan <> Nothing Then
            Dim words() As String = ChgOutlayYearPlan.Split(",")
            For i As Integer = 0 To words.Length - 1
                ' Trimmed empty pieces are skipped. The first kept piece gets no leading OR
                ' because sMemoAcvOutlayYear starts as Nothing, which compares equal to an empty
                ' string.
                If Trim(words(i)) <> Nothing Then
                    If sMemoAcvOutlayYear <> Nothing Then sMemoAcvOutlayYear &= " OR "
                    sMemoAcvOutlayYear &= "acvPlanCode LIKE '" & Replace(Trim(words(i)), "'", "''") & "%'"
                End If
            Next
            ' A list made only of commas or spaces yields no condition and falls back to copying
            ' V.acvOutlayYear unchanged.
            If sMemoAcvOutlayYear <> Nothing Then
                ' An omitted ChgOutlayYear is 0 and becomes nextYear. A line moved to nextYear
                ' later fails the "outlay year below nextYear" test in the budget loop when its
                ' year comes from actVisa, so no bgtBudget row is written for it.
                If ChgOutlayYear <= 0 Then ChgOutlayYear = nextYear
                ' The trailing comma belongs to the select list, since this text is spliced
                ' straight in before V.acvOutlayCode.
                sMemoAcvOutlayYear = "(CASE WHEN " & sMemoAcvOutlayYear & " THEN " & ChgOutlayYear & " ELSE V.acvOutlayYear END),"
            Else
                sMemoAcvOutlayYear = "V.acvOutlayYear,"
            End If
        Else
            sMemoAcvOutlayYear = "V.acvOutlayYear,"
        End If
        ' Separates the product copies from the visa copy inside the one batch.
        sSql2 &= " ; " & vbNewLine & vbNewLine

        ' Copies each visa line of the source documents once. The outer joins to actVisa1 and
        ' actVisa2 repeat a line once per sub-row, and DISTINCT collapses those repeats because
        ' every selected value depends only on V's keys.
        sSql2 &= " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag  ,acvBgtDepCode) "
        sSql2 &= " SELECT DISTINCT  " & CStr(nextYear) & " as acmYear," & CStr(intActMainAcmNo) & " as acmNo, V.acvNo,V.acvBgtYear,V.acvBgtMonth,V.acvPlanCode,"
        sSql2 &= sMemoAcvOutlayYear
        ' The gross amount of a line sums, per sub-row, the actVisa2 amount if present, else the
        ' actVisa1 amount, else the line's own amount. For a line split into actVisa1 rows of 300
        ' and 200 with no actVisa2 rows this gives 500.
        sSql2 &= "V.acvOutlayCode " & vbNewLine _
              & ", ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbNewLine _
              & " FROM actVisa VD " & vbNewLine _
              & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo " & vbNewLine _
              & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbNewLine _
              & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbNewLine _
              & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbNewLine _
              & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbNewLine _
              & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbNewLine _
              & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbNewLine
        ' Any flag other than "0", including the default "1" and Nothing, takes the Else branch.
        ' Flag "0" subtracts all actPayVisa money and adjustments of the line, prepayments
        ' included.
        If parChkOffSetFlag = "0" Then
            sSql2 &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa PVD " & vbNewLine _
                    & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo  ) " & vbNewLine
        Else
            ' The Else branch subtracts only non-prepayment actPayVisa rows and then every
            ' actPayVisa1 row of the line. With gross 1000, 300 paid, 200 prepaid and 50 in
            ' actPayVisa1, flag "0" stores 500 and the Else branch 650. The line starting with --
            ' inside the string is a SQL comment that ends at its vbNewLine, so that newline has
            ' to stay.
            sSql2 &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa PVD " & vbNewLine _
                    & " --IsNull(PVD.acvPrePayFlag,'') ='0'  2016/01/14 原本這樣會撈不到資料 " & vbNewLine _
                    & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbNewLine _
                    & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo )  " & vbNewLine
        End If
        ' acvBgtDepCode is copied with the other classification columns; the -- text after it is
        ' again a SQL comment ended by vbNewLine.
        sSql2 &= "  AS acvMoney " & vbNewLine _
              & " , V.acvMemo " & vbNewLine _
              & " , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag" & vbNewLine _
              & " , V.acvBgtDepCode --2016/03/21 新增，否則保留結轉沒有該值委辦補助修改介面的用途別會出錯" & vbNewLine _
              & " FROM actVisa V " & vbNewLine _
              & " LEFT OUTER JOIN actVisa1 V1 ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo  " & vbNewLine _
              & " LEFT OUTER JOIN actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbNewLine _
              & "                       AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbNewLine _
              & "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbNewLine _
              & " Where  V.acmYear = " & CStr(nextYear - 1) _
              & "   And  V.acmNo in ( " & StrWhereWordNum & " ) " & vbNewLine _
              & " And ( SELECT SUM(ISNULL(ISNULL(VD2.acvMoney, VD1.acvMoney), VD.acvMoney)) " & vbNewLine _
              & " FROM actVisa VD " & vbNewLine _
              & " LEFT OUTER JOIN actVisa1 VD1 ON VD1.acmYear = VD.acmYear AND VD1.acmNo = VD.acmNo And VD1.acvNo=VD.acvNo  " & vbNewLine _
              & " LEFT OUTER JOIN actVisa2 VD2 ON VD2.acmYear = ISNULL(VD1.acmYear, VD.acmYear) " & vbNewLine _
              & " AND VD2.acmNo = ISNULL(VD1.acmNo, VD.acmNo)  And VD2.acvNo=IsNull(VD1.acvNo, VD.acvNo) " & vbNewLine _
              & " AND VD2.acmNo1 = ISNULL(VD1.acmNo1, 0) And VD2.acvNo1=IsNull(VD1.acvNo1,0) " & vbNewLine _
              & " WHERE ISNULL(ISNULL(VD2.acmYear, VD1.acmYear), VD.acmYear) = V.acmYear " & vbNewLine _
              & " AND ISNULL(ISNULL(VD2.acmNo, VD1.acmNo), VD.acmNo) = V.acmNo " & vbNewLine _
              & " And ISNULL(ISNULL(VD2.acvNo, VD1.acvNo), VD.acvNo) = V.acvNo ) - " & vbNewLine
        ' The filter repeats the gross-minus-paid expression of the select and keeps only lines
        ' above zero. The two copies have to change together, or the stored amounts and the chosen
        ' lines would follow different rules.
        If parChkOffSetFlag = "0" Then
            sSql2 &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa PVD " & vbNewLine _
                    & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo  ) " & vbNewLine
        Else
            sSql2 &= " (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa PVD " & vbNewLine _
                    & " WHERE  PVD.acmYear = V.acmYear AND PVD.acmNo = V.acmNo And PVD.acvNo=V.acvNo And IsNull(PVD.acvPrePayFlag,'0') ='0' ) " & vbNewLine _
                    & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & " FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & " WHERE  PVD1.acmYear = V.acmYear AND PVD1.acmNo = V.acmNo And PVD1.acvNo=V.acvNo )  " & vbNewLine
        End If
        ' A line whose remainder is exactly 0 or negative is not carried.
        sSql2 &= "              >0  " & vbNewLine
        sSql2 &= " ; " & vbNewLine & vbNewLine

        ' Writes the next-year header with acmMonth and acmDay set to 1 and acmBgtKind '1'. It
        ' copies word number, sub-number and kid number, so the existence check can find it.
        ' acmBgtYear, acmBgtMonth and acmBgtAcmNo keep the source year, month and acmNo. The joins
        ' to actMain1 and actMain2 repeat a document per sub-row, and DISTINCT reduces them to one
        ' row because the amount subqueries only use the shared acmYear and acmNo.
        sSql2 &= " INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmDay, acmBgtKind, acmBgtYear, " & vbNewLine _
                & "acmBgtMonth, acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " & vbNewLine _
                & "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " & vbNewLine _
                & "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " & vbNewLine _
                & "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " & vbNewLine _
                & "acmWorkLevelKind, acmWorkMapNo, acmMoney, acmMemo, acmSubMemo, " & vbNewLine _
                & "acmBillCnt, acmRepayKind, acmDtlMoney, acmProdLevelKind, " & vbNewLine _
                & "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " & vbNewLine _
                & "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " & vbNewLine _
                & "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " & vbNewLine _
                & "acmFinalKind, acmFinalDate, acmBgtAcmNo ) " & vbNewLine _
                & " SELECT DISTINCT " & CStr(nextYear) & " as acmYear," & CStr(intActMainAcmNo) & " as acmNo, " & vbNewLine _
                & "M.acmKidNum, 1,1, '1', M.acmYear as acmBgtYear, M.acmMonth as acmBgtMonth, " & vbNewLine _
                & "M.acmBgtUnitNo, M.acmBgtUnitSubNo, M.acmWord, M.acmWordNum, " & vbNewLine _
                & "M.acmWordNumSubNo, M.acmMarkDate, M.acmMarkUnitNo, M.acmMarkUserNo, " & vbNewLine _
                & "M.acmMarkUnitSubNo, M.acmWorkUnitNo, M.acmWorkUnitSubNo, M.acmWorkUserNo, " & vbNewLine _
                & "M.acmWorkRankNo, M.acmWorkRankKind, M.acmWorkLevelNo, M.acmWorkLevelName, " & vbNewLine _
                & "M.acmWorkLevelKind, M.acmWorkMapNo, " & vbNewLine _
                & "  ( SELECT  SUM(ISNULL(ISNULL(MD2.acmMoney, MD1.acmMoney), MD.acmMoney)) " & vbNewLine _
                & " FROM  actMain MD " & vbNewLine _
                & " LEFT OUTER JOIN actMain1 MD1 ON MD.acmYear = MD1.acmYear AND MD.acmNo = MD1.acmNo  " & vbNewLine _
                & " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = IsNull(MD1.acmYear,MD.acmYear) AND MD2.acmNo = IsNull(MD1.acmNo, MD.acmNo)  " & vbNewLine _
                & " AND MD2.acmNo1 = IsNull(MD1.acmNo1,0) " & vbNewLine _
                & " WHERE(IsNull(IsNull(MD2.acmYear, MD1.acmYear), MD.acmYear)) = M.acmYear AND IsNull(IsNull(MD2.acmNo, MD1.acmNo), MD.acmno) = M.acmNo) -  " & vbNewLine
        ' Payments are matched on acmNoPrv when it is set, else on acmNo, over the whole document
        ' rather than per sub-row. Flag "0" subtracts every such actPayVisa row.
        If parChkOffSetFlag = "0" Then
            sSql2 &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbNewLine _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)   )  " & vbNewLine
        Else
            ' The Else branch subtracts only non-prepayment actPayVisa rows and all actPayVisa1
            ' rows matched the same way, mirroring the visa-line formula.
            sSql2 &= " ( SELECT  IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                & " FROM  actPayVisa PVD WHERE PVD.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbNewLine _
                & " AND IsNull(PVD.acmNoPrv, PVD.acmNo) = IsNull(IsnUll(M2.acmNo, M1.acmNo), M.acmNo)  And IsNull(PVD.acvPrePayFlag,'0')='0' )  " & vbNewLine _
                & " - ( SELECT  IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                & " FROM  actPayVisa1 PVD1 WHERE PVD1.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) " & vbNewLine _
                & " AND IsNull(PVD1.acmNoPrv, PVD1.acmNo) = IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo) ) " & vbNewLine
        End If
        ' acmDtlMoney sums the actDtlProd rows already inserted at acmNo1 0 for the new acmNo, so
        ' the actDtlProd insert has to stay earlier in the batch or this would read 0. This copy
        ' selects documents by own word number only and has no "> 0" filter.
        sSql2 &= "   AS acmMoney, " & vbNewLine _
                & "M.acmMemo, M.acmSubMemo, " & vbNewLine _
                & "M.acmBillCnt, M.acmRepayKind, " & vbNewLine _
                & "(SELECT ISNULL(SUM(acdMoney),0) FROM actDtlProd as D WHERE D.acmYear=" & CStr(nextYear) & " AND D.acmNo=" & CStr(intActMainAcmNo) & " And D.acmNo1= 0) as acmDtlMoney, " & vbNewLine _
                & "M.acmProdLevelKind, " & vbNewLine _
                & "M.acmProdVisaKind, M.acmProdKind, M.acmPayName, M.acmPayReMoney, " & vbNewLine _
                & "M.acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, " & vbNewLine _
                & "M.acmModifyUser, M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, " & vbNewLine _
                & "M.acmFinalKind, M.acmFinalDate, M.acmNo As acmBgtAcmNo " & vbNewLine _
                & " FROM actMain M " & vbNewLine _
                & " Left Join actMain1 M1 On M.acmYear = M1.acmYear And M.acmNo=M1.acmNo  " & vbNewLine _
                & " Left Join actMain2 M2 On M2.acmYear = IsNull(M1.acmYear, M.acmYear) And M2.acmNo=IsNull(M1.acmNo, M.acmNo) And M2.acmNo1=IsNull(M1.acmNo1,0) " & vbNewLine _
                & " WHERE  M.acmYear =" & CStr(nextYear - 1) & " AND (M.acmNo IN " & vbNewLine _
                & " ((SELECT  Z.acmNo  " & vbNewLine _
                & " FROM actMain Z " & vbNewLine _
                & " WHERE Z.acmYear = IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear)   " & vbNewLine _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbNewLine _
                & " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'" _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))    "
        sSql2 &= " ; " & vbNewLine & vbNewLine

        Dim sSqlVst As String
        ' Copies each actVisa1 sub-line into the new acmNo, storing its amount less payments on
        ' the same acmNo1, acvNo and acvNo1. acvAdjustMoney restarts at 0 and acmNoPrv is set to
        ' the new acmNo.
        sSqlVst = "  Insert Into actVisa1 ( " & vbNewLine _
                & "  acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbNewLine _
                & ", acvBgtYear, acvBgtMonth " & vbNewLine _
                & ", acvPlanCode, acvOutlayYear, acvOutlayCode " & vbNewLine _
                & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbNewLine _
                & ", acvPrePayFlag, acvVisaMoney " & vbNewLine _
                & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbNewLine _
                & ") " & vbNewLine _
                & " Select  " & vbNewLine _
                & "   " & CStr(nextYear) & " AS acmYear, " & CStr(intActMainAcmNo) & " AS acmNo " & vbNewLine _
                & " , V1.acvNo AS acvNo, V1.acmNo1 AS acmNo1 " & vbNewLine _
                & " , V1.acvNo1 AS acvNo1 " & vbNewLine _
                & " , V1.acvBgtYear AS acvBgtYear " & vbNewLine _
                & " , V1.acvBgtMonth AS acvBgtMonth, V1.acvPlanCode AS acvPlanCode " & vbNewLine _
                & " , V1.acvOutlayYear " & vbNewLine _
                & " , V1.acvOutlayCode AS acvOutlayCode " & vbNewLine _
                & " , V1.acvBgtSourceCode AS acvBgtSourceCode " & vbNewLine _
                & " , V1.acvAccKind AS acvAccKind, V1.acvBizCode AS acvBizCode " & vbNewLine _
                & " , V1.acvPrePayFlag AS acvPrePayFlag, V1.acvVisaMoney AS acvVisaMoney " & vbNewLine _
                & " ,  ISNULL(V1.acvMoney,0) - "
        '2015.01.22 original colum AS acvMoney 新增else區塊
        If parChkOffSetFlag = "0" Then
            ' Flag "0" subtracts every actPayVisa row of the sub-line, prepayments included.
            sSqlVst &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & " FROM  actPayVisa PVD " & vbNewLine _
                        & " WHERE PVD.acmYear =  V1.acmYear " & vbNewLine _
                        & " AND PVD.acmNo =   V1.acmNo " & vbNewLine _
                        & " AND PVD.acmNo1 =   V1.acmNo1 " & vbNewLine _
                        & " AND PVD.acvNo =  V1.acvNo " & vbNewLine _
                        & " AND PVD.acvNo1 =   V1.acvNo1 " & vbNewLine _
                        & " )" & vbNewLine
        Else
            ' Other flags subtract non-prepayment actPayVisa rows and all actPayVisa1 rows of the
            ' sub-line, matching the actVisa formula one level down; 400 with 150 paid and 50 in
            ' actPayVisa1 leaves 200.
            sSqlVst &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & " FROM  actPayVisa PVD " & vbNewLine _
                        & " WHERE PVD.acmYear =  V1.acmYear " & vbNewLine _
                        & " AND PVD.acmNo =  V1.acmNo " & vbNewLine _
                        & " AND PVD.acmNo1 =   V1.acmNo1 " & vbNewLine _
                        & " AND PVD.acvNo =  V1.acvNo " & vbNewLine _
                        & " AND PVD.acvNo1 = V1.acvNo1 " & vbNewLine _
                        & " And IsNull(PVD.acvPrePayFlag,'0')='0' )" & vbNewLine _
                        & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                        & "              WHERE  PVD1.acmYear =V1.acmYear AND PVD1.acmNo =V1.acmNo And PVD1.acvNo=V1.acvNo " & vbNewLine _
                        & "                      And PVD1.acmNo1=V1.acmNo1 And PVD1.acvNo1= V1.acvNo1   )  " & vbNewLine
        End If
        ' The text after -- on the From line is a SQL comment closed by vbNewLine, so only
        ' actVisa1 is read and sub-lines are chosen through StrWhereWordNum.
        sSqlVst &= "  AS acvMoney " & vbNewLine _
                & " , V1.acvMemo AS acvMemo, V1.acvFinalKind AS acvFinalKind " & vbNewLine _
                & " , V1.acvFinalDate AS acvFinalDate, 0 AS acvAdjustMoney," & CStr(intActMainAcmNo) & " AS acmNoPrv  " & vbNewLine _
                & " From actVisa1 V1 --Left Join actVisa2 V2 On V1.acmYear = V2.acmYear And V1.acmNo=V2.acmNo And V1.acmNo=V2.acmNo And V1.acmNo1=V2.acmNo1 And V1.acvNo=V2.acvNo And V1.acvNo1=V2.acvNo1 " & vbNewLine _
                & " Where  V1.acmYear = " & CStr(nextYear - 1) & vbNewLine _
                & "   And  V1.acmNo in ( " & StrWhereWordNum & " )    " & vbNewLine _
                & "   And  ISNULL( V1.acvMoney,0) - " & vbNewLine

        ' The filter repeats the stored-amount expression; only sub-lines with a positive
        ' remainder are copied.
        If parChkOffSetFlag = "0" Then
            sSqlVst &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0)  " & vbNewLine _
                        & " FROM  actPayVisa PVD " & vbNewLine _
                        & " WHERE PVD.acmYear =  V1.acmYear  " & vbNewLine _
                        & " AND PVD.acmNo =  V1.acmNo  " & vbNewLine _
                        & " AND PVD.acmNo1 =   V1.acmNo1  " & vbNewLine _
                        & " AND PVD.acvNo =   V1.acvNo " & vbNewLine _
                        & " AND PVD.acvNo1 =  V1.acvNo1 " & vbNewLine _
                        & ")" & vbNewLine
        Else
            sSqlVst &= "            (SELECT IsNull(SUM(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & " FROM  actPayVisa PVD " & vbNewLine _
                        & " WHERE PVD.acmYear =  V1.acmYear " & vbNewLine _
                        & " AND PVD.acmNo =  V1.acmNo " & vbNewLine _
                        & " AND PVD.acmNo1 =   V1.acmNo1 " & vbNewLine _
                        & " AND PVD.acvNo =  V1.acvNo " & vbNewLine _
                        & " AND PVD.acvNo1 = V1.acvNo1 " & vbNewLine _
                        & " And IsNull(PVD.acvPrePayFlag,'0')='0' )" & vbNewLine _
                        & " - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                        & "              WHERE  PVD1.acmYear =V1.acmYear AND PVD1.acmNo =V1.acmNo And PVD1.acvNo=V1.acvNo " & vbNewLine _
                        & "                      And PVD1.acmNo1=V1.acmNo1 And PVD1.acvNo1= V1.acvNo1   )  " & vbNewLine
        End If
        sSqlVst &= " >0 " & vbNewLine
        ' Ends the actVisa1 copy before the actMain1 copy in the same string.
        sSqlVst &= " ;" & vbNewLine & vbNewLine

        ' Copies each actMain1 sub-row with month and day reset to 1 and its amount reduced by
        ' payments on the same acmNo1.
        sSqlVst &= "  Insert Into actMain1 ( " & vbNewLine _
              & "   acmYear, acmNo, acmNo1, acmMonth, acmDay " & vbNewLine _
              & " , acmBgtUnitNo, acmBgtUnitSubNo, acmMarkDate, acmTeaCode " & vbNewLine _
              & " , acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo, acmWorkUnitNo " & vbNewLine _
              & " , acmWorkUnitSubNo, acmWorkUserNo, acmWorkRankNo, acmWorkLevelNo " & vbNewLine _
              & " , acmWorkLevelName, acmWorkRankKind, acmWorkLevelKind, acmWorkMapNo " & vbNewLine _
              & " , acmMoney, acmMemo, acmBillCnt, acmRepayKind, acmProdLevelKind " & vbNewLine _
              & " , acmProdVisaKind, acmProdKind, acmPayName " & vbNewLine _
              & " , acmPayReMoney, acmPayReMemo  " & vbNewLine _
              & " , acmCreateDTime, acmCreateUser, acmModifyDTime, acmModifyUser  " & vbNewLine _
              & " , acmPassFlag, acmPassDate, acmPassDTime, acmPassUser  " & vbNewLine _
              & " , acmFinalKind, acmFinalDate " & vbNewLine _
              & " ) " & vbNewLine _
              & "  Select " & vbNewLine _
              & "   " & CStr(nextYear) & " AS acmYear," & CStr(intActMainAcmNo) & " AS acmNo " & vbNewLine _
              & " ,  M1.acmNo1, 1 AS acmMonth " & vbNewLine _
              & " , 1 AS acmDay, M1.acmBgtUnitNo, M1.acmBgtUnitSubNo " & vbNewLine _
              & " , M1.acmMarkDate ,   M1.acmTeaCode  " & vbNewLine _
              & " , M1.acmMarkUnitNo  " & vbNewLine _
              & " ,   M1.acmMarkUnitSubNo  " & vbNewLine _
              & " ,   M1.acmMarkUserNo , M1.acmWorkUnitNo " & vbNewLine _
              & " , M1.acmWorkUnitSubNo, M1.acmWorkUserNo, M1.acmWorkRankNo, M1.acmWorkLevelNo " & vbNewLine _
              & " , M1.acmWorkLevelName, M1.acmWorkRankKind, M1.acmWorkLevelKind, M1.acmWorkMapNo " & vbNewLine _
              & " ,   IsNull(M1.acmMoney ,0) - "
        '2015.03.25 original colum AS acmMoney - IsNull( VD2.acvMoney, 0) 新增else區塊
        If parChkOffSetFlag = "0" Then
            sSqlVst &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbNewLine _
                  & " FROM actPayVisa PVD " & vbNewLine _
                  & " WHERE PVD.acmYear = M1.acmYear " & vbNewLine _
                  & "   AND PVD.acmNo = M1.acmNo " & vbNewLine _
                  & "   AND PVD.acmNo1 =M1.acmNo1" & vbNewLine _
                  & "  ) " & vbNewLine
        Else
            ' Other flags leave prepayments in the amount and take off actPayVisa1 rows of the
            ' sub-row instead, as for the visa tables.
            sSqlVst &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbNewLine _
                    & " FROM actPayVisa PVD " & vbNewLine _
                    & " WHERE PVD.acmYear =  M1.acmYear " & vbNewLine _
                    & "   AND PVD.acmNo = M1.acmNo" & vbNewLine _
                    & "   AND PVD.acmNo1 =  M1.acmNo1 " & vbNewLine _
                    & "   And IsNull(PVD.acvPrePayFlag,'0') ='0')  " & vbNewLine _
                    & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & "                                      WHERE PVD1.acmYear =  M1.acmYear " & vbNewLine _
                    & "   AND PVD1.acmNo =  M1.acmNo " & vbNewLine _
                    & "   AND PVD1.acmNo1 =  M1.acmNo1 " & vbNewLine _
                    & "  ) " & vbNewLine
        End If
        ' The text after -- on the join line is a SQL comment ended by vbNewLine, so only actMain1
        ' is read.
        sSqlVst &= "  As acmMoney " & vbNewLine _
              & " , M1.acmMemo, M1.acmBillCnt, M1.acmRepayKind, M1.acmProdLevelKind " & vbNewLine _
              & " , M1.acmProdVisaKind,M1.acmProdKind, M1.acmPayName " & vbNewLine _
              & " , M1.acmPayReMoney,M1.acmPayReMemo " & vbNewLine _
              & " , M1.acmCreateDTime, M1.acmCreateUser,M1.acmModifyDTime, M1.acmModifyUser " & vbNewLine _
              & " , M1.acmPassFlag, M1.acmPassDate, M1.acmPassDTime, M1.acmPassUser " & vbNewLine _
              & " , M1.acmFinalKind, M1.acmFinalDate " & vbNewLine _
              & " FROM actMain1 M1 " & vbNewLine _
              & " --LEFT OUTER JOIN actMain2 M2 ON M1.acmYear = M2.acmYear AND  M1.acmNo = M2.acmNo And M1.acmNo1 = M2.acmNo1 " & vbNewLine _
              & " WHERE  M1.acmYear =" & CStr(nextYear - 1)
        ' Sub-rows come from documents whose own word number equals WordNum, and only those with a
        ' positive remainder under the same formula as the stored acmMoney are kept.
        sSqlVst &= " AND (M1.acmNo IN " & vbNewLine _
                & " ((SELECT  Z.acmNo  " & vbNewLine _
                & " FROM actMain Z " & vbNewLine _
                & " WHERE Z.acmYear = M1.acmYear " & vbNewLine _
                & " AND IsNull(Z.acmPassFlag, '0') = '1' " & vbNewLine _
                & " AND Z.acmWordNum ='" & Replace(WordNum, "'", "''") & "'" _
                & " GROUP BY  ISNULL(ISNULL(NULLIF (acmTopWordNum, ''),NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear,Z.acmNo)))   " & vbNewLine _
                & " And  ISNULL( M1.acmMoney,0) - " & vbNewLine
        If parChkOffSetFlag = "0" Then
            sSqlVst &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbNewLine _
                    & " FROM actPayVisa PVD " & vbNewLine _
                    & " WHERE PVD.acmYear = M1.acmYear " & vbNewLine _
                    & "   AND PVD.acmNo =  M1.acmNo " & vbNewLine _
                    & "   AND PVD.acmNo1 =  M1.acmNo1 " & vbNewLine _
                    & "    )" & vbNewLine
        Else
            sSqlVst &= "             (SELECT  IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustMoney,0)), 0)   " & vbNewLine _
                    & " FROM actPayVisa PVD " & vbNewLine _
                    & " WHERE PVD.acmYear =  M1.acmYear " & vbNewLine _
                    & "   AND PVD.acmNo =  M1.acmNo " & vbNewLine _
                    & "   AND PVD.acmNo1 =  M1.acmNo1 " & vbNewLine _
                    & "   And IsNull(PVD.acvPrePayFlag,'0') ='0')  " & vbNewLine _
                    & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & "                                      WHERE PVD1.acmYear = M1.acmYear " & vbNewLine _
                    & "   AND PVD1.acmNo =  M1.acmNo " & vbNewLine _
                    & "   AND PVD1.acmNo1 =  M1.acmNo1 " & vbNewLine _
                    & "   )  " & vbNewLine
        End If
        sSqlVst &= " > 0 "
        ' sSqlVst, holding the actVisa1 and actMain1 copies, joins the batch after the actMain
        ' insert and before the actVisa2 copy.
        sSql2 &= sSqlVst & ";" & vbNewLine

        Dim sSqlPrm As String
        ' Copies each actVisa2 row with its amount reduced by payments on the full key down to
        ' acmNo2 and acvNo2. Unlike the actVisa copy, acvOutlayYear is copied as is, so
        ' ChgOutlayYearPlan does not reach this level.
        sSqlPrm = "  Insert Into actVisa2 ( " & vbNewLine _
                & "  acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbNewLine _
                & ", acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbNewLine _
                & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbNewLine _
                & ", acvPrePayFlag, acvVisaMoney " & vbNewLine _
                & ", acvMoney, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acmNoPrv " & vbNewLine _
                & " ) " & vbNewLine _
                & " Select    " & vbNewLine _
                & "  " & CStr(nextYear) & " As acmYear, " & CStr(intActMainAcmNo) & " as acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbNewLine _
                & ", acvBgtYear, acvBgtMonth, acvPlanCode" & vbNewLine _
                & " ,  acvOutlayYear" & vbNewLine _
                & ", acvOutlayCode " & vbNewLine _
                & ", acvBgtSourceCode, acvAccKind, acvBizCode " & vbNewLine _
                & ", acvPrePayFlag, acvVisaMoney " & vbNewLine _
                & ", acvMoney - " & vbNewLine
        ' Each branch begins with a SQL comment line ended by its vbNewLine, and the live subquery
        ' follows. IsNull around the SUM gives 0 for a row without payments; otherwise the
        ' difference would be NULL and the row would fail the "> 0" filter.
        If parChkOffSetFlag = "0" Then
            sSqlPrm &= "--2015.01.22  ( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                    & "              ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                    & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbNewLine _
                    & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbNewLine _
                    & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbNewLine _
                    & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 )   " & vbNewLine
        Else
            ' Other flags take only non-prepayment actPayVisa rows and subtract actPayVisa1 rows
            ' on the same full key.
            sSqlPrm &= "--2015.01.22  ( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                        & "              ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                        & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbNewLine _
                        & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbNewLine _
                        & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbNewLine _
                        & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' )  " & vbNewLine _
                        & "        - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                        & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                        & "              WHERE  PVD1.acmYear = V2.acmYear AND PVD1.acmNo =V2.acmNo And PVD1.acvNo=V2.acvNo" & vbNewLine _
                        & "                      And PVD1.acmNo1= V2.acmNo1  And PVD1.acvNo1= V2.acvNo1  And PVD1.acmNo2= V2.acmNo2 And PVD1.acvNo2= V2.acvNo2 )  " & vbNewLine
        End If
        ' acvAdjustMoney restarts at 0 and acmNoPrv becomes the new acmNo. In the filter
        ' V2.acvMoney has no ISNULL, so a row whose own acvMoney is null yields null and is not
        ' copied.
        sSqlPrm &= "  As acvMoney " & vbNewLine _
                & ", acvMemo, acvFinalKind, acvFinalDate, 0 As acvAdjustMoney , " & CStr(intActMainAcmNo) & " as acmNoPrv " & vbNewLine _
                & " From actVisa2 V2 " & vbNewLine _
                & " Where  V2.acmYear = " & CStr(nextYear - 1) & vbNewLine _
                & "   And  V2.acmNo in ( " & StrWhereWordNum & " ) " & vbNewLine _
                & "   And  V2.acvMoney - "
        If parChkOffSetFlag = "0" Then
            sSqlPrm &= "--2015.01.22 ( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                    & "             ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                    & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbNewLine _
                    & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbNewLine _
                    & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbNewLine _
                    & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 )   " & vbNewLine
        Else
            sSqlPrm &= "--2015.01.22 ( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                   & "             ( Select IsNull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                   & " From actPayVisa PVD Where PVD.acmYear= V2.acmYear " & vbNewLine _
                   & " And PVD.acmNo= V2.acmNo  And PVD.acmNo1= V2.acmNo1 " & vbNewLine _
                   & " And PVD.acmNo2= V2.acmNo2  And PVD.acvNo= V2.acvNo  " & vbNewLine _
                   & " And PVD.acvNo1=  V2.acvNo1 And PVD.acvNo2=V2.acvNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' )  " & vbNewLine _
                   & "        - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                   & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                   & "              WHERE  PVD1.acmYear = V2.acmYear AND PVD1.acmNo =V2.acmNo And PVD1.acvNo=V2.acvNo" & vbNewLine _
                   & "                      And PVD1.acmNo1= V2.acmNo1  And PVD1.acvNo1= V2.acvNo1  And PVD1.acmNo2= V2.acmNo2 And PVD1.acvNo2= V2.acvNo2 )  " & vbNewLine
        End If
        sSqlPrm &= " > 0 "
        ' Ends the actVisa2 copy before the actMain2 copy in the same string.
        sSqlPrm &= " ;" & vbNewLine & vbNewLine

        ' The stored acmMoney subtracts the actPayVisa rows of the same acmNo2, chosen by
        ' parChkOffSetFlag in the same way as the > 0 filter below. Under flag "0" prepayment rows
        ' are still left out; the other path also subtracts actPayVisa1.
        sSqlPrm &= " Insert Into actMain2 (  " & vbNewLine _
                & "  acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay, acmMarkDate, acmTeaCode " & vbNewLine _
                & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbNewLine _
                & ", acmMoney, acmMemo, acmCreateDTime " & vbNewLine _
                & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbNewLine _
                & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbNewLine _
                & " , acmProdCaseSDate, acmProdCaseEDate " & vbNewLine _
                & " ) " & vbNewLine & " Select " & vbNewLine _
                & "  " & CStr(nextYear) & " as acmYear, " & CStr(intActMainAcmNo) & "  acmNo, acmNo1, acmNo2, 1 as acmMonth, 1 as  acmDay, acmMarkDate, acmTeaCode " & vbNewLine _
                & ", acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo" & vbNewLine _
                & ", acmMoney - " & vbNewLine
        If parChkOffSetFlag = "0" Then
            sSqlPrm &= "              ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbNewLine _
                    & " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' ) " & vbNewLine
        Else
            sSqlPrm &= "              ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbNewLine _
                    & " From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' ) " & vbNewLine _
                    & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & "                                     WHERE PVD1.acmYear = M2.acmYear " & vbNewLine _
                    & "                             AND PVD1.acmNo = M2.acmNo " & vbNewLine _
                    & "                             AND PVD1.acmNo1 =M2.acmNo1 " & vbNewLine _
                    & "                             AND PVD1.acmNo2 = M2.acmNo2 )  " & vbNewLine
        End If
        ' actMain2 keeps the product case columns and passing data of the source row; unlike the
        ' visa tables it gets no acmNoPrv.
        sSqlPrm &= " as acmMoney" & vbNewLine _
                & ", acmMemo, acmCreateDTime " & vbNewLine _
                & ", acmCreateUser, acmModifyDTime, acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime " & vbNewLine _
                & ", acmPassUser, acmProdCaseNum, acmProdCaseName, acmProdCaseDate, acmProdCaseVDate " & vbNewLine _
                & " , acmProdCaseSDate, acmProdCaseEDate " & vbNewLine _
                & " From actMain2 M2 " & vbNewLine _
                & " Where  M2.acmYear = " & CStr(nextYear - 1) _
                & "   And  M2.acmNo in ( " & StrWhereWordNum & " ) " & vbNewLine _
                & "   And  M2.acmMoney - "
        ' The first line of each branch is a SQL comment closed by vbNewLine, and the live From
        ' clause follows on the next line.
        If parChkOffSetFlag = "0" Then
            sSqlPrm &= "    ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbNewLine _
                    & "--2015.01.28 新增判斷IsNull(PVD.acvPrePayFlag, '0')='0'               From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 ) " & vbNewLine _
                    & "               From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2 And IsNull(PVD.acvPrePayFlag, '0')='0' ) "
        Else
            sSqlPrm &= "    ( Select Isnull(Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)),0) as acvMoney " & vbNewLine _
                    & "--2015.01.28 新增判斷IsNull(PVD.acvPrePayFlag, '0')='0'                From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2  ) " & vbNewLine _
                    & "               From actPayVisa PVD Where PVD.acmYear= M2.acmYear And PVD.acmNo=M2.acmNo And PVD.acmNo1=M2.acmNo1 And PVD.acmNo2=M2.acmNo2  And IsNull(PVD.acvPrePayFlag, '0')='0' ) " & vbNewLine _
                    & "          - (SELECT IsNull(SUM(IsNull(PVD1.acvMoney, 0) + IsNull(PVD1.acvAdjustMoney, 0)), 0) " & vbNewLine _
                    & "                      FROM  actPayVisa1 PVD1 " & vbNewLine _
                    & "                                     WHERE PVD1.acmYear = M2.acmYear " & vbNewLine _
                    & "                             AND PVD1.acmNo = M2.acmNo " & vbNewLine _
                    & "                             AND PVD1.acmNo1 =M2.acmNo1 " & vbNewLine _
                    & "                             AND PVD1.acmNo2 = M2.acmNo2 )  " & vbNewLine
        End If
        sSqlPrm &= " >0 "
        ' sSqlPrm adds the actVisa2 and actMain2 copies to the batch.
        sSql2 &= sSqlPrm & ";" & vbNewLine

        ' Only flags other than "0" carry prepayments forward. Those flags left prepayments inside
        ' the visa amounts, so the unconsumed part of each prepayment row moves into the new year
        ' as a payment row. In the visa example, if the 50 belongs to the 200 prepayment, that row
        ' arrives with 150, the difference between the 650 and 500 stored under the two flags.
        If parChkOffSetFlag <> "0" Then
            Dim sSqlPrmPay As String
            sSqlPrmPay = ""
            ' Prepayment rows are taken only when acvPrePayFlag is exactly '1', so a null flag is
            ' not carried. Each keeps its acpPayYear and acpPayNo, gets the new acmNo as acmNoPrv,
            ' and stores its amount less the actPayVisa1 rows on the full pay and visa key. Rows
            ' with nothing left are dropped.
            sSqlPrmPay &= "  Insert Into actPayVisa ( " & vbNewLine _
                    & "   acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbNewLine _
                    & " , acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbNewLine _
                    & " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbNewLine _
                    & " , acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbNewLine _
                    & " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbNewLine _
                    & " , acvExchNo, acvPassMoney, acvPassAdjustMoney, inspect   " & vbNewLine _
                    & " ) " & vbNewLine _
                    & " Select    " & vbNewLine _
                    & "   " & CStr(nextYear) & " As acmYear, " & CStr(intActMainAcmNo) & " as acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2 " & vbNewLine _
                    & " , acvNo2, acvSubNo,  " & CStr(intActMainAcmNo) & " as  acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode " & vbNewLine _
                    & " , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney " & vbNewLine _
                    & " , acvMoney - " & vbNewLine _
                    & "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                    & " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbNewLine _
                    & " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbNewLine _
                    & " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbNewLine _
                    & " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbNewLine _
                    & " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) as acvMoney  " & vbNewLine _
                    & " , acvDateMemo, acvMemo, acvFinalKind, acvFinalDate " & vbNewLine _
                    & " , acvAdjustMoney, acvTranID, acvTranBNo, acvTranDTime, acvTranUser " & vbNewLine _
                    & " , acvExchNo, acvPassMoney, 0  As acvPassAdjustMoney, inspect   " & vbNewLine _
                    & " From actPayVisa PV " & vbNewLine _
                    & " Where  PV.acmYear = " & CStr(nextYear - 1) & vbNewLine _
                    & "   And  PV.acvPrePayFlag ='1' " & vbNewLine _
                    & "   And  PV.acmNo in ( " & StrWhereWordNum & " ) " & vbNewLine _
                    & "   And  PV.acvMoney - " & vbNewLine _
                    & "          ( Select IsNull(Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)),0) as acvMoney  " & vbNewLine _
                    & " From actPayVisa1 PVD1 Where PVD1.acmYear= PV.acmYear " & vbNewLine _
                    & " And PVD1.acmNo= PV.acmNo  And PVD1.acmNo1= PV.acmNo1 " & vbNewLine _
                    & " And PVD1.acmNo2= PV.acmNo2  And PVD1.acvNo= PV.acvNo  " & vbNewLine _
                    & " And PVD1.acvNo1=  PV.acvNo1 And PVD1.acvNo2=PV.acvNo2 " & vbNewLine _
                    & " And PVD1.acpPayYear=PV.acpPayYear And PVD1.acpPayNo=PV.acpPayNo And PVD1.acvSubNo=PV.acvSubNo ) >0" & vbNewLine
            sSqlPrmPay &= " ;" & vbNewLine & vbNewLine

            ' Copies the pay headers of the source documents with month and day set to 1. For
            ' acpMoney 800 with 100 in actPayVisa1 and 300 of non-prepayment actPayVisa on that
            ' pay, 400 is copied. A pay with nothing left is dropped, and IsNull around each
            ' subquery gives 0 when no payment rows exist.
            sSqlPrmPay &= " Insert Into actPay (  " & vbNewLine _
                        & "   acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay " & vbNewLine _
                        & " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbNewLine _
                        & " , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo, acpDtlMoney " & vbNewLine _
                        & " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbNewLine _
                        & " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbNewLine _
                        & " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbNewLine _
                        & " ) " & vbNewLine _
                        & " Select " & vbNewLine _
                        & "   " & CStr(nextYear) & " as acmYear, " & CStr(intActMainAcmNo) & "  acmNo, acpPayYear, acpPayNo, 1 As acpPayMonth, 1 As acpPayDay " & vbNewLine _
                        & " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbNewLine _
                        & " , acpMarkUnitSubNo, acpMarkUserNo " & vbNewLine _
                        & " , acpMoney " & vbNewLine _
                        & "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                        & " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbNewLine _
                        & " And PVD1.acmNo= P.acmNo  And PVD1.acmNo1= P.acmNo1 " & vbNewLine _
                        & " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ) ,0) " & vbNewLine _
                        & "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                        & " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbNewLine _
                        & " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbNewLine _
                        & " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And  IsNull(PVD.acvPrePayFlag,'0')='0' ),0) As acpMoney " & vbNewLine _
                        & " , acpMemo, acpDtlMoney " & vbNewLine _
                        & " , acpPayCnt, acpProdVisaKind, acpGroupNo, acpCreateDTime, acpCreateUser " & vbNewLine _
                        & " , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney " & vbNewLine _
                        & " , acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpBasePrice, acmno1 " & vbNewLine _
                        & " From actPay P " & vbNewLine _
                        & " Where  P.acmYear = " & CStr(nextYear - 1) _
                        & "   And  P.acmNo in ( " & StrWhereWordNum & " ) " & vbNewLine _
                        & "   And  (acpMoney " & vbNewLine _
                        & "  - IsNull(( Select Sum(IsNull(PVD1.acvMoney,0) + IsNull(PVD1.acvAdjustMoney,0)) as acvMoney  " & vbNewLine _
                        & " From actPayVisa1 PVD1 Where PVD1.acmYear= P.acmYear " & vbNewLine _
                        & " And PVD1.acmNo= P.acmNo And PVD1.acmNo1= P.acmNo1 " & vbNewLine _
                        & " And PVD1.acpPayYear=P.acpPayYear And PVD1.acpPayNo=P.acpPayNo ),0) " & vbNewLine _
                        & "  - IsNull(( Select Sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0))  " & vbNewLine _
                        & " From actPayVisa PVD Where PVD.acmYear= P.acmYear " & vbNewLine _
                        & " And PVD.acmNo= P.acmNo  And PVD.acmNo1= P.acmNo1 " & vbNewLine _
                        & " And PVD.acpPayNo=P.acpPayNo And PVD.acpPayYear=P.acpPayYear And IsNull(PVD.acvPrePayFlag,'0')='0' ),0) ) >0  " & vbNewLine
            sSql2 &= sSqlPrmPay
            Dim sSqlUpdActMain As String
            ' Resets the new header amount to the sum of the copied actVisa acvMoney values,
            ' replacing the amount computed in the actMain insert; lines of 380 and 650 give 1030.
            ' It has to run after the actVisa insert in the batch, and an acmNo with no copied
            ' lines gets 0.
            sSqlUpdActMain = " Update actMain set acmMoney = (select  ISNULL (sum(acvMoney),0)  from actVisa where acmYear= " & nextYear & " and acmNo=" & intActMainAcmNo _
                        & ")" & vbNewLine _
                        & "where acmYear=" & nextYear & " and acmNo= " & intActMainAcmNo & ""
            sSqlUpdActMain &= " ;" & vbNewLine & vbNewLine
            sSql2 &= sSqlUpdActMain
        End If

        ' BeginTransaction needs an open connection, so it is opened here if the earlier helper
        ' calls left it closed.
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Dim OwnTrans As SqlTransaction = Nothing
        ' A transaction is created only when the method owns the connection and the caller
        ' supplied none. Storing it in parSqlTrans makes the batch, the budget query and each
        ' budget insert run inside it. A caller that passes its own connection without a
        ' transaction gets no transaction from this method.
        If CloseFlag AndAlso parSqlTrans Is Nothing Then
            OwnTrans = Conn.BeginTransaction()
            parSqlTrans = OwnTrans
        End If

        Try

            ' The whole batch runs in this one call, in the order the statements were appended;
            ' its return value is not read.
            ToolsFun.MsDbFun.GetDbVal(sSql2, , Conn, parSqlTrans)

            '將結轉款寫入預算庫
            Dim sSelect, sSqlBgt As String
            ' Reads the new-year visa lines back, joined with actVisa1/actMain1 and
            ' actVisa2/actMain2, giving one row per line, sub-line or sub-sub-line. Each budget
            ' column takes the most specific level available, and unit, teacher and user columns
            ' come from actMain1 when present, else from actMain. bgtNo is selected as null and
            ' replaced by a fresh number per insert.
            sSelect = " SELECT   " & vbNewLine & CStr(nextYear) & ", Null As bgtNo, IsNull(M1.acmTeaCode, M.acmTeaCode) as bgtTeaCode" _
                       & ", IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) as bgtMarkUnitNo, Null as bgtMarkUnitSubNo " & vbNewLine _
                       & ", IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) as bgtMarkUserNo, " _
                       & " IsNull(M1.acmBgtUnitNo, M.acmBgtUnitNo) As bgtDepCode, " _
                       & " Null As bgtDptwCode, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as bgtWorkUnitNo " & vbNewLine _
                       & ", Null As bgtWorkUnitSubNo  "
            ' This outlay year decides in the loop whether a budget row is written; it comes from
            ' actVisa2, else actVisa1, else actVisa.
            sSelect &= " , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear "
            sSelect &= "  , IsNull(IsNull( V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As bgtPlanCode, " _
                              & "IsNull(IsNull( V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As bgtOutlayCode " & vbNewLine _
                              & " , IsNull(IsNull( V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As bgtBgtSourceCode" _
                              & ", IsNull(IsNull( V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As bgtAccKind " & vbNewLine _
                              & " , IsNull(IsNull( V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As bgtBizCode " _
                              & ", '3' As bgtKind " _
                              & ", '2' As bgtIndepFlag " & vbNewLine _
                              & " , Null As bgtValKind, " _
                              & " IsNull(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) As bgtMoney "
            ' bgtDate and PassDTime are built as text from nextYear + 1911; nextYear 113 gives
            ' '2024/01/01'. PassDTime is later parsed with CDate and formatted again.
            sSelect &= " , Null As bgtFreezeMoney, " _
                & " '" & nextYear + 1911 & "/01/01' As bgtDate " & vbNewLine _
                & " , '【保留結轉簽證數】' As bgtMemo " & vbNewLine _
                & " , '1' As PassFlag, '" & nextYear + 1911 & "/01/01' As PassDTime, IsNull( M1.acmPassUser, M.acmPassUser) As PassUser, Null As bgsNo " & vbNewLine _
                & " , getdate() As CreateDTime, " _
                & " '系統結轉保留' as CreateUser, Null As ModifyDTime, " _
                & "Null As  ModifyUser " & vbNewLine _
                & " , " & CStr(intActMainAcmNo) & " As AcmNo" _
                & " , " & nextYear & " As AcmYear" _
                & " , IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) As BgtKindSet" & vbNewLine _
                & " FROM ( actVisa V Join ActMain M on M.acmYear =V.acmYear And M.acmNo=V.acmNo)  " & vbNewLine _
                & " LEFT OUTER JOIN " & vbNewLine _
                & "               (actVisa1 V1 Join actMain1 M1 On M1.acmYear =V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) " & vbNewLine _
                & " ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo  And V1.acvNo=V.acvNo  " & vbNewLine _
                & " LEFT OUTER JOIN " & vbNewLine _
                & " (actVisa2 V2 Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbNewLine _
                & " ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbNewLine _
                & " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) " & vbNewLine _
                & " And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acvNo1=IsNull(V1.acvNo1, 0) " & vbNewLine _
                & " Where  V.acmYear = " & nextYear & " And V.acmNo=" & intActMainAcmNo

            ' The read uses the same connection and transaction as the batch, so it sees the rows
            ' just inserted before any commit.
            Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(sSelect, , Conn, parSqlTrans)
            ' Each budget row is inserted with parameters, so the text values read back need no
            ' quoting.
            sSqlBgt = " Insert Into bgtBudget ( " & vbNewLine _
                    & " bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUnitSubNo " & vbNewLine _
                    & " , bgtMarkUserNo, bgtDepCode, bgtDptwCode, bgtWorkUnitNo " & vbNewLine _
                    & " , bgtWorkUnitSubNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode " & vbNewLine _
                    & " , bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag " & vbNewLine _
                    & " , bgtValKind, bgtMoney, bgtFreezeMoney, bgtDate, bgtMemo " & vbNewLine _
                    & " , PassFlag, PassDTime, PassUser, bgsNo " & vbNewLine _
                    & " , CreateDTime, CreateUser, ModifyDTime, ModifyUser " & vbNewLine _
                    & " ,  acmNo, acmYear, bgtKindSet " & vbNewLine _
                    & " ) " _
                    & " Values ( " _
                    & " @bgtYear, @bgtNo, @bgtTeaCode, @bgtMarkUnitNo, @bgtMarkUnitSubNo " & vbNewLine _
                    & " , @bgtMarkUserNo, @bgtDepCode, @bgtDptwCode, @bgtWorkUnitNo " & vbNewLine _
                    & " , @bgtWorkUnitSubNo, @bgtOutlayYear, @bgtPlanCode, @bgtOutlayCode " & vbNewLine _
                    & " , @bgtBgtSourceCode, @bgtAccKind, @bgtBizCode, @bgtKind, @bgtIndepFlag " & vbNewLine _
                    & " , @bgtValKind, @bgtMoney, @bgtFreezeMoney, @bgtDate, @bgtMemo " & vbNewLine _
                    & " , @PassFlag, @PassDTime, @PassUser, @bgsNo " & vbNewLine _
                    & " , @CreateDTime, @CreateUser, @ModifyDTime, @ModifyUser " & vbNewLine _
                    & " , @acmNo, @acmYear, @bgtKindSet " & vbNewLine _
                    & " ) "
            ' Rows are inserted one at a time because each needs its own bgtNo.
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Only lines whose outlay year is set and below nextYear produce a budget row.
                ' With nextYear 113, 112 is written, while 113 or a null year (Val of "" is 0) is
                ' skipped.
                If (Val(dt.Rows(i).Item("acvOutlayYear") & "") <> 0) AndAlso (Val(dt.Rows(i).Item("acvOutlayYear") & "") < nextYear) Then '以轉本年度數小於本年者產生
                    ' The number is fetched inside the loop on the same connection and
                    ' transaction, after the previous row's insert, so each row gets its own
                    ' bgtNo.
                    Dim intBgtBudgetNo As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", nextYear, "bgtNo", 1, , Conn, parSqlTrans)
                    Dim row As DataRow = dt.Rows(i)
                    ' Using disposes each command after its single ExecuteNonQuery; every row gets
                    ' a new command with fresh parameters.
                    Using cmd As New SqlCommand(sSqlBgt, Conn, parSqlTrans)
                        cmd.Parameters.AddWithValue("@bgtYear", nextYear)
                        cmd.Parameters.AddWithValue("@bgtNo", intBgtBudgetNo)
                        ' DbParamValue turns an empty value into DBNull; True sends the value as
                        ' text, and False keeps the column's own type for AddWithValue.
                        cmd.Parameters.AddWithValue("@bgtTeaCode", DbParamValue(row.Item("bgtTeaCode"), False))
                        cmd.Parameters.AddWithValue("@bgtMarkUnitNo", DbParamValue(row.Item("bgtMarkUnitNo"), True))
                        cmd.Parameters.AddWithValue("@bgtMarkUnitSubNo", DbParamValue(row.Item("bgtMarkUnitSubNo"), False))
                        cmd.Parameters.AddWithValue("@bgtMarkUserNo", DbParamValue(row.Item("bgtMarkUserNo"), True))
                        cmd.Parameters.AddWithValue("@bgtDepCode", DbParamValue(row.Item("bgtDepCode"), True))
                        cmd.Parameters.AddWithValue("@bgtDptwCode", DbParamValue(row.Item("bgtDptwCode"), True))
                        cmd.Parameters.AddWithValue("@bgtWorkUnitNo", DbParamValue(row.Item("bgtWorkUnitNo"), False))
                        cmd.Parameters.AddWithValue("@bgtWorkUnitSubNo", DbParamValue(row.Item("bgtWorkUnitSubNo"), False))
                        cmd.Parameters.AddWithValue("@bgtOutlayYear", DbParamValue(row.Item("acvOutlayYear"), False))
                        cmd.Parameters.AddWithValue("@bgtPlanCode", DbParamValue(row.Item("bgtPlanCode"), True))
                        cmd.Parameters.AddWithValue("@bgtOutlayCode", DbParamValue(row.Item("bgtOutlayCode"), True))
                        cmd.Parameters.AddWithValue("@bgtBgtSourceCode", DbParamValue(row.Item("bgtBgtSourceCode"), False))
                        cmd.Parameters.AddWithValue("@bgtAccKind", DbParamValue(row.Item("bgtAccKind"), False))
                        cmd.Parameters.AddWithValue("@bgtBizCode", DbParamValue(row.Item("bgtBizCode"), False))
                        cmd.Parameters.AddWithValue("@bgtKind", DbParamValue(row.Item("bgtKind"), False))
                        cmd.Parameters.AddWithValue("@bgtIndepFlag", DbParamValue(row.Item("bgtIndepFlag"), False))
                        cmd.Parameters.AddWithValue("@bgtValKind", DbParamValue(row.Item("bgtValKind"), False))
                        cmd.Parameters.AddWithValue("@bgtMoney", DbParamValue(row.Item("bgtMoney"), False))
                        cmd.Parameters.AddWithValue("@bgtFreezeMoney", DbParamValue(row.Item("bgtFreezeMoney"), False))
                        cmd.Parameters.AddWithValue("@bgtDate", DbParamValue(row.Item("bgtDate"), True))
                        cmd.Parameters.AddWithValue("@bgtMemo", DbParamValue(row.Item("bgtMemo"), True))
                        cmd.Parameters.AddWithValue("@PassFlag", DbParamValue(row.Item("PassFlag"), True))
                        ' Date columns are sent as "yyyy/MM/dd HH:mm:ss" text after CDate, or as
                        ' DBNull when empty.
                        If (row.Item("PassDTime") & "" = "") Then
                            cmd.Parameters.AddWithValue("@PassDTime", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@PassDTime", Format(CDate(row.Item("PassDTime")), "yyyy/MM/dd HH:mm:ss"))
                        End If
                        cmd.Parameters.AddWithValue("@PassUser", DbParamValue(row.Item("PassUser"), True))
                        cmd.Parameters.AddWithValue("@bgsNo", DbParamValue(row.Item("bgsNo"), False))
                        If (row.Item("CreateDTime") & "" = "") Then
                            cmd.Parameters.AddWithValue("@CreateDTime", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@CreateDTime", Format(CDate(row.Item("CreateDTime")), "yyyy/MM/dd HH:mm:ss"))
                        End If
                        cmd.Parameters.AddWithValue("@CreateUser", DbParamValue(row.Item("CreateUser"), True))
                        If (row.Item("ModifyDTime") & "" = "") Then
                            cmd.Parameters.AddWithValue("@ModifyDTime", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@ModifyDTime", Format(CDate(row.Item("ModifyDTime")), "yyyy/MM/dd HH:mm:ss"))
                        End If
                        cmd.Parameters.AddWithValue("@ModifyUser", DbParamValue(row.Item("ModifyUser"), True))
                        ' acmNo and acmYear come from literals in the query, so they are never
                        ' null and are passed unchanged.
                        cmd.Parameters.AddWithValue("@acmNo", row.Item("acmNo"))
                        cmd.Parameters.AddWithValue("@acmYear", row.Item("acmYear"))
                        cmd.Parameters.AddWithValue("@bgtKindSet", DbParamValue(row.Item("bgtKindSet"), True))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
            ' Only a transaction this method started is committed here; a caller's transaction is
            ' left for the caller to commit or roll back.
            If OwnTrans IsNot Nothing Then OwnTrans.Commit()

        Catch ex As Exception
            ' A SqlTransaction's Connection becomes Nothing once it has been committed or rolled
            ' back. This check avoids calling Rollback on a finished transaction, which would
            ' throw in place of the original error.
            If OwnTrans IsNot Nothing AndAlso OwnTrans.Connection IsNot Nothing Then OwnTrans.Rollback()
            ' An owned connection is closed before the exception leaves the method.
            If CloseFlag Then ToolsFun.MsDbFun.CloseConn(Conn)
            Throw ex
        End Try

        ' The success path closes an owned connection.
        If CloseFlag Then ToolsFun.MsDbFun.CloseConn(Conn)

        ' Returns the new acmNo whenever the batch ran, even if every filter left no row to copy.
        Return intActMainAcmNo
    End Function

    ''' <summary>
    ''' Converts a DataRow cell into a parameter value. value &amp; "" is empty for Nothing, DBNull
    ''' or an empty string, and those become DBNull. With asText True a non-empty value is sent as
    ''' its string form, so 380 becomes "380"; with False the object is returned unchanged, so 380
    ''' stays numeric.
    ''' </summary>
    Private Shared Function DbParamValue(value As Object, asText As Boolean) As Object
        If value & "" = "" Then Return DBNull.Value
        If asText Then Return value & ""
        Return value
    End Function
End Class
