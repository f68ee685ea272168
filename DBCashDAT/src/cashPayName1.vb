''' <summary>
''' Reads, checks and updates cashPayName1 reimbursement headers. Two builders return SQL ending in
''' "WHERE 1=1" so callers can append "AND ..." fragments. Each reader binds a parameter under the
''' same condition that added its fragment, then runs the command through MyDBTools.DBSQLTool.
''' CheckBillFlag uses the private year-and-csmNo lookup to build a message for batches already
''' billed. UpdateCashPayName1DT writes the posting fields of one batch back by csmYear and
''' csmMainNo.
''' </summary>
Public Class cashPayName1
    '取得 cashPayName1 明細
    '2019.10.29 -> 新增 csmPassFlag[審查否]
    '2019.10.29 -> 新增 csmPassFlag='1' 不必審查(30)
    '此函式是查個人，所以要判斷是否審查
    ' FunName:SelectCashPayName1DtlSql
    ' Purpose: get
    ' Create 2015/2/13
    ' Modify 2019/8/23 sql injection
    Private Shared Function SelectCashPayName1DtlSql(ByVal strWhereTxt As String) As String
        Dim strSql As String
        ' The UNION ALL is wrapped as D2 so filters and ordering apply to both branches, which
        ' must yield the same columns in the same order after PN1.*. In the first branch BatchNo
        ' prefers the order batch number over cashMain1's, and a missing cashMain1 row counts as
        ' csmPassFlag '0'.
        strSql = "SELECT D2.* " & vbCrLf &
                 "FROM " & vbCrLf &
                 "( " & vbCrLf
        '此段未編輯(因為填寫資料的人，都是要填寫的，不會事後-他-報銷去編輯)
        strSql += "    SELECT PN1.* " & vbCrLf &
                  "           ,(CASE ISNULL(csmBillFlag,'') WHEN '1' THEN '已入帳' ELSE '已報銷' END) AS [狀態] " & vbCrLf &
                  "           ,CAST(YEAR(PN1.CreateDTime)-1911 AS VARCHAR)+'/'+CAST(MONTH(PN1.CreateDTime) AS VARCHAR)+'/'+CAST(DAY(PN1.CreateDTime) AS VARCHAR) AS CreateDateTW " & vbCrLf &
                  "           ,(SELECT csName FROM cashSort S WHERE S.csCode=O.csCode) AS csName " & vbCrLf &
                  "           ,(CASE PN1.csmPayNameKind WHEN '1' THEN '計程車/直接核銷' WHEN '2' THEN '國內差旅' WHEN '3' THEN '自行輸入' WHEN '4' THEN '學分補助' ELSE '' END) AS [報銷類別]" & vbCrLf &
                  "           ,CAST(PN1.csmYear AS VARCHAR)+','+CAST(PN1.csmMainNo AS VARCHAR) AS MyKey " & vbCrLf &
                  "           ,(CASE ISNULL(CM1.csmPassFlag,'0') WHEN '1' THEN 'V' ELSE '' END) AS [審核否] " & vbCrLf &
                  "           ,ISNULL(CM1.csmPassFlag,'0') AS csmPassFlag " & vbCrLf &
                  "           ,ISNULL(O.cnOrderBatchNo, CM1.csmBatchNo) as BatchNo --2015.02.13 獨立批號" & vbCrLf &
                  "    FROM cashPayName1 PN1 " & vbCrLf &
                  "    LEFT JOIN cashOrderNo O ON O.cnYear=PN1.csmYear AND O.csmNo=PN1.csmNo " & vbCrLf &
                  "    LEFT JOIN cashMain1 CM1 ON CM1.csmYear=PN1.csmYear AND CM1.csmNo=PN1.csmNo " & vbCrLf &
                  "    WHERE PN1.csmYear=@csmYear " & vbCrLf &
                  "      AND O.cskKind=@cskKind " & vbCrLf &
                  "      AND O.csCode IN (SELECT * " & vbCrLf &
                  "    FROM  " & vbCrLf &
                  "    ( " & vbCrLf &
                  "    SELECT (CASE (SELECT COUNT(*) FROM cashKindUser WHERE cskKind=@cskKind) WHEN 0 THEN '' END) AS csCode " & vbCrLf &
                  "    UNION ALL " & vbCrLf &
                  "    SELECT csCode " & vbCrLf &
                  "    FROM cashKindUser " & vbCrLf &
                  "    WHERE cskUser=@cskUser AND cskKind=@cskKind " & vbCrLf &
                  "    ) D1 " & vbCrLf &
                  "    WHERE D1.csCode IS NOT NULL  AND D1.csCode=@csCode " & vbCrLf &
                  "    ) " & vbCrLf
        '此段才可編輯,因為是個人自己的，不審查可以隨便改
        strSql += vbCrLf &
                  "    UNION ALL " & vbCrLf & vbCrLf &
                  "    SELECT PN1.* " & vbCrLf &
                  "           ,(CASE ISNULL(csmBillFlag,'') WHEN '1' THEN '已入帳' ELSE '已報銷' END) AS [狀態]  " & vbCrLf &
                  "           ,CAST(YEAR(CreateDTime)-1911 AS VARCHAR)+'/'+CAST(MONTH(CreateDTime) AS VARCHAR)+'/'+CAST(DAY(CreateDTime) AS VARCHAR) AS CreateDateTW  " & vbCrLf &
                  "           ,'' AS csName " & vbCrLf &
                  "           ,(CASE PN1.csmPayNameKind WHEN '1' THEN '計程車/直接核銷' WHEN '2' THEN '國內差旅/學分' WHEN '3' THEN '自行輸入' WHEN '4' THEN '學分補助' ELSE '' END) AS [報銷類別] " & vbCrLf &
                  "           ,CAST(PN1.csmYear AS VARCHAR)+','+CAST(PN1.csmMainNo AS VARCHAR) AS MyKey " & vbCrLf &
                  "           ,'' AS [審核否] " & vbCrLf &
                  "           ,'1' AS csmPassFlag " & vbCrLf &
                  "           ,O.cnOrderBatchNo as BatchNo  --2015.02.13 獨立批號" & vbCrLf &
                  "    FROM cashPayName1 PN1  " & vbCrLf &
                  "         LEFT JOIN cashOrderNo O ON O.cnYear=PN1.csmYear AND O.csmNo=PN1.csmNo  --2015.02.13" & vbCrLf &
                  "    WHERE csmPayNameKind='3' " & vbCrLf &
                  "      AND PN1.csmYear=@csmYear " & vbCrLf &
                  "      AND PN1.CreateUser=@cskUser " & vbCrLf
        ' "WHERE 1=1" lets strWhereTxt be empty or a chain of AND clauses.
        strSql += ") D2 " & vbCrLf &
                  "WHERE 1=1 " & vbCrLf
        ' The second branch takes the user's csmPayNameKind '3' rows for the year, with no kind or
        ' category filter, and sets csmPassFlag to '1'. strWhereTxt is the only filter over both
        ' branches. It must start with AND, refer to D2 columns, and is pasted as raw SQL, so
        ' values must go in as parameters.
        strSql += strWhereTxt

        ' strWhereTxt must end in whitespace or its last token runs into ORDER BY;
        ' SelectCashPayName1DT ends each fragment with vbCrLf. Within a year, the newest csmMainNo
        ' comes first.
        strSql += "ORDER BY csmYear,csmMainNo DESC " & vbCrLf
        Return strSql
    End Function
    Public Shared Function SelectCashPayName1DT(ByVal csmYear As Integer,
                                                ByVal cskKind As String,
                                                ByVal cskUser As String,
                                                ByVal csCode As String,
                                                ByVal csmSDate As String,
                                                ByVal csmEDate As String,
                                                ByVal csmBatchNo As String,
                                                ByVal payCode As String) As DataTable

        ' Each filter and its parameter below are added under the same non-empty test; changing
        ' one without the other leaves an undeclared or unused parameter.
        Dim sWhere As String = ""
        If String.IsNullOrEmpty(csmSDate) = False Then
            sWhere += "  AND D2.CreateDTime>=@csmSDate " & vbCrLf
        End If
        If String.IsNullOrEmpty(csmEDate) = False Then
            ' The end date is inclusive: the bound is midnight after @csmEDate, so any time on the
            ' end day passes.
            sWhere += "  AND D2.CreateDTime<DATEADD(DAY,1,CAST(@csmEDate AS DATE)) " & vbCrLf
        End If
        If String.IsNullOrEmpty(csmBatchNo) = False Then
            sWhere += "  AND D2.csmBatchNo=@csmBatchNo " & vbCrLf
        End If
        If String.IsNullOrEmpty(payCode) = False Then
            ' Keeps a header when any of its cashPayNameList1 details has the payCode; the header
            ' still appears once.
            sWhere += "   AND EXISTS (SELECT * FROM dbo.cashPayNameList1 A  " & vbCrLf
            sWhere += "                WHERE D2.csmYear=A.csmYear AND D2.csmMainNo=A.csmMainNo AND A.payCode=@payCode) " & vbCrLf
        End If

        Dim getDT As New DataTable
        Dim mySqlCmd As New SqlClient.SqlCommand
        mySqlCmd.CommandText = SelectCashPayName1DtlSql(sWhere)
        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@cskKind", cskKind)
            mySqlCmd.Parameters.AddWithValue("@cskUser", cskUser)
            mySqlCmd.Parameters.AddWithValue("@csCode", csCode)
            If String.IsNullOrEmpty(csmSDate) = False Then mySqlCmd.Parameters.AddWithValue("@csmSDate", csmSDate)
            If String.IsNullOrEmpty(csmEDate) = False Then mySqlCmd.Parameters.AddWithValue("@csmEDate", csmEDate)
            If String.IsNullOrEmpty(csmBatchNo) = False Then mySqlCmd.Parameters.AddWithValue("@csmBatchNo", csmBatchNo)
            If String.IsNullOrEmpty(payCode) = False Then mySqlCmd.Parameters.AddWithValue("@payCode", payCode)
            getDT = MyDBTools.DBSQLTool.GetDBTable(mySqlCmd)
            Return getDT
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' FunName:SelectCashPayName1Sql
    ' Purpose: get
    ' Create 2019/8/23
    Private Shared Function SelectCashPayName1Sql(ByVal strWhereTxt As String) As String
        ' No ORDER BY here; the caller's fragment must start with AND.
        Dim strSql As String
        strSql = "SELECT * " & vbCrLf &
                 "FROM cashPayName1 " & vbCrLf &
                 "WHERE 1=1 " & vbCrLf

        strSql += strWhereTxt
        Return strSql
    End Function
    ''' <summary>
    ''' Used by CheckBillFlag. It matches csmYear and csmNo rather than csmMainNo, so several rows
    ''' may return.
    ''' </summary>
    Private Shared Function SelectCashPayName1DT(ByVal csmYear As Integer, ByVal csmNo As Integer) As DataTable
        Dim sWhere As String = "  AND csmYear=@csmYear AND csmNo=@csmNo "
        Dim getDT As New DataTable
        Dim mySqlCmd As New SqlClient.SqlCommand
        mySqlCmd.CommandText = SelectCashPayName1Sql(sWhere)
        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)
            getDT = MyDBTools.DBSQLTool.GetDBTable(mySqlCmd)
            Return getDT
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' FunName:SelectCashPayName1DT
    ' Purpose: get
    ' Modify 2019/8/23 使用SelectCashPayName1Sql(sWhere)
    Public Shared Function SelectCashPayName1DT(ByVal csmYear As Integer, ByVal csmMainNo As Integer, ByVal csmNo As Integer) As DataTable
        ' A non-positive csmMainNo or csmNo drops that filter, so (year, 0, 0) returns every row
        ' of the year.
        Dim sWhere As String = "  AND csmYear=@csmYear "
        If csmMainNo > 0 Then sWhere += " AND csmMainNo=@csmMainNo "
        If csmNo > 0 Then sWhere += " AND csmNo=@csmNo "
        Dim getDT As New DataTable
        Dim mySqlCmd As New SqlClient.SqlCommand
        mySqlCmd.CommandText = SelectCashPayName1Sql(sWhere)
        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            If csmMainNo > 0 Then mySqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)
            If csmNo > 0 Then mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)
            getDT = MyDBTools.DBSQLTool.GetDBTable(mySqlCmd)
            Return getDT
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when there is no row or csmBillFlag is not "1"; only the first row
    ''' is inspected. Otherwise it returns the already-billed, cannot-change message, with the bill
    ''' date when one is stored.
    ''' </summary>
    Public Shared Function CheckBillFlag(ByVal csmYear As Integer, ByVal csmNo As Integer) As String
        Dim csmBillFlag As String = "0"
        Dim outMsg As String = ""

        Dim dt As New DataTable
        dt = SelectCashPayName1DT(csmYear, csmNo)
        If dt.Rows.Count > 0 Then
            csmBillFlag = dt.Rows(0).Item("csmBillFlag").ToString
            If csmBillFlag = "1" Then
                Dim billDate As Date
                Dim csmBillDate As String = ""
                If String.IsNullOrEmpty(dt.Rows(0).Item("csmBillDate").ToString) = False Then
                    Date.TryParse(dt.Rows(0).Item("csmBillDate").ToString, billDate)
                    ' Year minus 1911 with two-digit month and day: 2020, 3, 5 gives "109/03/05".
                    ' The media query instead gives the unpadded form.
                    csmBillDate = (billDate.Year - 1911).ToString & "/" & billDate.Month.ToString("00") & "/" & billDate.Day.ToString("00")
                End If
                outMsg = "本批已入帳。"
                If csmBillDate <> "" Then
                    outMsg += "入帳日期：" & csmBillDate & "。"
                End If
                outMsg += "無法修改或刪除。"
            End If
        End If
        Return outMsg
    End Function
    Private Shared Function UpdateCashPayName1Sql() As String
        Dim strSql As String
        ' Updates every row sharing csmYear and csmMainNo; only these five posting columns change.
        strSql = "UPDATE cashPayName1 " & vbCrLf &
                 "SET csmAccNo=@csmAccNo,csmDate=@csmDate" & vbCrLf &
                 "    ,csmUser=@csmUser,csmBillFlag=@csmBillFlag,csmBillDate=@csmBillDate" & vbCrLf &
                 "WHERE 1=1 AND csmYear=@csmYear AND csmMainNo=@csmMainNo "
        Return strSql
    End Function
    'cashPayName1
    Public Shared Sub UpdateCashPayName1DT(ByVal dt As DataTable)
        ' Only dt's first row is read, and it must have all seven named columns; an empty table
        ' fails at Rows(0) before any SQL runs. Values are sent as text, so the date columns
        ' depend on SQL Server converting them.
        Dim mySqlCmd As New SqlClient.SqlCommand
        mySqlCmd.CommandText = UpdateCashPayName1Sql()
        Try
            mySqlCmd.Parameters.AddWithValue("@csmAccNo", dt.Rows(0).Item("csmAccNo").ToString)
            mySqlCmd.Parameters.AddWithValue("@csmDate", dt.Rows(0).Item("csmDate").ToString)
            ' An empty csmUser or csmBillDate is written as NULL, while an empty csmAccNo or
            ' csmDate goes in as an empty string.
            If String.IsNullOrEmpty(dt.Rows(0).Item("csmUser").ToString) Then
                mySqlCmd.Parameters.AddWithValue("@csmUser", DBNull.Value)
            Else
                mySqlCmd.Parameters.AddWithValue("@csmUser", dt.Rows(0).Item("csmUser").ToString)
            End If
            mySqlCmd.Parameters.AddWithValue("@csmBillFlag", dt.Rows(0).Item("csmBillFlag").ToString)
            If String.IsNullOrEmpty(dt.Rows(0).Item("csmBillDate").ToString) Then
                mySqlCmd.Parameters.AddWithValue("@csmBillDate", DBNull.Value)
            Else
                mySqlCmd.Parameters.AddWithValue("@csmBillDate", dt.Rows(0).Item("csmBillDate").ToString)
            End If
            mySqlCmd.Parameters.AddWithValue("@csmYear", dt.Rows(0).Item("csmYear").ToString)
            mySqlCmd.Parameters.AddWithValue("@csmMainNo", dt.Rows(0).Item("csmMainNo").ToString)
            ' The value GetDBExec returns, if any, is not examined here.
            MyDBTools.DBSQLTool.GetDBExec(mySqlCmd)
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
