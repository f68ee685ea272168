' Builds and runs parameterized SQL Server queries for two petty-cash reports. GetCash01PayDT
' turns its filters into a WHERE fragment and matching parameters. GetCash01PaySql wraps the
' expense detail query from GetCashDtlSql, and for kind "0" in phase "0" it UNION ALLs the deposit
' rows from GetCashInSql and a prior-balance row from GetPreviousDataSql, then joins plan and
' outlay names and sorts by date. GetCash02PayDT fills four parameters for the single-list query
' from GetCash02PaySql, which a caller may re-sort through BuildOrderByList. The builders return
' text naming @ parameters, and the public functions add those parameters before GetDBTable runs
' the command.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports ToolsFun.ToolsString
Imports MyDBTools.DBSQLTool

''' <summary>
''' Holds only Shared functions and no fields, so nothing is kept between calls and each public call
''' builds its own SqlCommand.
''' </summary>
Public Class ReportCashPay

#Region "『零用金支用清單』相關函式"

#Region "零用金支用清單(會計出納組)-針對支出"

    ''' <summary>
    ''' 零用金支用清單(會計出納組)-針對支出 - Sql語法
    ''' </summary>
    ''' <param name="strWhereTxt">出現條件-經費單位及執行單位專用，因需過濾至SQL中</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出 - Sql語法</returns>
    ''' <remarks></remarks>
    Private Shared Function GetCash01PaySql(ByVal cskKind As String, _
                                            ByVal csmSDate1 As String, _
                                            ByVal csmSDate2 As String, _
                                            ByVal cnPhase As String, _
                                            ByVal strWhereTxt As String) As String
        '  資料來源：Cash01：零用金支用清單(會計出納組)-針對支出
        '     1.取得『零用金支用清單』-明細資料
        '     2.取得『零用金支用清單』-撥入資料
        '     3.取得『零用金支用清單』-上期結存資料
        '     4.結合條件放資料
        '  日期區間，取得撥補結存金額後運算最後餘額
        '   運算式：零用金總額(含撥入金額) + 本日撥還 - 本日零用金支出使用金額 = 本日零用金餘額。 
        Dim strSql As String
        '取得所需SQL語法
        strSql = "SELECT D2.* " & vbCrLf & _
                 "       ,P.plnPlanName " & vbCrLf & _
                 "       ,OC.oulOutlayName " & vbCrLf & _
                 "       ,0 AS MyNo " & vbCrLf & _
                 "       ,(CASE D2.DataKind WHEN '1' THEN '上期結存' WHEN '2' THEN '撥還' WHEN '3' THEN '支出' WHEN '4' THEN '預借' WHEN '5' THEN '歸還' ELSE '' END) AS DataKindName " & vbCrLf & _
                 "       ,(SELECT TOP 1 sysOrgName FROM basBaseData) AS sysOrgName " & vbCrLf & _
                 "FROM " & vbCrLf & _
                 "( " & vbCrLf

        '1.取得『零用金支用清單』-明細資料
        strSql = strSql & _
                 "--#region 明細 " & vbCrLf & _
                 GetCashDtlSql(csmSDate1, csmSDate2, cnPhase, strWhereTxt) & vbCrLf & _
                 "--#endregion 明細 " & vbCrLf

        ' The deposit and prior-balance parts test fixed cashOrderNo phases instead of @cnPhase,
        ' so they are added only for kind "0" in phase "0". Any other kind or phase returns
        ' expense rows alone. The caller's strWhereTxt filters never reach these two parts.
        If cskKind = "0" AndAlso cnPhase = "0" Then
            '2.取得『零用金支用清單』-撥入資料
            strSql = strSql & _
                     "UNION ALL " & vbCrLf & _
                     "--#region 撥入 " & vbCrLf & _
                     GetCashInSql(csmSDate1, csmSDate2) & vbCrLf & _
                     "--#endregion 撥入 " & vbCrLf

            '3.取得『零用金支用清單』-上期結存資料
            Dim dtmTest As New DateTime
            ' When parsing fails, dtmTest stays DateTime.MinValue, which falls on 1 January. An empty or
            ' unreadable start date therefore skips the prior-balance row. GetPreviousDataSql uses
            ' @csmSDate1 without checking it, so that row must only be added after a date has
            ' parsed.
            DateTime.TryParse(csmSDate1, dtmTest)
            ' A start on 1 January gets no prior-balance row. Every subquery is limited to a single
            ' year, so nothing of that year lies before it.
            If dtmTest.DayOfYear > 1 Then
                ' Example: "2016-03-01" parses, under the current culture, to day 61 and gets the
                ' row. The SQL dates it 2016-02-29. "2016-01-01" is day 1 and gets no row.
                strSql = strSql & _
                         "UNION ALL " & vbCrLf & _
                         "--#region 上期結存 " & vbCrLf & _
                         GetPreviousDataSql(csmSDate1, csmSDate2, cnPhase) & vbCrLf & _
                         "--#endregion 上期結存 " & vbCrLf
            End If
        End If
        '4.結合條件放資料
        strSql = strSql & _
                 ") D2 " & vbCrLf & _
                 "LEFT JOIN codPlanCode P ON P.codCodeVer=D2.acvOutlayYear AND P.plnPlanCode=D2.acvPlanCode " & vbCrLf & _
                 "LEFT JOIN codOutlayCode OC ON OC.codCodeVer=D2.acvOutlayYear AND OC.oulOutlayCode=D2.acvOutlayCode " & vbCrLf & _
                 "WHERE 1 = 1 " & vbCrLf & _
                 "--ORDER BY csmSDate,DataKind, csmPayDate, acmWordNum   2016/07/06 修改原本的排序方式" & vbCrLf & _
                 "ORDER BY csmSDate,DataKind,BatchNo,acvPlanCode,acvOutlayCode,csmPayDate, acmWordNum  --2016/07/06 for排序  日期>批號>科目"

        ' The sort is on csmSDate first, so the prior-balance row, dated the day before the start,
        ' leads. DataKind comes next, so on any one day deposits ('2') precede expenses ('3').
        ' Deposit and prior rows have acvOutlayYear 0 and empty codes, so their LEFT JOINed plan
        ' and outlay names are NULL unless the code tables hold such keys. DataKindName turns '1'
        ' to '5' into display text and gives '' for anything else.
        Return strSql
    End Function

    ''' <summary>
    ''' 取得零用金支用清單(會計出納組)-針對支出
    ''' </summary>
    ''' <param name="csmYear">年度</param>
    ''' <param name="cskKind">帳別</param>
    ''' <param name="csCode">總務主管代號</param>
    ''' <param name="csmSDate1">查詢區間日期-起</param>
    ''' <param name="csmSDate2">查詢區間日期-訖</param>
    ''' <param name="acvBgtDepCode">經費機關別</param>
    ''' <param name="acmWorkUnitNo">執行單位</param>
    ''' <param name="acvPlanCode">計劃類別</param>
    ''' <param name="acvOutlayCode">分支計畫</param>
    ''' <param name="csmPayName">支付對象</param>
    ''' <param name="acmWorkUserNo">員工代號</param>
    ''' <param name="csmPayMemo">摘要</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash01PayDT(ByVal csmYear As Integer, _
                                          ByVal cskKind As String, ByVal csCode As String, _
                                          ByVal csmSDate1 As String, ByVal csmSDate2 As String, ByVal cnPhase As String, _
                                          ByVal acvBgtDepCode As String, _
                                          ByVal acmWorkUnitNo As String, _
                                          ByVal acvPlanCode As String, _
                                          ByVal acvOutlayCode As String, _
                                          ByVal csmPayName As String, _
                                          ByVal acmWorkUserNo As String, _
                                          ByVal csmPayMemo As String, _
                                          ByVal ReturnFlag As String, _
                                          Optional ByVal parAcmWordNum As String = Nothing) As DataTable
        ' Each filter is added only when its argument is non-empty. The fragment is appended after
        ' "WHERE 1=1" inside the detail subquery, so its column names refer to the D1 columns
        ' there and it narrows expense rows only.
        Dim strWhereTxt As String = ""
        ' D1.[經費單位] is the visa's budget department, falling back to actVisa's. D1.[執行單位] prefers
        ' actMain1's work unit over actMain's. Both are matched exactly.
        If Not String.IsNullOrEmpty(acvBgtDepCode) Then strWhereTxt &= " AND D1.[經費單位]=@acvBgtDepCode "
        If Not String.IsNullOrEmpty(acmWorkUnitNo) Then strWhereTxt &= " AND D1.[執行單位]=@acmWorkUnitNo "
        ' Plan and outlay codes match by prefix, so "12" matches "12" and "1203". The value is
        ' bound as a parameter, but a % or _ inside it still acts as a LIKE wildcard.
        If Not String.IsNullOrEmpty(acvPlanCode) Then strWhereTxt &= " AND acvPlanCode LIKE @acvPlanCode + '%' "
        If Not String.IsNullOrEmpty(acvOutlayCode) Then strWhereTxt &= " AND acvOutlayCode LIKE @acvOutlayCode + '%' "
        ' Payee, employee number and memo match anywhere in the text, so "abc" matches "xabcx".
        If Not String.IsNullOrEmpty(csmPayName) Then strWhereTxt &= " AND csmPayName LIKE '%' + @csmPayName + '%' "
        If Not String.IsNullOrEmpty(acmWorkUserNo) Then strWhereTxt &= " AND acmWorkUserNo LIKE '%' + @acmWorkUserNo + '%' "
        If Not String.IsNullOrEmpty(csmPayMemo) Then strWhereTxt &= " AND csmPayMemo LIKE '%' + @csmPayMemo + '%' "
        ' Any non-empty ReturnFlag argument, even "0", adds the same test. The ReturnFlag column
        ' counts matching cashDtl1 rows whose csmReturnFlag is not '1', so only details with at
        ' least one such row remain.
        If Not String.IsNullOrEmpty(ReturnFlag) Then strWhereTxt &= " AND ReturnFlag>0 "

        '  2015.11.06 來自連結
        If Not String.IsNullOrEmpty(parAcmWordNum) Then
            ' The linked word number must equal the D1 acmWordNum exactly. That column is the top
            ' word number, else the source one, else the entry's own, whichever is first not NULL.
            strWhereTxt &= "  AND acmWordNum=@parAcmWordNum" & vbCrLf
        End If

        Dim tmpdt As New DataTable
        Dim cmd As New SqlClient.SqlCommand

        '   當輸入為''時給空字串 2017/05/09
        If csCode = "''" Then csCode = ""
        ' The SQL text is built before any parameter is added, using the same fragment tests that
        ' decide below which optional parameters exist.
        cmd.CommandText = GetCash01PaySql(cskKind, csmSDate1, csmSDate2, cnPhase, strWhereTxt)
        ' csmYear is bound as an Integer and matched against csmYear, cinYear and crpYear. The
        ' prior-balance row also returns it unchanged as its cYear.
        cmd.Parameters.AddWithValue("@csmYear", csmYear)
        cmd.Parameters.AddWithValue("@cskKind", cskKind)
        ' Every "csCode IN (@csCode)" test receives this as one value, so it matches a single code
        ' exactly. A list packed into one string is compared as a whole.
        cmd.Parameters.AddWithValue("@csCode", csCode)
        ' Both dates are added even when empty. Their clauses are then left out of the detail and
        ' deposit parts, and an empty start also skips the prior-balance part, which is the only
        ' part that names @csmSDate1 without a test.
        cmd.Parameters.AddWithValue("@csmSDate1", csmSDate1)
        cmd.Parameters.AddWithValue("@csmSDate2", csmSDate2)
        cmd.Parameters.AddWithValue("@cnPhase", cnPhase)
        ' Each optional parameter sits behind the same test as its clause above. Changing one test
        ' without the other leaves either an undeclared @name in the SQL or an unreferenced
        ' parameter.
        If Not String.IsNullOrEmpty(acvBgtDepCode) Then cmd.Parameters.AddWithValue("@acvBgtDepCode", acvBgtDepCode)
        If Not String.IsNullOrEmpty(acmWorkUnitNo) Then cmd.Parameters.AddWithValue("@acmWorkUnitNo", acmWorkUnitNo)
        If Not String.IsNullOrEmpty(acvPlanCode) Then cmd.Parameters.AddWithValue("@acvPlanCode", acvPlanCode)
        If Not String.IsNullOrEmpty(acvOutlayCode) Then cmd.Parameters.AddWithValue("@acvOutlayCode", acvOutlayCode)
        If Not String.IsNullOrEmpty(csmPayName) Then cmd.Parameters.AddWithValue("@csmPayName", csmPayName)
        If Not String.IsNullOrEmpty(acmWorkUserNo) Then cmd.Parameters.AddWithValue("@acmWorkUserNo", acmWorkUserNo)
        If Not String.IsNullOrEmpty(csmPayMemo) Then cmd.Parameters.AddWithValue("@csmPayMemo", csmPayMemo)
        If Not String.IsNullOrEmpty(parAcmWordNum) Then cmd.Parameters.AddWithValue("@parAcmWordNum", parAcmWordNum)
        ' GetDBTable from MyDBTools runs the command, and its table replaces the empty one created
        ' above.
        tmpdt = GetDBTable(cmd)
        Return tmpdt
    End Function

#Region "所需子查詢"
    ''' <summary>
    ''' 零用金支用清單(會計出納組)-針對支出所需的子查詢-明細資料-Sql語法
    ''' </summary>
    ''' <param name="csmSDate1">查詢條件-開始日期</param>
    ''' <param name="csmSDate2">查詢條件-結束日期</param>
    ''' <param name="cnPhase">期別</param>
    ''' <param name="strWhereTxt">查詢條件-文字描述</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出所需的子查詢-明細資料-Sql語法</returns>
    ''' <remarks>
    ''' 最後會選定使用之請購單資料(狀態代碼)
    ''' </remarks>
    Private Shared Function GetCashDtlSql(ByVal csmSDate1 As String, ByVal csmSDate2 As String, ByVal cnPhase As String, ByVal strWhereTxt As String) As String
        ' For cnPhase "1", "1" is appended to the table names, so cashMain1/cashDtl1 are read. Any
        ' other value, including empty, reads cashMain/cashDtl. The @cnPhase test on cashOrderNo
        ' applies in both cases.
        Dim strPhase = ""
        '依據條件，判斷資料是【正式檔】或【期末檔】
        If cnPhase = "1" Then strPhase = "1"

        '  資料來源：cashMain & cashDtl & actPayVisa & actPay & actMain & cashPayNameList
        '  條件放置資料 2014.01.21 Add：查詢條件修正，從檢查該筆零用金是否有跨付部分支出，改為：「確實有給付部分支出，不論有無跨付，皆顯示該零用金單，明細以實際支付部分為主」，其不顯示出明細者為「確實未付部分即計算其整筆的即是未付款」
        Dim sSQL As String = "SELECT YEAR(csmSDate)-1911 AS cYear,MONTH(csmSDate) AS cMonth,DAY(csmSDate) AS cDay " & vbCrLf & _
                   "       ,acvOutlayYear,acvPlanCode,acvOutlayCode    " & vbCrLf & _
                   "       ,csmPayName,csmPayMemo " & vbCrLf & _
                   "       ,ISNULL(csmAmount,acvMoney) AS acvMoney " & vbCrLf & _
                   "       ,0 AS cinMoney " & vbCrLf & _
                   "       ,'3' AS DataKind " & vbCrLf & _
                   "       ,csmSDate " & vbCrLf & _
                   "       , acmWordNum  -- 2014.06.03：Add " & vbCrLf & _
                   "       , csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                   "       , BatchNo  -- 2016.07.06：Add 領用批號" & vbCrLf & _
                   "FROM " & vbCrLf & _
                   "( " & vbCrLf & _
                   "	SELECT CD.csmYear,CD.csmNo,CD.acmYear,CD.acmNo,CD.acvNo " & vbCrLf & _
                   "		   ,CD.acmNo1,CD.acvNo1,CD.acmNo2,CD.acvNo2 " & vbCrLf & _
                   "		   ,CD.acpPayYear,CD.acpPayNo,CD.acvSubNo,CD.acpPayNo1,CD.acvSubNo1 " & vbCrLf & _
                   "		   ,CM.csmSDate,PV.acvOutlayYear,PV.acvPlanCode,PV.acvOutlayCode " & vbCrLf & _
                   "		   ,PV.acvMoney,CP.payCode		    " & vbCrLf & _
                   "		   ,ISNULL(CP.csmPayName,P.acpPayName) AS csmPayName " & vbCrLf & _
                   "		   ,ISNULL(CP.csmPayMemo,P.acpMemo) AS csmPayMemo " & vbCrLf & _
                   "		   ,ISNULL(CP.csmPayCnt,'1') AS csmPayCnt " & vbCrLf & _
                   "		   ,ISNULL(CP.csmAmount,PV.acvMoney) AS csmAmount " & vbCrLf & _
                   "          ,ISNULL(PV.acvBgtDepCode,(SELECT acvBgtDepCode FROM actVisa WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acvNo=PV.acvNo)) AS [經費單位] " & vbCrLf & _
                   "		   ,ISNULL(M1.acmWorkUnitNo,M.acmWorkUnitNo) AS [執行單位] " & vbCrLf & _
                   "		   ,M.acmWorkUserNo,O.csCode  " & vbCrLf & _
                   "          ,(SELECT COUNT(*) FROM cashDtl1 CD1 " & vbCrLf & _
                   "            WHERE CD1.acmYear = CD.acmYear And CD1.acmNo = CD.acmNo And CD1.acvNo = CD.acvNo " & vbCrLf & _
                   "		       AND CD1.acmNo1=CD.acmNo1 AND CD1.acvNo1=CD.acvNo1 " & vbCrLf & _
                   "		       AND CD1.acmNo2=CD.acmNo2 AND CD1.acvNo2=CD.acvNo2 " & vbCrLf & _
                   "		       AND CD1.acpPayYear=CD.acpPayYear AND CD1.acpPayNo=CD.acpPayNo " & vbCrLf & _
                   "		       AND ISNULL(CD1.acpPayNo1,0)=ISNULL(CD.acpPayNo1,0) AND ISNULL(CD1.csmReturnFlag,'0')<>'1') AS ReturnFlag " & vbCrLf & _
                   "          -- 2014.06.03：Add " & vbCrLf & _
                   "          , ISNULL(ISNULL(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) AS acmWordNum " & vbCrLf & _
                   "          , CM.csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                   "          , ISNULL(O.cnOrderBatchNo, csmBatchNo) AS BatchNo  -- 2017.07.06：Add 領用批號" & vbCrLf & _
                   "	FROM cashMain" & strPhase & " CM INNER JOIN cashDtl" & strPhase & " CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo " & vbCrLf & _
                   "	LEFT JOIN actPayVisa PV ON CD.acmYear=PV.acmYear AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo  " & vbCrLf & _
                   "	 AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                   "	 AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                   "	 AND CD.acpPayYear=PV.acpPayYear AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                   "	INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                   "	LEFT JOIN (actMain M LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear AND M.acmNo=M1.acmNo) " & vbCrLf & _
                   "	  ON PV.acmYear=ISNULL(M1.acmYear,M.acmYear) AND ISNULL(PV.acmNoPrv,PV.acmNo)=ISNULL(M1.acmNo,M.acmNo) AND PV.acmNo1=ISNULL(M1.acmNo1,0) " & vbCrLf & _
                   "	INNER JOIN cashOrderNo O ON O.cnYear=CM.csmYear AND O.csmNo=CM.csmNo " & vbCrLf & _
                   "	LEFT JOIN cashPayNameList CP ON CD.csmYear=CP.csmYear AND CD.csmNo=CP.csmNo " & vbCrLf & _
                   "	 AND CD.acmYear=CP.acmYear AND CD.acmNo=CP.acmNo AND CD.acvNo=CP.acvNo " & vbCrLf & _
                   "	 AND CD.acmNo1=CP.acmNo1 AND CD.acvNo1=CP.acvNo1 " & vbCrLf & _
                   "	 AND CD.acmNo2=CP.acmNo2 AND CD.acvNo2=CP.acvNo2 " & vbCrLf & _
                   "	 AND CD.acpPayYear=CP.acpPayYear AND CD.acpPayNo=CP.acpPayNo AND CD.acvSubNo=CP.acvSubNo " & vbCrLf & _
                   "	 AND CD.acpPayNo1=ISNULL(CP.acpPayNo1,0) AND CD.acvSubNo1=ISNULL(CP.acvSubNo1,0) " & vbCrLf & _
                   "	WHERE CM.csmYear=@csmYear  " & vbCrLf & _
                   "	  AND O.cskKind=@cskKind AND O.cnPhase=@cnPhase AND O.csCode IN (@csCode) " & vbCrLf

        ' Both bounds are inclusive and each is optional, so an empty start returns every earlier
        ' day of @csmYear. The detail uses >= here while GetPreviousDataSql uses < on the same
        ' start, so an expense is counted either in the period or in the prior balance, not both.
        If Not String.IsNullOrEmpty(csmSDate1) Then sSQL &= "	  AND CM.csmSDate>=@csmSDate1 "
        If Not String.IsNullOrEmpty(csmSDate2) Then sSQL &= " And CM.csmSDate<=@csmSDate2 "
        ' D1 is closed before strWhereTxt because ReturnFlag, [經費單位] and [執行單位] are computed
        ' columns that exist only as D1 columns. Each D1 row keeps the payee-list amount when one
        ' exists, else the visa amount.
        sSQL &= ") D1  " & vbCrLf & _
                "WHERE 1=1 " & vbCrLf & _
                strWhereTxt

        ' The SELECT yields fifteen columns in this order: cYear, cMonth, cDay, acvOutlayYear,
        ' acvPlanCode, acvOutlayCode, csmPayName, csmPayMemo, acvMoney, cinMoney, DataKind,
        ' csmSDate, acmWordNum, csmPayDate and BatchNo. GetCashInSql and GetPreviousDataSql return
        ' the same fifteen, because UNION ALL matches columns by position. A column added here
        ' must therefore be added to both.
        Return sSQL
    End Function

    ''' <summary>
    ''' 零用金支用清單(會計出納組)-針對支出所需的子查詢-撥入資料-Sql語法
    ''' </summary>
    ''' <param name="csmSDate1">查詢條件-開始日期</param>
    ''' <param name="csmSDate2">查詢條件-結束日期</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出所需的子查詢-撥入資料-Sql語法</returns>
    ''' <remarks></remarks>
    Private Shared Function GetCashInSql(ByVal csmSDate1 As String, ByVal csmSDate2 As String) As String
        '  資料來源：cashIn
        '  條件放置資料
        '   增加補零用金的資料
        '   顯示為補零用金，數量及金額不顯示

        Dim strSql As String = ""

        ' Each deposit becomes one row with DataKind '2', its money in cinMoney and acvMoney 0. It
        ' is dated cinDate so it sorts among that day's rows. cYear subtracts 1911 from the year,
        ' so a 2016 date gives 105. The memo falls back to fixed text plus the order batch number,
        ' or cashMain1's csmBatchNo when the order has none.
        strSql = "SELECT YEAR(CI.cinDate)-1911 AS cYear,MONTH(CI.cinDate) AS cMonth,Day(CI.cinDate) AS cDay " & vbCrLf & _
                 "       ,0 AS acvOutlayYear,'' AS acvPlanCode,'' AS acvOutlayCode " & vbCrLf & _
                 "       ,'' AS csmPayName " & vbCrLf & _
                 "       -- 2014.06.03：Edit：撥還零用金 改為 撥還零用金-支用清單編號xxxxxx " & vbCrLf & _
                 "       -- 20161229 17.4 ,ISNULL(CI.cinMemo,'撥還零用金-支用清單編號'+CM1.csmBatchNo) AS csmPayMemo  " & vbCrLf & _
                 "       ,ISNULL(CI.cinMemo, '撥還零用金-支用清單編號' + ISNULL(O.cnOrderBatchNo, CM1.csmBatchNo)) AS csmPayMemo    " & vbCrLf & _
                 "       ,0 AS acvMoney,CI.cinMoney " & vbCrLf & _
                 "       ,'2' AS DataKind " & vbCrLf & _
                 "       ,cinDate AS csmSDate " & vbCrLf & _
                 "       , '' AS acmWordNum  -- 2014.06.03：Add " & vbCrLf & _
                 "       , NULL AS csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                 "       , NULL AS BatchNo  -- 2017.07.06：Add 領用批號 " & vbCrLf & _
                 "FROM cashIn CI" & vbCrLf & _
                 "   -- 20161229 17.4 清單批號JOIN欄位錯誤，要使用O.csmNo=CI.csmNo" & vbCrLf & _
                 "   -- 因為撥還零用金及電子支付的編號在其他的公司是共用的, " & vbCrLf & _
                 "   -- 在中央健保署是則是用cashOrderNo這張Table做對應 " & vbCrLf & _
                 "   -- 所以要做join另外取得編號 " & vbCrLf & _
                 "   -- cashMain 支付(申請)、cashMain1 撥還(核銷)、cashMain2 撥入(補零用金)" & vbCrLf & _
                 "   -- INNER JOIN cashOrderNo O ON O.cnYear=CI.cinYear AND O.csmNo=CI.cinNo  " & vbCrLf & _
                 "   --20170120 17.35 期初的資料csmYear及csmNo都是NULL，所以要抓cinYear及cinNo  " & vbCrLf & _
                 "INNER JOIN cashOrderNo O ON O.cnYear=ISNULL(CI.csmYear, CI.cinYear) AND O.csmNo=ISNULL(CI.csmNo, CI.cinNo)" & vbCrLf & _
                 "LEFT JOIN dbo.cashMain1 CM1 ON CM1.csmYear=CI.csmYear AND CM1.csmNo=CI.csmNo  " & vbCrLf & _
                 "WHERE cinYear=@csmYear  " & vbCrLf & _
                 " AND O.cskKind=@cskKind" & vbCrLf & _
                 " -- 20170216 17.54 撥入的資料只有期初，其他都和撥還來有關連的 " & vbCrLf & _
                 " --撥還再撥入時要抓撥還的批號，O.cnPhase='1' " & vbCrLf & _
                 " AND (		(O.cnPhase='1' AND CI.csmNo IS NOT NULL)  " & vbCrLf & _
                 "         OR (O.cnPhase='2' AND CI.csmNo IS NULL)" & vbCrLf & _
                 "  ) " & vbCrLf & _
                 " AND O.csCode IN (@csCode) " & vbCrLf

        ' Same inclusive, individually optional bounds as the detail query, tested on cinDate.
        If Not String.IsNullOrEmpty(csmSDate1) Then strSql &= "	  AND cinDate>=@csmSDate1 "
        If Not String.IsNullOrEmpty(csmSDate2) Then strSql &= " And cinDate<=@csmSDate2 "

        ' A deposit tied to a reimbursement (csmNo set) is matched to its order through
        ' csmYear/csmNo and must be a phase '1' order. One without csmNo is matched through its
        ' own cinYear/cinNo and must be phase '2'. Each deposit therefore passes under exactly one
        ' rule.
        Return strSql
    End Function

    ''' <summary>
    ''' 零用金支用清單(會計出納組)-針對支出所需的子查詢-上期結存資料-Sql語法
    ''' </summary>
    ''' <param name="csmSDate1">查詢條件-開始日期</param>
    ''' <param name="csmSDate2">查詢條件-結束日期</param>
    ''' <param name="cnPhase">期別</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出所需的子查詢-上期結存資料-Sql語法</returns>
    ''' <remarks></remarks>
    Private Shared Function GetPreviousDataSql(ByVal csmSDate1 As String, ByVal csmSDate2 As String, ByVal cnPhase As String) As String
        ' Uses the same table switch as the detail query. GetCash01PaySql calls this only when
        ' cnPhase is "0", so there the plain cashMain/cashDtl tables are read.
        Dim strPhase = ""
        '依據條件，判斷資料是【正式檔】或【期末檔】
        If cnPhase = "1" Then strPhase = "1"

        '  資料來源：cashMain & cashDtl & actPayVisa & actPay & actMain & cashRePay & cashIn
        '  條件放置資料
        '   增加上期結存的資料
        Dim strSql As String = ""

        ' An aggregate without GROUP BY returns exactly one row even when nothing matches, and
        ' ISNULL turns each empty sum into 0. acvMoney is phase '0' expense visa money plus phase
        ' '3' advances (crpMoney). cinMoney is phase '2' deposits plus phase '3' repayments
        ' (crpRpMoney). All of these fall in @csmYear and before @csmSDate1. The row is dated one
        ' day earlier, so a start of 2017-04-10 gives 2017-04-09.
        strSql = "SELECT @csmYear AS cYear,0 AS cMonth,0 AS cDAY,0 AS acvOutlayYear " & vbCrLf & _
                 "       ,'' AS acvPlanCode,'' AS acvOutlayCode " & vbCrLf & _
                 "       ,'' AS csmPayName,'上期結存' AS csmPayMemo " & vbCrLf & _
                 "       ,ISNULL(SUM(PV.acvMoney),0) " & vbCrLf & _
                 "        +ISNULL((SELECT SUM(CR.crpMoney) " & vbCrLf & _
                 "			FROM cashRePay CR  " & vbCrLf & _
                 "			LEFT JOIN cashOrderNo O ON O.cnYear=CR.crpYear AND O.csmNo=CR.crpNo " & vbCrLf & _
                 "			WHERE CR.crpYear=@csmYear " & vbCrLf & _
                 "			  AND O.cskKind=@cskKind AND O.cnPhase='3' AND O.csCode IN(@csCode) " & vbCrLf & _
                 "			  AND CR.crpDate<@csmSDate1),0) " & vbCrLf & _
                 "       AS acvMoney " & vbCrLf & _
                 "       -- solletor add: 要 join cashOrderNo 去區分帳別。 in 105.10.12" & vbCrLf & _
                 "       -- ,ISNULL((SELECT SUM(cinMoney) AS cinMoney FROM cashIn CI WHERE cinYear=@csmYear AND cinDate<@csmSDate1),0)  " & vbCrLf & _
                 "       ,ISNULL((SELECT SUM(cinMoney) AS cinMoney FROM cashIn CI  " & vbCrLf & _
                 "                   INNER JOIN cashOrderNo O ON O.cnYear=CI.cinYear AND O.csmNo = CI.cinNo  " & vbCrLf & _
                 "                   WHERE cinYear=@csmYear AND cinDate < @csmSDate1  " & vbCrLf & _
                 "                   AND O.cskKind=@cskKind AND O.cnPhase='2' AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "       ),0) + ISNULL((SELECT SUM(crpRpMoney) " & vbCrLf & _
                 "			FROM cashRePay CR  " & vbCrLf & _
                 "			LEFT JOIN cashOrderNo O ON O.cnYear=CR.crpYear AND O.csmNo=CR.crpNo " & vbCrLf & _
                 "			WHERE CR.crpYear=@csmYear " & vbCrLf & _
                 "			  AND O.cskKind=@cskKind AND O.cnPhase='3' AND O.csCode IN(@csCode) " & vbCrLf & _
                 "			  AND CR.crpDate<@csmSDate1),0) " & vbCrLf & _
                 "       AS cinMoney " & vbCrLf & _
                 "       ,'1' AS DataKind " & vbCrLf & _
                 "       ,DATEADD(DAY,-1,CAST(@csmSDate1 AS DATETIME)) AS csmSDate " & vbCrLf & _
                 "       , '' AS acmWordNum  -- 2014.06.03：Add " & vbCrLf & _
                 "       , NULL AS csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                 "       , NULL AS BatchNo  -- 2016.07.06：Add 領用批號" & vbCrLf & _
                 "FROM cashMain" & strPhase & " CM INNER JOIN cashDtl" & strPhase & " CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo " & vbCrLf & _
                 "LEFT JOIN actPayVisa PV ON CD.acmYear=PV.acmYear AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo  " & vbCrLf & _
                 " AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                 " AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                 " AND CD.acpPayYear=PV.acpPayYear AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                 "INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                 "LEFT JOIN (actMain M LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear AND M.acmNo=M1.acmNo) " & vbCrLf & _
                 "  ON PV.acmYear=ISNULL(M1.acmYear,M.acmYear) AND ISNULL(PV.acmNoPrv,PV.acmNo)=ISNULL(M1.acmNo,M.acmNo) AND PV.acmNo1=ISNULL(M1.acmNo1,0) " & vbCrLf & _
                 "INNER JOIN cashOrderNo O ON O.cnYear=CM.csmYear AND O.csmNo=CM.csmNo " & vbCrLf & _
                 "WHERE CM.csmYear=@csmYear  " & vbCrLf & _
                 "  AND O.cnPhase='0' AND O.cskKind=@cskKind AND O.csCode IN (@csCode) " & vbCrLf

        ' The strict < leaves expenses on the start day to the detail rows. The test is optional
        ' here, but GetCash01PaySql reaches this only after the start has parsed.
        If Not String.IsNullOrEmpty(csmSDate1) Then strSql &= "	  AND CM.csmSDate<@csmSDate1 "

        Return strSql
    End Function

    ''' <summary>
    ''' Builds advance rows with DataKind '4': one per cashRePayDtl line, or one per cashRePay with
    ''' its header amount and memo when it has no lines. The memo is prefixed "(預借) " and crpUserNo
    ''' is the payee. The WHERE tests on O make the LEFT JOIN to cashOrderNo act as an inner join,
    ''' so only advances with a phase '3' order of the given kind and code appear.
    ''' </summary>
    Private Shared Function GetRePaySql(ByVal csmSDate1 As String, ByVal csmSDate2 As String)

        '  資料來源：cashRePay
        '  條件放置資料
        Dim strSql As String = "SELECT YEAR(CR.crpDate)-1911 AS cYear,MONTH(CR.crpDate) AS cMonth,DAY(CR.crpDate) AS cDay " & vbCrLf & _
                 "       ,ISNULL(CRD.acvOutlayYear,0) AS acvOutlayYear " & vbCrLf & _
                 "       ,ISNULL(CRD.acvPlanCode,'') AS acvPlanCode " & vbCrLf & _
                 "       ,ISNULL(CRD.acvOutlayCode,'') AS acvOutlayCode " & vbCrLf & _
                 "       ,CR.crpUserNo AS csmPayName " & vbCrLf & _
                 "       ,'(預借) '+ISNULL(CRD.crdMemo,CR.crpMemo) AS csmPayMemo " & vbCrLf & _
                 "       ,ISNULL(CRD.crdMoney,CR.crpMoney) AS acvMoney " & vbCrLf & _
                 "       ,0 AS cinMoney " & vbCrLf & _
                 "       ,'4' AS DataKind " & vbCrLf & _
                 "       ,CR.crpDate AS csmSDate " & vbCrLf & _
                 "       , '' AS acmWordNum  -- 2014.06.03：Add " & vbCrLf & _
                 "       , NULL AS csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                 "FROM cashRePay CR LEFT JOIN cashRePayDtl CRD " & vbCrLf & _
                 "  ON CR.crpYear=CRD.crpYear AND CR.crpNo=CRD.crpNo " & vbCrLf & _
                 "LEFT JOIN cashOrderNo O ON O.cnYear=CR.crpYear AND O.csmNo=CR.crpNo " & vbCrLf & _
                 "WHERE CR.crpYear=@csmYear " & vbCrLf & _
                 "  AND O.cskKind=@cskKind AND O.cnPhase='3' AND O.csCode IN (@csCode) " & vbCrLf

        ' Inclusive bounds on crpDate, each optional.
        If Not String.IsNullOrEmpty(csmSDate1) Then strSql &= "	  AND CR.crpDate>=@csmSDate1 "
        If Not String.IsNullOrEmpty(csmSDate2) Then strSql &= " And CR.crpDate<=@csmSDate2 "

        Return strSql
    End Function

    ''' <summary>
    ''' Builds repayment rows with DataKind '5', dated crpRpDate, with crpRpMoney in cinMoney and
    ''' acvMoney 0. Only advances whose repaid amount is above 0 appear, NULL counting as 0. An
    ''' advance with several detail lines yields one row per line, each carrying the header's
    ''' crpRpMoney.
    ''' </summary>
    Private Shared Function GetRePayReturnSql(ByVal csmSDate1 As String, ByVal csmSDate2 As String)
        '  資料來源：cashRePay
        '  條件放置資料
        Dim strSql As String = "SELECT YEAR(CR.crpRpDate)-1911 AS cYear,MONTH(CR.crpRpDate) AS cMonth,DAY(CR.crpRpDate) AS cDay " & vbCrLf & _
                 "       ,ISNULL(CRD.acvOutlayYear,0) AS acvOutlayYear " & vbCrLf & _
                 "       ,ISNULL(CRD.acvPlanCode,'') AS acvPlanCode " & vbCrLf & _
                 "       ,ISNULL(CRD.acvOutlayCode,'') AS acvOutlayCode " & vbCrLf & _
                 "       ,CR.crpUserNo AS csmPayName " & vbCrLf & _
                 "       ,'(還款) '+CR.crpRpMemo AS csmPayMemo " & vbCrLf & _
                 "       ,0 AS acvMoney " & vbCrLf & _
                 "       ,crpRpMoney AS cinMoney " & vbCrLf & _
                 "       ,'5' AS DataKind " & vbCrLf & _
                 "       ,CR.crpRpDate AS csmSDate " & vbCrLf & _
                 "       , '' AS acmWrodNum  -- 2014.06.03：Add " & vbCrLf & _
                 "       , NULL AS csmPayDate  -- 2014.06.05：Add " & vbCrLf & _
                 "FROM cashRePay CR LEFT JOIN cashRePayDtl CRD " & vbCrLf & _
                 "  ON CR.crpYear=CRD.crpYear AND CR.crpNo=CRD.crpNo " & vbCrLf & _
                 "LEFT JOIN cashOrderNo O ON O.cnYear=CR.crpYear AND O.csmNo=CR.crpNo " & vbCrLf & _
                 "WHERE CR.crpYear=@csmYear " & vbCrLf & _
                 "  AND O.cskKind=@cskKind AND O.cnPhase='3' AND O.csCode IN (@csCode) " & vbCrLf & _
                 "  AND ISNULL(CR.crpRpMoney,0)>0 " & vbCrLf

        ' Filters on crpRpDate rather than crpDate, so a repayment falls in the period when it was
        ' repaid.
        If Not String.IsNullOrEmpty(csmSDate1) Then strSql &= "	  AND CR.crpRpDate>=@csmSDate1 "
        If Not String.IsNullOrEmpty(csmSDate2) Then strSql &= " And CR.crpRpDate<=@csmSDate2 "

        Return strSql
    End Function
#End Region

#End Region

#Region "零用金支用清單(會計出納組)-針對支出(撥還帳項)"

    ''' <summary>
    ''' 取得零用金支用清單(會計出納組)-針對支出(撥還帳項)-Sql語法
    ''' </summary>
    ''' <param name="pWhere">排序用之欄位</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出(撥還帳項)-Sql語法</returns>
    ''' <remarks></remarks>
    Private Shared Function GetCash02PaySql(Optional ByVal pWhere As String = Nothing)
        '  資料來源：
        '     Cash02：零用金支用清單(會計出納組)-針對支出(撥還帳項)
        '     1.取得『零用金支用清單』-明細資料
        Dim strSql As String


        '取得所需SQL語法
        strSql = "SELECT D1.csmNo,D1.csmBatchNo " & vbCrLf & _
                 "       ,YEAR(csmSDate)-1911 AS cYear,MONTH(csmSDate) AS cMonth,DAY(csmSDate) AS cDay " & vbCrLf & _
                 "       ,acvOutlayYear,acvPlanCode,acvOutlayCode " & vbCrLf & _
                 "       ,csmPayName,csmPayMemo " & vbCrLf & _
                 "       ,ISNULL(csmAmount,acvMoney) AS acvMoney " & vbCrLf & _
                 "       ,0 AS cinMoney " & vbCrLf & _
                 "       ,'3' AS DataKind " & vbCrLf & _
                 "       ,csmSDate,csmEDate  " & vbCrLf & _
                 "	   ,ISNULL(D1.csmPayCnt,'1') AS csmPayCnt " & vbCrLf & _
                 "	   ,D1.acmWordNum+'-'+CAST(D1.acmNo1 AS VARCHAR)+'-'+CAST(D1.acpPayNo AS VARCHAR) AS acmWordNum " & vbCrLf & _
                 "       ,(SELECT SUM(cinMoney)  " & vbCrLf & _
                 "		 FROM CashIn CI INNER JOIN cashOrderNo O  " & vbCrLf & _
                 "		   ON O.cnPhase='2' AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "		  AND O.cskKind=@cskKind AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo  " & vbCrLf & _
                 "		 WHERE cinYear=@csmYear AND " & vbCrLf & _
                 "               CONVERT(CHAR(10),cinDate,111) <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@csmYear  " & vbCrLf & _
                 "														 AND csmNo=(  " & vbCrLf & _
                 "													  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1'  " & vbCrLf & _
                 "														 AND O.cskKind=@cskKind " & vbCrLf & _
                 "														 AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "														 AND csmNo < @csmNo  " & vbCrLf & _
                 "                                                        AND cnYear=@csmYear  " & vbCrLf & _
                 "													  ORDER BY csmNo DESC)),CONVERT(CHAR(10),D1.csmSDate,111))  " & vbCrLf & _
                 "		) AS PreMoney  " & vbCrLf & _
                 "		,(SELECT ISNULL(SUM(cinMoney),0)  " & vbCrLf & _
                 "		  FROM CashIn INNER JOIN cashOrderNo O ON O.cnYear=cinYear AND O.cnPhase='2' AND O.cskKind=@cskKind " & vbCrLf & _
                 "		   AND cinNo=O.csmNo AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "		  WHERE cinYear=@csmYear AND " & vbCrLf & _
                 "		       CONVERT(CHAR(10),cinDate,111) > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@csmYear " & vbCrLf & _
                 "														 AND csmNo=(  " & vbCrLf & _
                 "													  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1'  " & vbCrLf & _
                 "														 AND O.cskKind=@cskKind  " & vbCrLf & _
                 "														 AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "														 AND csmNo < @csmNo  " & vbCrLf & _
                 "                                                        AND cnYear=@csmYear " & vbCrLf & _
                 "													  ORDER BY csmNo DESC)),CONVERT(CHAR(10),D1.csmSDate,111))  " & vbCrLf & _
                 "												 AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),D1.csmEDate,111)  " & vbCrLf & _
                 "		) AS InMoney  " & vbCrLf & _
                 "                , ( " & vbCrLf & _
                 "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
                 "                   FROM ( " & vbCrLf & _
                 "                   SELECT DISTINCT PV.* " & vbCrLf & _
                 "					FROM   actPayVisa PV " & vbCrLf & _
                 "										  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
                 "																				 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
                 "																				 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
                 "																				 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
                 "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
                 "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@cskKind AND csCode IN (@CsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
                 "					WHERE C.csmYear =@CsmYear AND --1000121 " & vbCrLf & _
                 "                         C.csmNo < @CsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
                 "					AND NOT EXISTS( " & vbCrLf & _
                 "					SELECT 1 FROM " & vbCrLf & _
                 "					( " & vbCrLf & _
                 "						SELECT PV.* " & vbCrLf & _
                 "						FROM   actPayVisa PV " & vbCrLf & _
                 "						  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
                 "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
                 "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
                 "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
                 "									 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
                 "						 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@cskKind AND csCode IN (@CsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
                 "						WHERE C.csmYear =@CsmYear AND --1000121 " & vbCrLf & _
                 "                             C.csmNo = @CsmNo " & vbCrLf & _
                 "					) A " & vbCrLf & _
                 "					 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
                 "								 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
                 "								 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
                 "								 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
                 "								 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
                 "					) " & vbCrLf & _
                 "                   ) B " & vbCrLf & _
                 "				) AS PreTotalPay " & vbCrLf & _
                 "       ,(SELECT TOP 1 sysOrgName FROM basBaseData) AS sysOrgName " & vbCrLf & _
                 "       ,(SELECT oulOutlayName FROM codOutlayCode OC WHERE OC.codCodeVer=D1.acvOutlayYear AND OC.oulOutlayCode=D1.acvOutlayCode) AS oulOutlayName " & vbCrLf

        ' D1 reads reimbursement list @csmNo from cashMain1/cashDtl1 through its phase '1' order.
        ' The LEFT JOIN to cashMain/cashDtl finds the original payment line by the full key.
        ' Without one, [支付日期] falls back to CM1.csmSDate, [付款日期] is NULL, and the payee-list
        ' override, which joins on CD, cannot apply. The outer acmWordNum joins word number,
        ' acmNo1 and acpPayNo with dashes, so "W", 1 and 3 give "W-1-3".
        strSql = strSql & _
                 "       ,D1.acpEtcPayWordNum " & vbCrLf & _
                 "       ,D1.[支付日期] " & vbCrLf & _
                 "       ,D1.[付款日期]  -- 2014.06.11：Add " & vbCrLf & _
                 "       ,plnPlanName,oulOutlayName " & vbCrLf & _
                 "       , cnOrderBatchNo  -- 2014.06.11：Add " & vbCrLf & _
                 "FROM " & vbCrLf & _
                 "( " & vbCrLf & _
                 "	SELECT CD1.csmYear,CD1.csmNo,CD1.acmYear,CD1.acmNo,CD1.acvNo  " & vbCrLf & _
                 "		   ,CD1.acmNo1,CD1.acvNo1,CD1.acmNo2,CD1.acvNo2  " & vbCrLf & _
                 "		   ,CD1.acpPayYear,CD1.acpPayNo,CD1.acvSubNo,CD1.acpPayNo1,CD1.acvSubNo1  " & vbCrLf & _
                 "		   ,CM1.csmSDate,CM1.csmEDate,PV.acvOutlayYear,PV.acvPlanCode,PV.acvOutlayCode  " & vbCrLf & _
                 "		   ,PV.acvMoney,CP.payCode  " & vbCrLf & _
                 "		   ,ISNULL(CP.csmPayName,P.acpPayName) AS csmPayName  " & vbCrLf & _
                 "		   ,ISNULL(CP.csmPayMemo,P.acpMemo) AS csmPayMemo  " & vbCrLf & _
                 "		   ,ISNULL(CP.csmPayCnt,'1') AS csmPayCnt  " & vbCrLf & _
                 "		   ,ISNULL(CP.csmAmount,PV.acvMoney) AS csmAmount  " & vbCrLf & _
                 "		   ,M.acmWordNum,CM1.csmBatchNo   " & vbCrLf & _
                 "          ,P.acpEtcPayWordNum " & vbCrLf & _
                 "	       ,ISNULL(CM.csmSDate ,CM1.csmSDate)  AS [支付日期] --2015.10.15 差旅只有CM1資料沒有CM資料 原本CM.csmSDate AS [支付日期] " & vbCrLf & _
                 "	       ,CM.csmPayDate AS [付款日期]  -- 2014.06.11：Add " & vbCrLf & _
                 "          ,(SELECT plnPlanName FROM codPlanCode WHERE codCodeVer=PV.acvOutlayYear AND plnPlanCode=PV.acvPlanCode) AS plnPlanName  " & vbCrLf & _
                 "	       ,(SELECT oulOutlayName FROM codOutlayCode WHERE codCodeVer=PV.acvOutlayYear AND oulOutlayCode=PV.acvOutlayCode) AS oulOutlayName  " & vbCrLf & _
                 "	       , O.cnOrderBatchNo  -- 2014.06.11：Add  " & vbCrLf & _
                 "	FROM cashMain1 CM1 INNER JOIN cashDtl1 CD1 ON CM1.csmYear=CD1.csmYear AND CM1.csmNo=CD1.csmNo  " & vbCrLf & _
                 "	LEFT JOIN (cashMain CM INNER JOIN cashDtl CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo)  " & vbCrLf & _
                 "	  ON CD.acmYear=CD1.acmYear AND CD.acmNo=CD1.acmNo AND CD.acvNo=CD1.acvNo " & vbCrLf & _
                 "	 AND CD.acmNo1=CD1.acmNo1 AND CD.acvNo1=CD1.acvNo1  " & vbCrLf & _
                 "	 AND CD.acmNo2=CD1.acmNo2 AND CD.acvNo2=CD1.acvNo2 " & vbCrLf & _
                 "	 AND CD.acpPayYear=CD1.acpPayYear AND CD.acpPayNo=CD1.acpPayNo AND CD.acvSubNo=CD1.acvSubNo " & vbCrLf & _
                 "	 AND CD.acpPayNo1=CD1.acpPayNo1 AND CD.acvSubNo1=CD1.acvSubNo1 " & vbCrLf & _
                 "	LEFT JOIN actPayVisa PV ON CD1.acmYear=PV.acmYear AND CD1.acmNo=PV.acmNo AND CD1.acvNo=PV.acvNo   " & vbCrLf & _
                 "	 AND CD1.acmNo1=PV.acmNo1 AND CD1.acvNo1=PV.acvNo1  " & vbCrLf & _
                 "	 AND CD1.acmNo2=PV.acmNo2 AND CD1.acvNo2=PV.acvNo2  " & vbCrLf & _
                 "	 AND CD1.acpPayYear=PV.acpPayYear AND CD1.acpPayNo=PV.acpPayNo AND CD1.acvSubNo=PV.acvSubNo  " & vbCrLf & _
                 "	INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo  " & vbCrLf & _
                 "	LEFT JOIN (actMain M LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear AND M.acmNo=M1.acmNo)  " & vbCrLf & _
                 "	  ON PV.acmYear=ISNULL(M1.acmYear,M.acmYear) AND ISNULL(PV.acmNoPrv,PV.acmNo)=ISNULL(M1.acmNo,M.acmNo) AND PV.acmNo1=ISNULL(M1.acmNo1,0)  " & vbCrLf & _
                 "	INNER JOIN cashOrderNo O ON O.cnYear=CM1.csmYear AND O.csmNo=CM1.csmNo  " & vbCrLf & _
                 "	LEFT JOIN cashPayNameList CP ON CD.acmYear=CP.acmYear AND CD.acmNo=CP.acmNo AND CD.acvNo=CP.acvNo  " & vbCrLf & _
                 "	 AND CD.acmNo1=CP.acmNo1 AND CD.acvNo1=CP.acvNo1  " & vbCrLf & _
                 "	 AND CD.acmNo2=CP.acmNo2 AND CD.acvNo2=CP.acvNo2  " & vbCrLf & _
                 "	 AND CD.acpPayYear=CP.acpPayYear AND CD.acpPayNo=CP.acpPayNo AND CD.acvSubNo=CP.acvSubNo  " & vbCrLf & _
                 "	 AND CD.acpPayNo1=ISNULL(CP.acpPayNo1,0) AND CD.acvSubNo1=ISNULL(CP.acvSubNo1,0)  " & vbCrLf & _
                 "	WHERE CM1.csmYear=@csmYear   " & vbCrLf & _
                 "	  AND O.cskKind=@cskKind AND O.cnPhase='1' AND O.csCode IN (@csCode)  " & vbCrLf & _
                 "	  AND CM1.csmNo=@csmNo " & vbCrLf & _
                 ") D1 " & vbCrLf

        ' A caller sort replaces the default. BuildOrderByList throws ArgumentException for
        ' anything but column names with an optional direction, so nothing else reaches the SQL
        ' text.
        If Not String.IsNullOrEmpty(pWhere) Then
            strSql = strSql & "ORDER BY " & BuildOrderByList(pWhere)
        Else
            ' The default orders by year, start date, composed word number, then outlay year, plan
            ' code and outlay code.
            strSql = strSql & _
                     "ORDER BY D1.csmYear, D1.csmSDate, D1.acmWordNum, D1.acvOutlayYear, D1.acvPlanCode, D1.acvOutlayCode " & vbCrLf
        End If

        ' PreMoney, InMoney and PreTotalPay depend only on parameters and the list's dates, so
        ' every row carries the same values. The cutoff is the end date of the earlier phase '1'
        ' list with the highest number below @csmNo. When none is found, the cutoff is this list's
        ' start date. Dates compare as style-111 text, so only the day counts. PreMoney sums phase
        ' '2' deposits up to the cutoff and is NULL when there are none. InMoney sums those after
        ' it through this list's end date, or 0. PreTotalPay adds distinct visa amounts from
        ' earlier lists that do not reappear in this list.
        Return strSql
    End Function

    ''' <summary>
    ''' 將排序欄位字串轉為以識別字括住的 ORDER BY 清單
    ''' </summary>
    ''' <param name="pWhere">排序欄位，以逗號分隔，可加 ASC/DESC</param>
    ''' <returns>ORDER BY 清單</returns>
    Private Shared Function BuildOrderByList(ByVal pWhere As String) As String
        ' The builder is used only for QuoteIdentifier, which wraps a name in brackets and doubles
        ' any closing bracket inside it, so a]b becomes [a]]b].
        Dim builder As New SqlCommandBuilder()
        Dim items As New List(Of String)
        ' Example: "D1.csmSDate desc, [acvPlanCode]" becomes "[D1].[csmSDate] DESC,
        ' [acvPlanCode]". Splitting on commas keeps empty pieces, so "a,,b" or a trailing comma
        ' throws.
        For Each item As String In pWhere.Split(","c)
            ' An empty separator array splits on any whitespace and drops empty pieces, so
            ' "csmSDate   DESC" gives two words. A third word throws, as does a blank item.
            Dim words As String() = item.Trim().Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words.Length > 2 Then Throw New ArgumentException("Invalid sort column.", "pWhere")
            Dim names As New List(Of String)
            ' Dots separate qualifier and column parts. Each part loses its outer brackets and is
            ' requoted, so "[D1].csmNo" and "D1.[csmNo]" give the same text. An empty part, as in
            ' "D1..csmNo", throws.
            For Each part As String In words(0).Split("."c)
                Dim name As String = part.Trim().TrimStart("["c).TrimEnd("]"c)
                If name.Length = 0 Then Throw New ArgumentException("Invalid sort column.", "pWhere")
                names.Add(builder.QuoteIdentifier(name))
            Next
            Dim sortItem As String = String.Join(".", names)
            If words.Length = 2 Then
                ' The word is upper-cased invariantly, so "desc" and "Desc" both become "DESC".
                ' Any other word throws instead of being copied into the SQL.
                Dim direction As String = words(1).ToUpperInvariant()
                If direction <> "ASC" AndAlso direction <> "DESC" Then Throw New ArgumentException("Invalid sort direction.", "pWhere")
                sortItem &= " " & direction
            End If
            items.Add(sortItem)
        Next
        ' Items keep the caller's order. GetCash02PaySql passes only a non-empty pWhere, but a
        ' blank " " still gets here and throws because it yields no words.
        Return String.Join(", ", items)
    End Function

    ''' <summary>
    ''' 取得零用金支用清單(會計出納組)-針對支出(撥還帳項)
    ''' </summary>
    ''' <param name="csmYear">查詢條件-年度</param>
    ''' <param name="csmNo">查詢條件-零用金支用清單號</param>
    ''' <param name="cskKind">帳別</param>
    ''' <param name="csCode">總務主管代號</param>
    ''' <param name="pWhere">排序欄位</param>
    ''' <returns>零用金支用清單(會計出納組)-針對支出(撥還帳項)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash02PayDT(ByVal csmYear As Integer, ByVal csmNo As Integer, _
                                          ByVal cskKind As String, ByVal csCode As String, _
                                          Optional ByVal pWhere As String = Nothing) As DataTable
        Dim tmpdt As New DataTable
        Dim cmd As New SqlClient.SqlCommand

        '取得SQL語法
        cmd.CommandText = GetCash02PaySql(pWhere)

        '設定參數
        cmd.Parameters.AddWithValue("@csmYear", csmYear)
        ' @csmNo selects the one list read by D1. It is also the bound for "earlier lists" in the
        ' three totals, so a list with no smaller number in its year uses its own start date as
        ' the cutoff.
        cmd.Parameters.AddWithValue("@csmNo", csmNo)
        cmd.Parameters.AddWithValue("@cskKind", cskKind)
        cmd.Parameters.AddWithValue("@csCode", csCode)

        ' An invalid pWhere has already raised ArgumentException from GetCash02PaySql, before any
        ' database call.
        tmpdt = GetDBTable(cmd)

        Return tmpdt
    End Function
#End Region

#End Region

End Class
