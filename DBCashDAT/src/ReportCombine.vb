' Builds and runs SQL Server queries for a combined payment-list report and for a lookup of cash
' records by accounting word number. For the report, one detail query selects every line of a
' single payee list header with its voucher plan/outlay codes. A second query embeds that same
' text as a derived table and adds per-group subtotals. Public methods run one of these with
' @csmYear and @csmMainNo bound, then add a one-row summary table to the returned DataSet. For the
' lookup, the kind's cashKindUser rows are checked first, and that decides whether the chosen
' query also filters by user.
Imports MyDBTools.DBSQLTool

''' <summary>
''' Every member is Shared, so callers use the class without creating an instance.
''' </summary>
Public Class ReportCombine

#Region "列印綜合清單 01 由發票日期起訖區間查詢 ；抓 FormRptCombine 報表"
    Private Shared Function SelectRptCombine01Sql() As String
        ' TOP 100 PERCENT lets the ORDER BY at the end stay legal when
        ' SelectRptCombine01GroupBySql embeds this text as a derived table. SQL Server rejects
        ' ORDER BY in a derived table without TOP. The outer query's own ORDER BY decides the
        ' final order.
        Dim subSQL As String = "SELECT TOP 100 PERCENT  " + vbCrLf
       
        subSQL &= "-- 2015.02.13 撥還批號改抓獨立的撥還批號，非連續" + vbCrLf
        subSQL &= "--      PN1.csmYear,PN1.csmMainNo,PN1.csmNo,PN1.csmBatchNo " + vbCrLf
        ' The batch number comes from the matching cashOrderNo row, and falls back to the header's
        ' csmBatchNo when no such row joins.
        subSQL &= "        PN1.csmYear,PN1.csmMainNo,PN1.csmNo,ISNULL(O.cnOrderBatchNo, PN1.csmBatchNo ) as csmBatchNo " + vbCrLf

        subSQL &= "       ,PN1.csmCount,PN1.csmAmount AS TotalAmount,PN1.csmFee AS TotalFee,PN1.csmBillAmount AS TotalBillAmount " + vbCrLf
        subSQL &= "       ,PN1.csmPayNameKind,PN1.csmPayNameDesc " + vbCrLf
        subSQL &= "       ,PNL1.csmDNo,PNL1.csmAccountName,PNL1.csmAccountID,PNL1.csmEmpNum " + vbCrLf
        subSQL &= "       ,PNL1.csmPayMemo,PNL1.csmPaySubMemo " + vbCrLf
        subSQL &= "       ,PNL1.csmEMail,PNL1.csmPayKind " + vbCrLf
        subSQL &= "       ,PNL1.csmBankNo,PNL1.csmBankSubNo,PNL1.csmAccountNo " + vbCrLf
        subSQL &= "       ,PNL1.csmBankName " + vbCrLf
        subSQL &= "       ,PNL1.csmAmount,PNL1.csmFee,PNL1.csmBillAmount " + vbCrLf
        subSQL &= "       ,PNL1.csmEMailSendDate " + vbCrLf
        ' Builds word number, acmNo1 and acpPayNo joined by hyphens, with a NULL acmNo1 or
        ' acpPayNo shown as 0. For example, acmNo1 NULL and acpPayNo 7 give "<word>-0-7". If the
        ' scalar subquery finds more than one actMain row, the statement fails.
        subSQL &= "       ,(SELECT acmWordNum FROM actMain M WHERE M.acmYear=PNL1.acmYear AND M.acmNo=PNL1.acmNo)+'-'+CAST(ISNULL(PNL1.acmNo1,0) AS VARCHAR)+'-'+CAST(ISNULL(PNL1.acpPayNo,0) AS VARCHAR) AS acmWordNum " + vbCrLf
        ' Department name is found through the employee's department code; it is NULL when either
        ' lookup finds nothing.
        subSQL &= "       ,(SELECT dptName FROM codDepartName WHERE dptCode=(SELECT empDepCode FROM basEmployee WHERE empNum=PNL1.csmEmpNum)) AS dptName " + vbCrLf
        subSQL &= "       ,GETDATE() AS printDate " + vbCrLf
        subSQL &= "       ,(SELECT TOP 1 sysOrgName FROM basBaseData) AS sysOrgName " + vbCrLf
        ' Maps kind codes 1, 2 and 4 to report titles and 3 to an empty title; any other code
        ' gives NULL.
        subSQL &= "       ,(CASE PN1.csmPayNameKind WHEN '1' THEN '員工一般費用' WHEN '2' THEN '員工差旅費' WHEN '3' THEN '' WHEN '4' THEN '學分補助費' END) AS RptTitle " + vbCrLf
        subSQL &= "       ,PV.acvOutlayYear,PV.acvPlanCode,PV.acvOutlayCode " + vbCrLf
        ' Plan code and name, then outlay code and name. The whole value is NULL when either code
        ' table has no row for the voucher's outlay year.
        subSQL &= "       ,(SELECT PV.acvPlanCode+' '+plnPlanName FROM codPlanCode PC WHERE PC.codCodeVer=PV.acvOutlayYear AND PC.plnPlanCode=PV.acvPlanCode) " + vbCrLf
        subSQL &= "       +' '+(SELECT PV.acvOutlayCode+' '+oulOutlayName FROM codOutlayCode OC WHERE OC.codCodeVer=PV.acvOutlayYear AND OC.oulOutlayCode=PV.acvOutlayCode) AS FullPlanOulName " + vbCrLf

        subSQL &= "       -- 2014.05.08：Add：抓出 分支計畫/三級用途別，以增加小計 " + vbCrLf
        ' GroupPN and GroupOL are the ancestor codes found by the prefix joins below. They are the
        ' outer grouping keys for the subtotals in SelectRptCombine01GroupBySql.
        subSQL &= "       , PN.plnPlanCode AS GroupPN  --, PN.plnPlanName " + vbCrLf
        subSQL &= "       , OL.oulOutlayCode AS GroupOL  --, OL.oulOutlayName " + vbCrLf

        ' The inner join keeps only headers that have at least one list line, so a header with no
        ' lines returns no rows.
        subSQL &= "FROM cashPayName1 PN1 INNER JOIN cashPayNameList1 PNL1 " + vbCrLf
        subSQL &= "  ON PN1.csmYear=PNL1.csmYear AND PN1.csmMainNo=PNL1.csmMainNo " + vbCrLf
        ' LEFT JOIN keeps list lines that have no matching voucher; their PV columns, and so
        ' GroupPN/GroupOL, are NULL. A voucher row whose acmNoPrv is set is matched to actPay
        ' through that previous number instead of its own acmNo.
        subSQL &= " LEFT JOIN ( actPay P  Join  actPayVisa PV  ON P.acmYear = PV.acmYear AND  P.acmNo = ISNULL(PV.acmNoPrv,PV.acmNo)  " + vbCrLf
        subSQL &= "             AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo  " + vbCrLf
        subSQL &= ")  " + vbCrLf
        subSQL &= "On PV.acmYear=PNL1.acmYear And PV.acmNo=PNL1.acmNo  And PV.acvNo= PNL1.acvNo  " + vbCrLf
        subSQL &= "                        And PV.acmNo1=PNL1.acmNo1   And PV.acvNo1= PNL1.acvNo1  " + vbCrLf
        subSQL &= "                        And PV.acmNo2=PNL1.acmNo2 And PV.acvNo2= PNL1.acvNo2  " + vbCrLf
        subSQL &= "                        And PV.acpPayYear=PNL1.acpPayYear  And PV.acpPayNo=PNL1.acpPayNo And PV.acvSubNo=PNL1.acvSubNo  " + vbCrLf
        subSQL &= "LEFT JOIN ( actPay1 P1  Join  actPayVisa1 PV1  ON P1.acmYear = PV1.acmYear AND  P1.acmNo = ISNULL(PV1.acmNoPrv,PV1.acmNo)  " + vbCrLf
        subSQL &= "                                    AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNo  " + vbCrLf
        subSQL &= "                                    AND  P1.acpPayNo1 = PV1.acpPayNo1  " + vbCrLf
        subSQL &= ")  " + vbCrLf
        subSQL &= "ON PV1.acmYear=PNL1.acmYear And PV1.acmNo=PNL1.acmNo  And PV1.acvNo= PNL1.acvNo  " + vbCrLf
        subSQL &= "                        And PV1.acmNo1=PNL1.acmNo1 And PV1.acvNo1= PNL1.acvNo1  " + vbCrLf
        subSQL &= "                        And PV1.acmNo2=PNL1.acmNo2 And PV1.acvNo2= PNL1.acvNo2  " + vbCrLf
        subSQL &= "                        And PV1.acpPayYear=PNL1.acpPayYear  " + vbCrLf
        subSQL &= "                        And PV1.acpPayNo=PNL1.acpPayNo  " + vbCrLf
        subSQL &= "                        And PV1.acvSubNo=PNL1.acvSubNo  " + vbCrLf
        subSQL &= "                        AND ISNULL(PV1.acpPayNo1,0)=ISNULL(PNL1.acpPayNo1,0)  " + vbCrLf
        subSQL &= "                        AND ISNULL(PV1.acvSubNo1,0)=ISNULL(PNL1.acvSubNo1,0) " + vbCrLf

        subSQL &= "   -- 2014.05.08：Add：抓出 分支計畫/三級用途別，以增加小計  " + vbCrLf
        ' Prefix match: a voucher plan code such as "1234567" joins the level-4 plan whose code it
        ' starts with, for example "1234". If several level-4 codes are prefixes of the same plan
        ' code, the line is repeated once per match.
        subSQL &= "   LEFT JOIN dbo.codPlanCode PN ON PV.acvOutlayYear=PN.codCodeVer AND PV.acvPlanCode LIKE PN.plnPlanCode+'%' AND PN.plnLevel=4 " + vbCrLf
        subSQL &= "   LEFT JOIN dbo.codOutlayCode OL ON PV.acvOutlayYear=OL.codCodeVer AND PV.acvOutlayCode LIKE OL.oulOutlayCode+'%' AND OL.oulLevel=3 " + vbCrLf
        subSQL &= "   -- 2015.02.13：撥還批號改抓 獨立編號 而非 連續編號 " + vbCrLf
        subSQL &= "   -- 2015.03.03：修正 金額加倍問題(原因為: LEFT JOIN cashOrderNo 後出現相同 csmNo, cskKind 未鎖定 3) " + vbCrLf
        ' The fixed cskKind '3' keeps at most the kind-3 order rows for each cash record. Without
        ' it, every order row for the same csmNo would duplicate each detail line and multiply the
        ' summed amounts.
        subSQL &= "   LEFT JOIN dbo.cashOrderNo O ON O.cnYear=PN1.csmYear AND O.csmNo=PN1.csmNo AND O.cskKind='3' " + vbCrLf


        subSQL &= "WHERE PN1.csmYear=@csmYear AND PN1.csmMainNo=@csmMainNo " + vbCrLf
        ' Ascending order puts lines with no voucher (NULL outlay code) first.
        subSQL += "ORDER BY PV.acvOutlayCode " + vbCrLf

        Return subSQL
    End Function

    ''' <summary>
    ''' Runs the ungrouped detail query for one header and returns its rows; database errors pass to
    ''' the caller unchanged.
    ''' </summary>
    Private Shared Function SelectRptCombine01DT(csmYear As Integer, csmMainNo As Integer) As DataTable
        Dim dt As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        sqlCmd.CommandText = SelectRptCombine01Sql()
        Try
            sqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            sqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)

            dt = GetDBTable(sqlCmd)
        Catch ex As Exception
            Throw
        End Try
        Return dt
    End Function

    Private Shared Function SelectRptCombine01GroupBySql() As String
        Dim subSQL As String = vbCrLf + "SELECT A.GroupPN, A.GroupOL, A.acvPlanCode, A.acvOutlayCode, A.csmYear, A.csmMainNo, A.csmDNo," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmYear) END) AS csmYear, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmMainNo) END) AS csmMainNo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmNo) END) AS csmNo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmBatchNo) END) AS csmBatchNo," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmCount) END) AS csmCount, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(TotalAmount) END) AS TotalAmount, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(TotalFee) END) AS TotalFee, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(TotalBillAmount) END) AS TotalBillAmount," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmPayNameKind) END) AS csmPayNameKind, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmPayNameDesc) END) AS csmPayNameDesc," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmDNo) END) AS csmDNo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmAccountName) END) AS csmAccountName, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmAccountID) END) AS csmAccountID, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmEmpNum) END) AS csmEmpNum," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmPayMemo) END) AS csmPayMemo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmPaySubMemo) END) AS csmPaySubMemo," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmEMail) END) AS csmEMail, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmPayKind) END) AS csmPayKind," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmBankNo) END) AS csmBankNo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmBankSubNo) END) AS csmBankSubNo, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmAccountNo) END) AS csmAccountNo," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmBankName) END) AS csmBankName," + vbCrLf
        ' Only the three line amounts are summed; header values such as TotalAmount use MAX and so
        ' stay the header's single value on detail rows.
        subSQL += "    SUM(csmAmount) AS csmAmount, SUM(csmFee) AS csmFee, SUM(csmBillAmount) AS csmBillAmount," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(csmEMailSendDate) END) AS csmEMailSendDate," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(acmWordNum) END) AS acmWordNum," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(dptName) END) AS dptName," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(printDate) END) AS printDate," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(sysOrgName) END) AS sysOrgName," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(RptTitle) END) AS RptTitle," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(acvOutlayYear) END) AS acvOutlayYear, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(acvPlanCode) END) AS acvPlanCode, " + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(acvOutlayCode) END) AS acvOutlayCode," + vbCrLf
        ' Subtotal rows are labelled 小計 here, and every other non-summed column is blank.
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '小計' ELSE MAX(FullPlanOulName) END) AS FullPlanOulName," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(GroupPN) END) AS GroupPN," + vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN '' ELSE MAX(GroupOL) END) AS GroupOL" + vbCrLf
        subSQL += "FROM " + vbCrLf
        subSQL += "(" + vbCrLf + vbCrLf
        subSQL += "--#region 明細資料" + vbCrLf + vbCrLf

        subSQL += SelectRptCombine01Sql() + vbCrLf

        subSQL += vbCrLf & "--#endregion" & vbCrLf & " " & vbCrLf
        subSQL += " ) A" + vbCrLf
        ' ROLLUP over these seven columns yields eight levels, from no column rolled up to all
        ' seven. GROUPING returns 1 for a column rolled up on that row.
        subSQL += " GROUP BY A.GroupPN, A.GroupOL, A.acvPlanCode, A.acvOutlayCode, A.csmYear, A.csmMainNo, A.csmDNo" & vbCrLf
        subSQL += " WITH ROLLUP" & vbCrLf
        subSQL += " HAVING " & vbCrLf
        subSQL += "    GROUPING(A.GroupPN)+GROUPING(A.GroupOL)+GROUPING(A.acvPlanCode)+GROUPING(A.acvOutlayCode)+" & vbCrLf
        ' Sum 0 keeps the detail rows. Sum 5 keeps the level where the last five columns are
        ' rolled up, which is the subtotal per GroupPN plus GroupOL. Grand totals (7) and the
        ' other partial levels (1–4, 6) are dropped. Example: two lines of 100 and 250 under the
        ' same GroupPN/GroupOL give two detail rows and a third row with csmAmount 350.
        subSQL += "    GROUPING(A.csmYear)+GROUPING(A.csmMainNo)+GROUPING(A.csmDNo) IN (0, 5)" & vbCrLf
        subSQL += " ORDER BY" & vbCrLf
        ' Rolled-up columns sort as 'ZZZZ', so each subtotal row follows the detail rows of its
        ' group when real codes sort below that string. GROUPING tells a rollup NULL apart from a
        ' real NULL, so detail rows with NULL GroupPN still sort first.
        subSQL += "    (CASE WHEN GROUPING(A.GroupPN)=1 THEN 'ZZZZ' ELSE A.GroupPN END)," & vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.GroupOL)=1 THEN 'ZZZZ' ELSE A.GroupOL END)," & vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvPlanCode)=1 THEN 'ZZZZ' ELSE A.acvPlanCode END)," & vbCrLf
        subSQL += "    (CASE WHEN GROUPING(A.acvOutlayCode)=1 THEN 'ZZZZ' ELSE A.acvOutlayCode END)" & vbCrLf
        subSQL += " "

        Return subSQL
    End Function

    ''' <summary>
    ''' Runs the grouped query for one header with both parameters bound and returns the detail and
    ''' subtotal rows.
    ''' </summary>
    Private Shared Function SelectRptCombine01GroupByDT(csmYear As Integer, csmMainNo As Integer) As DataTable
        Dim dt As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        sqlCmd.CommandText = SelectRptCombine01GroupBySql()

        Try
            sqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            sqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)

            dt = GetDBTable(sqlCmd)
        Catch ex As Exception
            Throw
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the grouped report rows plus a one-row table holding the header's TotalBillAmount,
    ''' both merged into a new DataSet.
    ''' </summary>
    Public Shared Function GetRptCombine01DT(csmYear As Integer, csmMainNo As Integer) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = SelectRptCombine01GroupByDT(csmYear, csmMainNo)


        Dim dtBillAmount As New DataTable
        ' Columns.Add with only a name creates a String column, so the amount is stored as text.
        dtBillAmount.Columns.Add("TotalBillAmount")

        Dim drBillAmount As DataRow = dtBillAmount.NewRow
        ' Needs at least one result row; with none, Rows(0) raises an exception. Row 0 is always a
        ' detail row, since subtotals sort after their group, and every detail row carries the
        ' same header total.
        drBillAmount.Item("TotalBillAmount") = dt.Rows(0).Item("TotalBillAmount")
        dtBillAmount.Rows.Add(drBillAmount)

        ds.Merge(dt)
        ds.Merge(dtBillAmount)

        Return ds
    End Function

    ''' <summary>
    ''' Same as GetRptCombine01DT but with the ungrouped detail rows. It also carries csmCount in
    ''' the one-row summary table.
    ''' </summary>
    Public Shared Function GetRptCombine02DT(csmYear As Integer, csmMainNo As Integer) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = SelectRptCombine01DT(csmYear, csmMainNo)


        Dim dtBillAmount As New DataTable
        dtBillAmount.Columns.Add("TotalBillAmount")
        dtBillAmount.Columns.Add("csmCount")

        Dim drBillAmount As DataRow = dtBillAmount.NewRow
        ' Header values repeat on every detail row, so row 0 is enough; an empty result makes
        ' Rows(0) raise an exception.
        drBillAmount.Item("TotalBillAmount") = dt.Rows(0).Item("TotalBillAmount")
        drBillAmount.Item("csmCount") = dt.Rows(0).Item("csmCount")
        dtBillAmount.Rows.Add(drBillAmount)

        ds.Merge(dt)
        ds.Merge(dtBillAmount)

        Return ds
    End Function

    ''' <summary>
    ''' Returns every basBaseData row; the 1=1 condition filters nothing.
    ''' </summary>
    Public Shared Function GetOrgName() As DataTable
        Dim subSQL As String = "SELECT * FROM basBaseData WHERE 1=1 "
        Dim dt As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        sqlCmd.CommandText = subSQL

        Try
            dt = GetDBTable(sqlCmd)
        Catch ex As Exception
            Throw
        End Try
        Return dt
    End Function

#End Region

End Class

''' <summary>
''' Finds cash records whose detail lines point at vouchers with a given accounting word number,
''' within one phase and order kind.
''' </summary>
Public Class SearchAcmWordNum

#Region "SQL Function "
    Private Shared Function GetCashSql(UseKindUserFlag As String) As String
        Dim subSQL As String = ""
        subSQL = "SELECT CM.csmYear,CM.csmNo,CD.acmYear,CD.acmNo,CD.acvNo,CD.acmNo1,CD.acvNo1 " + vbCrLf
        subSQL += "       ,CD.acmNo2,CD.acvNo2,CD.acpPayYear,CD.acpPayNo,CD.acvSubNo,CD.acpPayNo1,CD.acvSubNo1,CD.acmNoPrv " + vbCrLf
        subSQL += "       ,CM.csmMemo,M.acmWorkUserNo " + vbCrLf
        subSQL += "       ,M.acmWordNum " + vbCrLf
        subSQL += "       ,PN.plnAliasNo,PN.plnAliasNo1,PN.plnPlanName " + vbCrLf
        subSQL += "       ,O.oulOutlayCode,O.oulOutlayName " + vbCrLf
        subSQL += "       ,PV.acvMoney,ISNULL(PV.acvMemo,P.acpMemo) AS Memo " + vbCrLf
        ' For example, acmno1 NULL and acpPayNo 5 give "<word>-0-5"; a NULL acpPayNo or word
        ' number makes the whole value NULL.
        subSQL += "       ,M.acmWordNum+'-'+CAST(ISNULL(P.acmno1,0) AS VARCHAR)+'-'+CAST(P.acpPayNo AS varchar) AS FulAcmWordNum " + vbCrLf
        ' The voucher's plan code is preferred, with the plan's alias number used when it is NULL;
        ' a missing second alias becomes an empty segment.
        subSQL += "       ,ISNULL(PV.acvPlanCode,PN.plnAliasNo)+'-'+ISNULL(PN.plnAliasNo1,'')+'  '+PN.plnPlanName AS FulPlanName  " + vbCrLf
        subSQL += "       ,O.oulOutlayCode+'  '+O.oulOutlayName AS FulOutlayName " + vbCrLf
        subSQL += "       ,CM.csmBatchNo,OD.csCode " + vbCrLf
        subSQL += "       , OD.cnOrderBatchNo, ISNULL(OD.cnOrderBatchNo, CM.csmBatchNo) AS BatchNo  -- 2014.06.13：各種類獨立批號  " + vbCrLf

        subSQL += "FROM cashMain CM INNER JOIN cashDtl CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo " + vbCrLf
        ' A voucher whose acmNoPrv is set is joined to actPay through that previous number.
        subSQL += "LEFT JOIN (actPayVisa PV INNER JOIN actPay P ON PV.acmYear=P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo)=P.acmNo " + vbCrLf
        subSQL += " AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo) " + vbCrLf
        subSQL += " ON CD.acmYear=PV.acmYear AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo " + vbCrLf
        subSQL += " AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " + vbCrLf
        subSQL += " AND CD.acpPayYear=PV.acpPayYear AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " + vbCrLf
        subSQL += "LEFT JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo " + vbCrLf
        subSQL += "LEFT JOIN codPlanCode PN ON PN.codCodeVer=PV.acvOutlayYear AND PN.plnPlanCode=PV.acvPlanCode " + vbCrLf
        subSQL += "LEFT JOIN codOutlayCode O ON O.codCodeVer=PV.acvOutlayYear AND O.oulOutlayCode=PV.acvOutlayCode " + vbCrLf
        subSQL += "LEFT JOIN cashOrderNo OD ON OD.cnYear=CM.csmYear AND OD.csmNo=CM.csmNo " + vbCrLf
        subSQL += "WHERE CD.acmYear=@acmYear " + vbCrLf
        ' Testing M columns in WHERE drops rows that have no actMain match, so this LEFT JOIN acts
        ' as an inner join. The top-level word number is matched when present, and otherwise the
        ' record's own word number.
        subSQL += "  AND ISNULL(M.acmTopWordNum,M.acmWordNum)=@acmWordNum " + vbCrLf
        ' Likewise, rows with no cashOrderNo match are dropped. A record with several order rows
        ' of this phase and kind appears once per row.
        subSQL += "  AND OD.cnPhase=@cnPhase AND OD.cskKind=@cskKind " + vbCrLf
        If UseKindUserFlag = "1" Then
            subSQL += "  AND EXISTS (SELECT 1 FROM cashKindUser WHERE cskKind=@cskKind AND cskUser=@cskUser AND OD.csCode=csCode) " + vbCrLf
        End If
        ' The highest csmNo comes first.
        subSQL += "ORDER BY CM.csmNo DESC " + vbCrLf
        Return subSQL
    End Function

    ''' <summary>
    ''' Same query as GetCashSql, but over cashMain1/cashDtl1 with a trailing "-0" on FulAcmWordNum
    ''' and no ORDER BY, so row order is not fixed. parModFalg "2" turns off the user restriction
    ''' even when UseKindUserFlag is "1".
    ''' </summary>
    Private Shared Function GetCash1Sql(UseKindUserFlag As String, Optional parModFalg As String = Nothing) As String
        Dim subSQL As String = ""
        subSQL = "SELECT CM.csmYear,CM.csmNo,CD.acmYear,CD.acmNo,CD.acvNo,CD.acmNo1,CD.acvNo1 " + vbCrLf
        subSQL += "       ,CD.acmNo2,CD.acvNo2,CD.acpPayYear,CD.acpPayNo,CD.acvSubNo,CD.acpPayNo1,CD.acvSubNo1,CD.acmNoPrv " + vbCrLf
        subSQL += "       ,CM.csmMemo,M.acmWorkUserNo " + vbCrLf
        subSQL += "       ,M.acmWordNum " + vbCrLf
        subSQL += "       ,PN.plnAliasNo,PN.plnAliasNo1,PN.plnPlanName " + vbCrLf
        subSQL += "       ,O.oulOutlayCode,O.oulOutlayName " + vbCrLf
        subSQL += "       ,PV.acvMoney,ISNULL(PV.acvMemo,P.acpMemo) AS Memo " + vbCrLf
        subSQL += "       ,M.acmWordNum+'-'+CAST(ISNULL(P.acmno1,0) AS VARCHAR)+'-'+CAST(P.acpPayNo AS varchar)+'-0' AS FulAcmWordNum " + vbCrLf
        subSQL += "       ,ISNULL(PV.acvPlanCode,PN.plnAliasNo)+'-'+ISNULL(PN.plnAliasNo1,'')+'  '+PN.plnPlanName AS FulPlanName " + vbCrLf
        subSQL += "       ,O.oulOutlayCode+'  '+O.oulOutlayName AS FulOutlayName " + vbCrLf
        subSQL += "       ,CM.csmBatchNo,OD.csCode " + vbCrLf
        subSQL += "       , OD.cnOrderBatchNo, ISNULL(OD.cnOrderBatchNo, CM.csmBatchNo) AS BatchNo  -- 2014.06.13：各種類獨立批號  " + vbCrLf

        subSQL += "FROM cashMain1 CM INNER JOIN cashDtl1 CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo " + vbCrLf
        subSQL += "LEFT JOIN (actPayVisa PV INNER JOIN actPay P ON PV.acmYear=P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo)=P.acmNo " + vbCrLf
        subSQL += " AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo) " + vbCrLf
        subSQL += " ON CD.acmYear=PV.acmYear AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo " + vbCrLf
        subSQL += " AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " + vbCrLf
        subSQL += " AND CD.acpPayYear=PV.acpPayYear AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " + vbCrLf
        subSQL += "LEFT JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo " + vbCrLf
        subSQL += "LEFT JOIN codPlanCode PN ON PN.codCodeVer=PV.acvOutlayYear AND PN.plnPlanCode=PV.acvPlanCode " + vbCrLf
        subSQL += "LEFT JOIN codOutlayCode O ON O.codCodeVer=PV.acvOutlayYear AND O.oulOutlayCode=PV.acvOutlayCode " + vbCrLf
        subSQL += "LEFT JOIN cashOrderNo OD ON OD.cnYear=CM.csmYear AND OD.csmNo=CM.csmNo " + vbCrLf
        subSQL += "WHERE CD.acmYear=@acmYear " + vbCrLf
        subSQL += "  AND ISNULL(M.acmTopWordNum,M.acmWordNum)=@acmWordNum " + vbCrLf
        subSQL += "  AND OD.cnPhase=@cnPhase AND OD.cskKind=@cskKind " + vbCrLf
        '判斷沖銷
        If (parModFalg Is Nothing) OrElse parModFalg <> "2" Then
            If UseKindUserFlag = "1" Then
                subSQL += "  AND EXISTS (SELECT 1 FROM cashKindUser WHERE cskKind=@cskKind AND cskUser=@cskUser AND OD.csCode=csCode) " + vbCrLf
            End If
        End If

        Return subSQL
    End Function
    ''' <summary>
    ''' Picks the query by phase, binds all five parameters and returns the matching rows.
    ''' parModFlag only matters for phases other than "0".
    ''' </summary>
    Public Shared Function GetCashDT(acmYear As Integer, acmWordNum As String, cnPhase As String, cskKind As String, cskUser As String, Optional parModFlag As String = Nothing) As DataTable
        ' The flag becomes "1" only when the kind has at least one cashKindUser row. A kind with
        ' none assigned returns matches for every user, whatever cskUser holds.
        Dim useKindUserCnt As String = "0"
        Dim kindUserDt As DataTable = GetCashKindUserDT(cskKind)
        If kindUserDt.Rows.Count > 0 Then
            useKindUserCnt = "1"
        End If
        Dim SqlCmd As New SqlClient.SqlCommand
        ' Exactly "0" selects the cashMain tables; any other phase, including Nothing, selects the
        ' cashMain1 tables.
        If cnPhase = "0" Then
            SqlCmd.CommandText = GetCashSql(useKindUserCnt)
        Else
            SqlCmd.CommandText = GetCash1Sql(useKindUserCnt, parModFlag)
        End If
        ' Parameters are always bound even when the chosen text does not use @cskUser; SqlClient
        ' accepts unused parameters.
        SqlCmd.Parameters.AddWithValue("@acmYear", acmYear)
        SqlCmd.Parameters.AddWithValue("@acmWordNum", acmWordNum)
        SqlCmd.Parameters.AddWithValue("@cnPhase", cnPhase)
        SqlCmd.Parameters.AddWithValue("@cskKind", cskKind)
        SqlCmd.Parameters.AddWithValue("@cskUser", cskUser)
        Dim DT As New DataTable
        Try
            ' Exceptions are passed on to the caller, so a failed query is not returned as an
            ' empty table that looks the same as no match.
            DT = ToolsFun.MsDbFun.GetDbTable(SqlCmd)
        Catch ex As Exception
            Throw
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' With no As clause the return type is Object; GetCashDT reads .Rows from it through late
    ''' binding, and it holds a DataTable.
    ''' </summary>
    Private Shared Function GetCashKindUserDT(cskKind As String)
        ' Only the row count is used by the caller, so this reads every assignment for the kind.
        Dim subSQL As String = "SELECT * FROM cashKindUser WHERE cskKind=@cskKind "
        Dim dt As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        sqlCmd.CommandText = subSQL
        sqlCmd.Parameters.AddWithValue("@cskKind", cskKind)
        Try
            dt = GetDBTable(sqlCmd)
        Catch ex As Exception
            Throw
        End Try
        Return dt
    End Function
#End Region

End Class
