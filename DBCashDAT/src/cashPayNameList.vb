' Keeps a per-document payee list in step with cash-out documents: it rebuilds cashPayNameList
' rows and a cashPayName header for one csmYear/csmNo, deletes them, reads back their csmMainNo,
' prunes list rows whose detail line is gone, and reports from cashPayNameList1/cashPayName1 with
' optional filters. Each private function only returns SQL text. Its public partner binds the
' parameters and runs that SQL through the shared MyDBTools helpers. Write methods take the
' caller's connection and transaction, so their deletes and inserts commit or roll back with the
' caller's own work. The class keeps no state between calls.
Imports System.Data.SqlClient
Imports ToolsFun
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

Public Class cashPayNameList

#Region "自動新增-付款唯一名單檔"
    Private Shared Function AutoInsertCashPayNameListSql() As String
        Dim xSql As String
        '自動新增付款唯一名單檔
        xSql = "DELETE FROM cashPayNameList WHERE csmYear=@csmYear AND csmNo=@csmNo; " & vbCrLf & _
               "INSERT INTO cashPayNameList " & vbCrLf & _
               "			(csmYear,csmMainNo " & vbCrLf & _
               "           ,csmDNo " & vbCrLf & _
               "           ,csmNo,acmYear,acmNo,acvNo " & vbCrLf & _
               "			,acmNo1,acvNo1,acmNo2,acvNo2 " & vbCrLf & _
               "			,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1 " & vbCrLf & _
               "			,payCode,csmPayName " & vbCrLf & _
               "			,csmEmpNum,csmPayMemo " & vbCrLf & _
               "			,csmPayCnt " & vbCrLf & _
               "			,csmEMail,csmPayKind " & vbCrLf & _
               "			,csmBankNo,csmBankSubNo " & vbCrLf & _
               "			,csmBankName,csmAccountNo " & vbCrLf & _
               "			,csmAccountName,csmAccountID " & vbCrLf & _
               "			,csmAmount " & vbCrLf & _
               "			,csmFee,csmBillAmount) " & vbCrLf & _
               "SELECT D1.csmYear,@csmMainNo " & vbCrLf & _
               "       ,D1.csmOrderFlag AS csmDNo " & vbCrLf & _
               "       ,D1.csmNo,D1.acmYear,D1.acmNo,D1.acvNo " & vbCrLf & _
               "       ,D1.acmNo1,D1.acvNo1,D1.acmNo2,D1.acvNo2 " & vbCrLf & _
               "       ,D1.acpPayYear,D1.acpPayNo,D1.acvSubNo,D1.acpPayNo1,D1.acvSubNo1 " & vbCrLf & _
               "       ,PB.payCode AS payCode,ISNULL(PB.paydDepositor,D1.acpPayName) AS csmPayName  " & vbCrLf & _
               "       ,NULL AS csmEmpNum,D1.acvMemo AS csmPayMemo " & vbCrLf & _
               "       ,1 AS csmPayCnt " & vbCrLf & _
               "       ,PN.payEMail AS csmEMail,D1.csmPayKind " & vbCrLf & _
               "       ,PB.paydBankNo AS csmBankNo,PB.paydBankSubNo AS csmBankSubNo " & vbCrLf & _
               "       ,PB.paydBankName AS csmBankName,PB.paydDepositorNo AS csmAccountNo " & vbCrLf & _
               "       ,PB.paydDepositor AS csmAccountName,PB.paydDepOfID AS csmAccountID " & vbCrLf & _
               "       ,D1.acvMoney AS csmAmount,0 AS csmFee,D1.acvMoney AS csmBillAmount " & vbCrLf & _
               "FROM " & vbCrLf & _
               "( " & vbCrLf & _
               "	SELECT CD.* " & vbCrLf & _
               "	       ,ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo " & vbCrLf & _
               "		   ,ISNULL(PV.acvPassMoney,PV.acvMoney) AS acvMoney " & vbCrLf & _
               "		   ,M.acmKidNum " & vbCrLf & _
               "          ,P.acpPayName AS acpPayName " & vbCrLf & _
               "	FROM cashMain CM INNER JOIN cashDtl CD " & vbCrLf & _
               "	  ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo " & vbCrLf & _
               "	LEFT JOIN actPayVisa PV ON CD.acmYear=PV.acmYear AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo   " & vbCrLf & _
               "		 AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1  " & vbCrLf & _
               "		 AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2  " & vbCrLf & _
               "		 AND CD.acpPayYear=PV.acpPayYear AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo  " & vbCrLf & _
               "	INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo  " & vbCrLf & _
               "	LEFT JOIN (actMain M LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear AND M.acmNo=M1.acmNo)  " & vbCrLf & _
               "	  ON PV.acmYear=ISNULL(M1.acmYear,M.acmYear) AND ISNULL(PV.acmNoPrv,PV.acmNo)=ISNULL(M1.acmNo,M.acmNo) AND PV.acmNo1=ISNULL(M1.acmNo1,0)  " & vbCrLf & _
               "	WHERE 1=1 " & vbCrLf & _
               "	  AND CM.csmYear=@csmYear " & vbCrLf & _
               "	  AND CM.csmNo=@csmNo " & vbCrLf & _
               ") D1 " & vbCrLf & _
               "LEFT JOIN (basPayName PN INNER JOIN basPayBank PB ON PN.payCode=PB.payCode) " & vbCrLf & _
               "  ON D1.acpPayName=PN.payName; " & vbCrLf & _
               "DELETE FROM cashPayName WHERE csmYear=@csmYear AND csmNo=@csmNo; " & vbCrLf & _
               "INSERT INTO cashPayName " & vbCrLf & _
               "(csmYear,csmMainNo,csmNo " & vbCrLf & _
               " ,csmPayNameDesc,csmUser,csmDTime) " & vbCrLf & _
               "SELECT CM.csmYear,@csmMainNo,CM.csmNo " & vbCrLf & _
               "       ,CM.csmMemo,CM.CreateUser,CM.CreateDTime " & vbCrLf & _
               "FROM cashMain CM " & vbCrLf & _
               "WHERE CM.csmYear=@csmYear AND CM.csmNo=@csmNo " & vbCrLf
        Return xSql
    End Function
    ''' <summary>
    ''' The caller chooses csmMainNo; every inserted list and header row gets that value. Typically
    ''' it comes from SelectCsmMainNoVal, so a rebuild keeps the number an earlier run stored. Both
    ''' delete/insert pairs run as one command inside the caller's transaction, so a rollback
    ''' restores the old rows.
    ''' </summary>
    Public Shared Sub AutoInsertCashPayNameListDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal csmMainNo As Integer, ByVal conn As SqlConnection, ByVal tran As SqlTransaction)
        Dim mySql As String
        Dim mySqlCmd As New SqlCommand

        mySql = AutoInsertCashPayNameListSql()

        mySqlCmd.CommandText = mySql
        mySqlCmd.Connection = conn
        mySqlCmd.Transaction = tran

        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)
            mySqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)

            ' The catch below rethrows the original exception unchanged, so the caller decides
            ' whether to roll back the transaction.
            GetDbExec(mySqlCmd, conn, tran, -1)
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#Region "自動刪除-付款唯一名單檔"
    ''' <summary>
    ''' Deletes by csmYear/csmNo alone, whatever csmMainNo the rows carry, from both the list and
    ''' its header.
    ''' </summary>
    Private Shared Function AutoDeleteCashPayNameListSql() As String
        Dim xSql As String
        '自動刪除付款唯一名單檔
        xSql = "DELETE FROM cashPayNameList WHERE csmYear=@csmYear AND csmNo=@csmNo ;" & vbCrLf & _
               "DELETE FROM cashPayName WHERE csmYear=@csmYear AND csmNo=@csmNo "
        Return xSql
    End Function
    ''' <summary>
    ''' 出款單號付款人名單
    ''' </summary>
    ''' <param name="parCsmBatchNo">製表批號</param>
    ''' <param name="parCreateSDTime">製表起日</param>
    ''' <param name="parCreateEDTime">製表迄日</param>
    ''' <param name="parPayCode">付款人代號</param>
    Private Shared Function GetCashPayNameListSql(ByVal parCsmBatchNo As String, parCreateSDTime As String, parCreateEDTime As String, parPayCode As String) As String
        Dim xSql As String = " SELECT " & vbCrLf
        xSql += " (CASE ISNULL(csmBillFlag,'') WHEN '1' THEN '已入帳' ELSE '已報銷' END) AS cmsStatus ,"
        xSql += "m.csmBatchNo ,L.csmYear, L.csmMainNo, " & vbCrLf
        xSql += " L.csmNo, csmDNo, " & vbCrLf
        xSql += " acmYear, acmNo, acvNo, " & vbCrLf
        xSql += " acmNo1, acvNo1,  " & vbCrLf
        xSql += " acmNo2, acvNo2, " & vbCrLf
        xSql += " acpPayYear, acpPayNo, " & vbCrLf
        xSql += " acvSubNo, acpPayNo1, acvSubNo1, " & vbCrLf
        xSql += " payCode, csmPayName, " & vbCrLf
        ' Style 111 formats the send date as yyyy/mm/dd text.
        xSql += " csmEMail,convert(varchar(10),csmEMailSendDate,111) as csmEMailSendDate, " & vbCrLf
        ' sendFlag is '0' when csmEMailSendDate is null and '1' for a real send date.
        xSql += " (CASE ISNULL(csmEMailSendDate,'') WHEN '' THEN '0' ELSE '1' END) AS [sendFlag], " & vbCrLf
        xSql += " L.csmBankNo, csmBankSubNo, csmBankName, " & vbCrLf
        xSql += " csmAccountNo, csmAccountName, csmAccountID, " & vbCrLf
        xSql += " csmEmpNum, " & vbCrLf
        xSql += " csmPayMemo, csmPaySubMemo," & vbCrLf
        xSql += " csmPayCnt, L.csmAmount, L.csmFee, L.csmBillAmount, " & vbCrLf
        xSql += " csmAccYear, csmAccMainNo, " & vbCrLf
        xSql += " csmAccVouKind, csmAccPayeeOrderNo, " & vbCrLf
        xSql += " csmPayKind, L.csmCheckNo " & vbCrLf
        xSql += " FROM [cashPayNameList1] L left join cashPayName1 M on m.csmYear =L.csmYear and m.csmMainNo =L.csmMainNo and m.csmNo =L.csmNo " & vbCrLf
        xSql += " WHERE (L.[csmYear] = @parCsmYear) " & vbCrLf
        If parCsmBatchNo <> "" Then
            xSql += " AND M.csmBatchNo = @parCsmBatchNo "
        End If
        If parCreateSDTime <> "" Then
            ' The bounds are passed as strings. Both are inclusive: the end bound takes in the
            ' whole end day, whatever time of day CreateDTime holds.
            xSql += " AND M.CreateDTime >= @parCreateSDTime "
        End If
        If parCreateEDTime <> "" Then
            ' The end string is cast to DATE, which drops any time part. One day is then added, so
            ' end day D becomes "before the start of D+1".
            xSql += " AND M.CreateDTime < DATEADD(DAY,1,CAST(@parCreateEDTime AS DATE)) "
        End If
        If parPayCode <> "" Then
            xSql += " AND L.payCode = @parPayCode "
        End If
        Return xSql
    End Function
    ''' <summary>
    ''' 自動刪除付款唯一名單檔
    ''' </summary>
    Public Shared Sub AutoDeleteCashPayNameListDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal conn As SqlConnection, ByVal tran As SqlTransaction)
        Dim mySql As String
        Dim mySqlCmd As New SqlCommand

        mySql = AutoDeleteCashPayNameListSql()
        mySqlCmd.CommandText = mySql
        mySqlCmd.Connection = conn
        mySqlCmd.Transaction = tran

        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)

            GetDbExec(mySqlCmd, conn, tran, -1)
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#Region "取得相同資料的MainNo"
    Private Shared Function SelectCsmMainNoSql() As String
        '取得已存在資訊
        Dim xSql As String
        xSql = "SELECT * FROM cashPayNameList WHERE csmYear=@csmYear AND csmNo=@csmNo "
        Return xSql
    End Function
    ''' <summary>
    ''' Returns csmMainNo from the first list row of the document. It returns 0 when the document
    ''' has no rows, or when the value does not parse as an integer, since TryParse then sets
    ''' xMainNo to 0. The query has no ORDER BY, but rows written by AutoInsertCashPayNameListDT for
    ''' one document all share one csmMainNo, so any row gives the same answer. Example: a document
    ''' whose rows were built with csmMainNo 7 returns 7, and one never built returns 0.
    ''' </summary>
    Public Shared Function SelectCsmMainNoVal(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal conn As SqlConnection, ByVal tran As SqlTransaction) As Integer
        Dim mySql As String
        Dim mySqlCmd As New SqlCommand
        Dim myDt As New DataTable

        mySql = SelectCsmMainNoSql()
        mySqlCmd.CommandText = mySql
        mySqlCmd.Connection = conn
        mySqlCmd.Transaction = tran

        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)
            myDt = MyDBTools.DBSQLTool.GetDBTable(mySqlCmd)

            Dim xMainNo As Integer = 0
            If myDt.Rows.Count > 0 Then
                Integer.TryParse(myDt.Rows(0)("csmMainNo").ToString, xMainNo)
            End If
            Return xMainNo
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "刪除已修改老舊資料"
    ''' <summary>
    ''' The RIGHT JOIN keeps every list row. D.csmNo IS NULL then picks those with no cashDtl row
    ''' matching on all key columns, which covers detail lines deleted or re-keyed since the list
    ''' was built. A list row with a null key column never matches under equality, so it is deleted
    ''' too. Only rows of the given year, main number and document are touched.
    ''' </summary>
    Private Shared Function DeleteModifyCashPayNameListSql() As String
        Dim xSql As String
        xSql = " " & vbCrLf & _
               "DELETE P " & vbCrLf & _
               "--SELECT *  " & vbCrLf & _
               "FROM dbo.cashDtl D " & vbCrLf & _
               "RIGHT JOIN dbo.cashPayNameList P ON P.csmYear=D.csmYear AND P.csmNo=D.csmNo " & vbCrLf & _
               "    AND P.acmYear=D.acmYear AND P.acmNo = D.acmNo AND P.acvNo = D.acvNo AND P.acmNo1 = D.acmNo1 AND P.acvNo1 = D.acvNo1 " & vbCrLf & _
               "    AND P.acmNo2 = D.acmNo2 AND P.acvNo2 = D.acvNo2  " & vbCrLf & _
               "    AND P.acpPayYear = D.acpPayYear AND P.acpPayNo = D.acpPayNo  " & vbCrLf & _
               "    AND P.acvSubNo = D.acvSubNo AND P.acpPayNo1 = D.acpPayNo1 AND P.acvSubNo1 = D.acvSubNo1 " & vbCrLf & _
               "WHERE 1=1 " & vbCrLf & _
               "AND D.csmNo IS NULL " & vbCrLf & _
               "AND P.csmYear=@csmYear " & vbCrLf & _
               "AND P.csmMainNo=@csmMainNo " & vbCrLf & _
               "AND P.csmNo=@csmNo " & vbCrLf & _
               " " & vbCrLf
        Return xSql
    End Function
    ''' <summary>
    ''' Prunes stale list rows of one document without rebuilding the rest. This keeps the rows that
    ''' still match a detail line, along with any later edits to them, such as email send dates. The
    ''' work runs in the caller's transaction.
    ''' </summary>
    Public Shared Sub DeleteModifyCashPayNameListDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal csmMainNo As Integer, ByVal conn As SqlConnection, ByVal tran As SqlTransaction)
        Dim mySql As String
        Dim mySqlCmd As New SqlCommand

        mySql = DeleteModifyCashPayNameListSql()
        mySqlCmd.CommandText = mySql
        mySqlCmd.Connection = conn
        mySqlCmd.Transaction = tran

        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmNo", csmNo)
            mySqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)

            GetDbExec(mySqlCmd, conn, tran, -1)
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' 出款單號付款人名單
    ''' </summary>
    ''' <param name="parCsmBatchNo">製表批號</param>
    ''' <param name="parCreateSDTime">製表起日</param>
    ''' <param name="parCreateEDTime">製表迄日</param>
    ''' <param name="parPayCode">付款人代號</param>
    Public Shared Function GetCashPayNameListDT(ByVal parCsmYear As Integer, ByVal parCsmBatchNo As String, parCreateSDTime As String, parCreateEDTime As String, parPayCode As String,
                                                    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' @parCsmYear is always bound. The other parameters are bound only under the same
        ' non-empty tests that GetCashPayNameListSql uses to add their clauses. The date bounds go
        ' in as NVarChar text, and SQL Server converts them when comparing with CreateDTime.
        Dim xParameters As New ParameterCollection
        xParameters.Add(GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
        If parCsmBatchNo <> "" Then
            xParameters.Add(GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.NVarChar))
        End If
        If parCreateSDTime <> "" Then
            xParameters.Add(GetSqlParameter("@parCreateSDTime", parCreateSDTime, SqlDbType.NVarChar))
        End If
        If parCreateEDTime <> "" Then
            xParameters.Add(GetSqlParameter("@parCreateEDTime", parCreateEDTime, SqlDbType.NVarChar))
        End If
        If parPayCode <> "" Then
            xParameters.Add(GetSqlParameter("@parPayCode", parPayCode, SqlDbType.NVarChar))
        End If

        Try
            Dim xSql As String = GetCashPayNameListSql(parCsmBatchNo, parCreateSDTime, parCreateEDTime, parPayCode)
            ' CreateSqlCommand receives the optional command, connection and transaction, so the
            ' read can join work the caller already has open.
            Return GetDBTable(CreateSqlCommand(xSql, xParameters, parSqlCm, parSqlCn, parSqlTrans))
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed only when no transaction was passed. Under a transaction it
            ' stays open, so the caller can keep issuing commands and commit later. This runs
            ' after both success and failure.
            If parSqlTrans Is Nothing Then
                CloseCn(parSqlCn)
            End If
        End Try
    End Function
End Class
