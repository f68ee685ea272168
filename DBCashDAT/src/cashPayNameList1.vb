' Builds and runs the SQL for a cash batch's payee list and its one-row summary, and e-mails
' deposit notices from that list. AutoInsertCashPayNameList1DT rebuilds the list rows of one batch
' (csmYear, csmNo) from its cash details and payee bank data, then inserts or refreshes the
' matching cashPayName1 summary, all on the caller's connection and transaction.
' AutoDeleteCashPayNameList1DT removes both the list and the summary. EmailSendBill reads the list
' for a year and main number, mails each row that has an address, and stamps each mailed row with
' the send time. Each public method pairs a private SQL builder with a runner that binds its
' parameters.
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports ToolsFun.MsDbFun
Imports ToolsFun
Imports BL.Message.BIZ


Public Class cashPayNameList1

#Region "cashPayNameList1"
    ''' <summary>
    ''' Returns one script: delete the batch's list rows, re-insert them from the details, then
    ''' write the summary from the rows just inserted. Because the delete runs first, running the
    ''' script again for the same batch replaces the list instead of duplicating it.
    ''' </summary>
    Private Shared Function AutoInsertCashPayNameList1Sql() As String
        Dim strReturn As String = "DELETE FROM cashPayNameList1 WHERE csmYear=@csmYear AND csmNo=@csmNo; " & vbCrLf
        strReturn &= vbCrLf
        strReturn &= vbCrLf
        strReturn &= "INSERT INTO cashPayNameList1 " & vbCrLf
        strReturn &= "			(csmYear,csmMainNo,csmDNo,csmNo,acmYear,acmNo,acvNo " & vbCrLf
        strReturn &= "			,acmNo1,acvNo1,acmNo2,acvNo2 " & vbCrLf
        strReturn &= "			,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1 " & vbCrLf
        strReturn &= "			,payCode,csmPayName " & vbCrLf
        strReturn &= "			,csmEmpNum,csmPayMemo " & vbCrLf
        strReturn &= "			,csmPayCnt " & vbCrLf
        strReturn &= "			,csmEMail,csmPayKind " & vbCrLf
        strReturn &= "			,csmBankNo,csmBankSubNo " & vbCrLf
        strReturn &= "			,csmBankName,csmAccountNo " & vbCrLf
        strReturn &= "			,csmAccountName,csmAccountID " & vbCrLf
        strReturn &= "			,csmAmount " & vbCrLf
        strReturn &= "			,csmFee,csmBillAmount) " & vbCrLf
        ' csmDNo comes from the detail's csmOrderFlag, and payCode and csmEmpNum both hold the
        ' derived empNum. Each detail row counts as one payment with no fee, so csmBillAmount
        ' equals csmAmount.
        strReturn &= "SELECT D1.csmYear,@csmMainNo,D1.csmOrderFlag AS csmDNo,D1.csmNo,D1.acmYear,D1.acmNo,D1.acvNo " & vbCrLf
        strReturn &= "       ,D1.acmNo1,D1.acvNo1,D1.acmNo2,D1.acvNo2 " & vbCrLf
        strReturn &= "       ,D1.acpPayYear,D1.acpPayNo,D1.acvSubNo,D1.acpPayNo1,D1.acvSubNo1 " & vbCrLf
        strReturn &= "       ,D1.empNum AS payCode,PB.paydDepositor AS csmPayName " & vbCrLf
        strReturn &= "       ,D1.empNum AS csmEmpNum,D1.acvMemo AS csmPayMemo " & vbCrLf
        strReturn &= "       ,1 AS csmPayCnt " & vbCrLf
        strReturn &= "       ,PN.payEMail AS csmEMail,D1.csmPayKind " & vbCrLf
        strReturn &= "       ,PB.paydBankNo AS csmBankNo,PB.paydBankSubNo AS csmBankSubNo " & vbCrLf
        strReturn &= "       ,PB.paydBankName AS csmBankName,PB.paydDepositorNo AS csmAccountNo " & vbCrLf
        strReturn &= "       ,PB.paydDepositor AS csmAccountName,PB.paydDepOfID AS csmAccountID " & vbCrLf
        strReturn &= "       ,D1.acvMoney AS csmAmount,0 AS csmFee,D1.acvMoney AS csmBillAmount " & vbCrLf
        strReturn &= "FROM " & vbCrLf
        strReturn &= "( " & vbCrLf
        strReturn &= "	SELECT CD1.* " & vbCrLf
        ' The memo falls back from the voucher to the pay record. The amount uses acvPassMoney
        ' when present, else acvMoney; e.g. acvPassMoney NULL and acvMoney 1200 gives 1200.
        strReturn &= "	       ,ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo " & vbCrLf
        strReturn &= "		   ,ISNULL(PV.acvPassMoney,PV.acvMoney) AS acvMoney " & vbCrLf
        strReturn &= "		   ,M.acmKidNum " & vbCrLf
        ' The payee code depends on acmKidNum: Taxi reads actTaxi, Study reads actStudy, Fee1 and
        ' Fee2 read actFee, and Trl1 reads actPayTrl, each taking the first row with the same
        ' year, number and pay keys. Any other kind gives an empty string, and a missing row gives
        ' NULL; either finds no payee below.
        strReturn &= "		   ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 sPersonalNo FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbCrLf
        strReturn &= "				  WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 sPersonalNo FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbCrLf
        strReturn &= "				  WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 sPersonalNo FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbCrLf
        strReturn &= "				  WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpCode FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbCrLf
        strReturn &= "				  ELSE '' END) AS empNum " & vbCrLf
        strReturn &= "	FROM cashMain1 CM1 INNER JOIN cashDtl1 CD1 " & vbCrLf
        strReturn &= "	  ON CM1.csmYear=CD1.csmYear AND CM1.csmNo=CD1.csmNo " & vbCrLf
        strReturn &= "	LEFT JOIN actPayVisa PV ON CD1.acmYear=PV.acmYear AND CD1.acmNo=PV.acmNo AND CD1.acvNo=PV.acvNo   " & vbCrLf
        strReturn &= "		 AND CD1.acmNo1=PV.acmNo1 AND CD1.acvNo1=PV.acvNo1  " & vbCrLf
        strReturn &= "		 AND CD1.acmNo2=PV.acmNo2 AND CD1.acvNo2=PV.acvNo2  " & vbCrLf
        strReturn &= "		 AND CD1.acpPayYear=PV.acpPayYear AND CD1.acpPayNo=PV.acpPayNo AND CD1.acvSubNo=PV.acvSubNo  " & vbCrLf
        ' actPay is inner-joined on actPayVisa columns, so a detail row with no matching
        ' actPayVisa row has NULL keys here and is left out of the list. acmNoPrv, when set,
        ' replaces acmNo for the pay and main lookups.
        strReturn &= "	INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo  " & vbCrLf
        strReturn &= "	LEFT JOIN (actMain M LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear AND M.acmNo=M1.acmNo)  " & vbCrLf
        ' When an actMain1 row exists its keys are matched, including acmNo1; otherwise actMain's
        ' keys are used with acmNo1 expected to be 0.
        strReturn &= "	  ON PV.acmYear=ISNULL(M1.acmYear,M.acmYear) AND ISNULL(PV.acmNoPrv,PV.acmNo)=ISNULL(M1.acmNo,M.acmNo) AND PV.acmNo1=ISNULL(M1.acmNo1,0)  " & vbCrLf
        strReturn &= "	WHERE 1=1 " & vbCrLf
        strReturn &= "	  AND CM1.csmYear=@csmYear " & vbCrLf
        strReturn &= "	  AND CM1.csmNo=@csmNo " & vbCrLf
        strReturn &= ") D1 " & vbCrLf
        ' The payee view is left-joined, so a row whose empNum has no payee is still inserted,
        ' with NULL name, e-mail and bank fields. A payee with several bank rows yields one list
        ' row per bank row.
        strReturn &= "LEFT JOIN (vw_basPayName PN INNER JOIN vw_basPayBank PB ON PN.payCode=PB.payCode) " & vbCrLf
        strReturn &= "  ON D1.empNum=PN.payCode; " & vbCrLf
        strReturn &= vbCrLf
        strReturn &= vbCrLf
        strReturn &= "--DELETE FROM cashPayName1 WHERE csmYear=@csmYear AND csmNo=@csmNo; " & vbCrLf
        strReturn &= vbCrLf
        strReturn &= vbCrLf
        strReturn &= "DECLARE @Cnt int " & vbCrLf
        ' Insert-or-update keeps one cashPayName1 row per batch. E.g. list rows of 100, 200 and
        ' 300 give csmCount 3, csmAmount 600, csmFee 0 and csmBillAmount 600; with no list rows
        ' the count is 0 and the sums are NULL.
        strReturn &= "SET @Cnt=(SELECT COUNT(*) FROM cashPayName1 WHERE csmYear=@csmYear AND csmNo=@csmNo)" & vbCrLf
        strReturn &= "IF @Cnt = 0 " & vbCrLf
        strReturn &= "    INSERT INTO cashPayName1 " & vbCrLf
        strReturn &= "    (csmYear,csmMainNo,csmNo,csmBatchNo " & vbCrLf
        strReturn &= "     ,csmCount,csmAmount,csmFee,csmBillAmount,csmPayNameKind,csmPayNameDesc " & vbCrLf
        strReturn &= "     ,CreateUser,CreateDTime) " & vbCrLf
        strReturn &= "    SELECT CM1.csmYear,@csmMainNo,CM1.csmNo,CM1.csmBatchNo " & vbCrLf
        strReturn &= "           ,(SELECT COUNT(*) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=CM1.csmYear AND PL1.csmNo=CM1.csmNo) AS csmCount " & vbCrLf
        strReturn &= "           ,(SELECT SUM(csmAmount) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=CM1.csmYear AND PL1.csmNo=CM1.csmNo) AS csmAmount " & vbCrLf
        strReturn &= "           ,(SELECT SUM(csmFee) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=CM1.csmYear AND PL1.csmNo=CM1.csmNo) AS csmFee " & vbCrLf
        strReturn &= "           ,(SELECT SUM(csmBillAmount) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=CM1.csmYear AND PL1.csmNo=CM1.csmNo) AS csmBillAmount " & vbCrLf
        strReturn &= "           ,@csmPayNameKind " & vbCrLf
        ' A new summary takes its description from the batch memo and its creator from cashMain1.
        ' The update branch refreshes only the count, the sums and csmPayNameKind.
        strReturn &= "           ,CM1.csmMemo " & vbCrLf
        strReturn &= "           ,CM1.CreateUser,CM1.CreateDTime" & vbCrLf
        strReturn &= "    FROM cashMain1 CM1 " & vbCrLf
        strReturn &= "    WHERE CM1.csmYear=@csmYear AND CM1.csmNo=@csmNo " & vbCrLf
        strReturn &= "ELSE " & vbCrLf
        strReturn &= "    UPDATE cashPayName1 " & vbCrLf
        strReturn &= "    SET csmCount=(SELECT COUNT(*) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=@csmYear AND PL1.csmNo=@csmNo) " & vbCrLf
        strReturn &= "        ,csmAmount=(SELECT SUM(csmAmount) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=@csmYear AND PL1.csmNo=@csmNo) " & vbCrLf
        strReturn &= "        ,csmFee=(SELECT SUM(csmFee) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=@csmYear AND PL1.csmNo=@csmNo) " & vbCrLf
        strReturn &= "        ,csmBillAmount=(SELECT SUM(csmBillAmount) FROM cashPayNameList1 PL1 WHERE PL1.csmYear=@csmYear AND PL1.csmNo=@csmNo) " & vbCrLf
        strReturn &= "        ,csmPayNameKind=@csmPayNameKind " & vbCrLf
        strReturn &= "    -- Fix：UPDATE cashPayName1 沒有加 WHERE 條件，造成所有資料被更新 " & vbCrLf
        strReturn &= "    WHERE 1=1 " & vbCrLf
        strReturn &= "      AND csmYear=@csmYear AND csmNo=@csmNo " & vbCrLf
        Return strReturn
    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction, so the list and summary changes commit or roll back
    ''' with the caller's other work. csmMainNo is written to every list row and, on first insert,
    ''' to the summary.
    ''' </summary>
    Public Shared Sub AutoInsertCashPayNameList1DT(ByVal csmYear As Integer, ByVal csmNo As Integer _
                                                    , ByVal csmMainNo As Integer, ByVal csmPayNameKind As String _
                                                    , ByVal conn As SqlConnection, ByVal tran As SqlTransaction)

        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = AutoInsertCashPayNameList1Sql()
        cmdTemp.Connection = conn
        cmdTemp.Transaction = tran
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmNo", csmNo)
            cmdTemp.Parameters.AddWithValue("@csmMainNo", csmMainNo)
            cmdTemp.Parameters.AddWithValue("@csmPayNameKind", csmPayNameKind)
            MsDbFun.GetDbExec(cmdTemp, conn, tran, -1)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes the batch's list rows and its summary row in one command.
    ''' </summary>
    Private Shared Function AutoDeleteCashPayNameList1Sql() As String
        Dim strReturn As String = "DELETE FROM cashPayNameList1 WHERE csmYear=@csmYear AND csmNo=@csmNo; " & vbCrLf
        strReturn &= "DELETE FROM cashPayName1  WHERE csmYear=@csmYear AND csmNo=@csmNo "
        Return strReturn
    End Function
    Public Shared Sub AutoDeleteCashPayNameList1DT(ByVal csmYear As Integer, ByVal csmNo As Integer _
                                                    , ByVal conn As SqlConnection, ByVal tran As SqlTransaction)
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = AutoDeleteCashPayNameList1Sql()
        cmdTemp.Connection = conn
        cmdTemp.Transaction = tran
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmNo", csmNo)
            MsDbFun.GetDbExec(cmdTemp, conn, tran, -1)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' strWhereTxt is appended after WHERE 1=1, so it must be empty or start with AND, e.g. " AND
    ''' csmNo=5"; an empty string selects every row.
    ''' </summary>
    Private Shared Function SelectCashPayNameList1Sql(ByVal strWhereTxt As String) As String
        Dim strReturn As String = "SELECT * " & vbCrLf
        strReturn &= "FROM cashPayNameList1 " & vbCrLf
        strReturn &= "WHERE 1=1 " & vbCrLf
        strReturn &= strWhereTxt
        Return strReturn
    End Function
    ''' <summary>
    ''' No parameters are bound and no connection is set here, so the condition text must carry its
    ''' own values.
    ''' </summary>
    Public Shared Function SelectCashPayNameList1DT(ByVal strWhereTxt As String) As DataTable
        Dim dtReturn As New DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = SelectCashPayNameList1Sql(strWhereTxt)
        Try
            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    '檢查本維護中是否已有維護同款同人，有的話要賦予相同的Main No
    Public Shared Function SelectCsmMainNoVal(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal conn As SqlConnection _
                                           , ByVal tran As SqlTransaction) As Integer
        ' Returns the csmMainNo of the batch's first list row. It returns 0 when the batch has no
        ' list rows or the value does not parse. The read runs in the caller's transaction, so it
        ' sees rows written earlier in that transaction.
        Dim strWhere As String = ""
        strWhere &= "  AND csmYear=@csmYear AND csmNo=@csmNo "

        Dim dtReturn As New DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = SelectCashPayNameList1Sql(strWhere)
        cmdTemp.Connection = conn
        cmdTemp.Transaction = tran
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmNo", csmNo)
            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Dim intVal As Integer = 0
            If dtReturn.Rows.Count > 0 Then
                Integer.TryParse(dtReturn.Rows(0).Item("csmMainNo").ToString, intVal)
            End If
            Return intVal
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Rows are matched by year, main number and csmDNo, not by csmNo, so every list row under that
    ''' main number with the same csmDNo gets the same send date.
    ''' </summary>
    Private Shared Function UpdateEmailSendDateSql() As String
        Dim strReturn As String = "UPDATE cashPayNameList1 " & vbCrLf
        strReturn &= "   SET csmEmailSendDate=@csmEmailSendDate " & vbCrLf
        strReturn &= " WHERE csmYear=@csmYear AND csmMainNo=@csmMainNo AND csmDNo=@csmDNo " & vbCrLf
        Return strReturn
    End Function
    ''' <summary>
    ''' No connection or transaction is set on the command, so the stamp is not part of any caller's
    ''' transaction.
    ''' </summary>
    Private Shared Sub UpdateEmailSendDateDT(ByVal csmEmailSendDate As Date, ByVal csmYear As Integer, ByVal csmMainNo As Integer, ByVal csmDNo As Integer)
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = UpdateEmailSendDateSql()
        Try
            cmdTemp.Parameters.AddWithValue("@csmEmailSendDate", csmEmailSendDate)
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmMainNo", csmMainNo)
            cmdTemp.Parameters.AddWithValue("@csmDNo", csmDNo)
            MyDBTools.DBSQLTool.GetDBExec(cmdTemp)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' The summary is joined by year, main number and batch number. So when several batches share
    ''' a main number, each list row appears once, with its own batch's summary.
    ''' </summary>
    Private Shared Function GetEmailListSql() As String
        Dim strReturn As String = "SELECT PNL1.* " & vbCrLf
        strReturn &= "       ,PN1.csmBillFlag,PN1.csmBillDate " & vbCrLf
        strReturn &= "       ,PN1.csmBatchNo " & vbCrLf
        strReturn &= "       ,(SELECT empName FROM basEmployee WHERE empNum=PNL1.csmEmpNum) AS empName " & vbCrLf
        ' sendFlag is '0' while no send date is stored and '1' once UpdateEmailSendDateDT has
        ' stamped the row.
        strReturn &= "       ,(CASE ISNULL(PNL1.csmEMailSendDate,'') WHEN '' THEN '0' ELSE '1' END) AS sendFlag " & vbCrLf
        strReturn &= "FROM cashPayNameList1 PNL1 INNER JOIN cashPayName1 PN1 " & vbCrLf
        ' The join key is year, main number and csmNo, so each list row meets the summary of its
        ' own batch.
        strReturn &= "  ON PNL1.csmYear=PN1.csmYear AND PNL1.csmMainNo=PN1.csmMainNo AND PNL1.csmNo=PN1.csmNo " & vbCrLf
        strReturn &= "WHERE PNL1.csmYear=@csmYear AND PNL1.csmMainNo=@csmMainNo " & vbCrLf
        Return strReturn
    End Function
    ''' <summary>
    ''' Declared without an As clause, so the table comes back as Object and the caller casts it.
    ''' </summary>
    Private Shared Function GetEmailListDT(ByVal csmYear As Integer, ByVal csmMainNo As Integer)
        Dim dtReturn As New DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = GetEmailListSql()
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmMainNo", csmMainNo)
            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string unless a message is set: no rows, bill flag not "1", or a failed
    ''' send. Year, main number, bill flag and bill date are read from the first row only and apply
    ''' to all rows.
    ''' </summary>
    Public Shared Function EmailSendBill(ByVal dt As DataTable, ByVal ReSend As String) As String
        Dim ErrMsg As String = ""
        If dt.Rows.Count > 0 Then
            Dim csmYear As Integer = 0
            Dim csmMainNo As Integer = 0
            Dim csmBillFlag As String = ""
            Dim csmBillDate As Date
            Dim csmBillDateTxt As String = ""
            Dim empMail As String = ""
            Dim empName As String = ""
            Dim empMemo As String = ""
            Dim empBillAmount As Double = 0
            Dim sendEmailDate As Date
            Dim sendFlag As String = ""

            Integer.TryParse(dt.Rows(0).Item("csmYear").ToString, csmYear)
            Integer.TryParse(dt.Rows(0).Item("csmMainNo").ToString, csmMainNo)
            csmBillFlag = dt.Rows(0).Item("csmBillFlag").ToString
            If Not String.IsNullOrEmpty(dt.Rows(0).Item("csmBillDate").ToString) Then
                Date.TryParse(dt.Rows(0).Item("csmBillDate").ToString, csmBillDate)
                ' Shifts the year back by 1911 and pads month and day, e.g. 2024-03-05 becomes
                ' "113/03/05". With no bill date, the mail shows an empty date.
                csmBillDateTxt = (Year(csmBillDate) - 1911).ToString & "/" & Month(csmBillDate).ToString("00") & "/" & Day(csmBillDate).ToString("00")
            End If
            ' An empty flag and any flag other than "1" both return the same not-yet-booked
            ' message, and nothing is mailed.
            If Not String.IsNullOrEmpty(csmBillFlag) Then
                If csmBillFlag = "1" Then
                    Dim csmDNo As Integer = 0
                    For Each rowTemp As DataRow In dt.Rows
                        If Not String.IsNullOrEmpty(rowTemp.Item("csmEMail").ToString) Then

                            '檢查是否要發送
                            sendFlag = rowTemp.Item("sendFlag").ToString
                            ' A row is mailed when ReSend is "1" or its sendFlag is not "1". So
                            ' already-stamped rows are skipped only when ReSend is not "1".
                            If Not (ReSend = "1" OrElse sendFlag = "1") OrElse ReSend = "1" Then
                            Else
                                Continue For
                            End If

                            ' csmDNo keys the send-date stamp and is 0 when the value does not
                            ' parse.
                            Integer.TryParse(rowTemp.Item("csmDNo").ToString, csmDNo)

                            empMail = rowTemp.Item("csmEMail").ToString
                            empName = rowTemp.Item("empName").ToString
                            empMemo = rowTemp.Item("csmPayMemo").ToString
                            ' The total line uses thousands separators, e.g. 12345 shows as
                            ' "12,345".
                            Double.TryParse(rowTemp.Item("csmBillAmount"), empBillAmount)

                            Try
                            Dim To_addresses As New List(Of Net.Mail.MailAddress)
                            Dim newTo As New Net.Mail.MailAddress(empMail, empName)
                            To_addresses.Add(newTo)
                            Dim strContent As String = "<html><body><p>" & empName & " 先生/小姐 您好：</p>" & _
                                "<p>傳送匯款通知：" & empMemo & "</p>" & _
                                "<p>總計：" & empBillAmount.ToString("#,#") & "元</p>" & _
                                "<p>撥存日期：" & csmBillDateTxt & "</p>" & _
                                "<p>◎請於撥存日期下午3時30分後盡速補登存簿，確認款項是否已匯入您的帳戶</p></body></html>"
                                BLMail.SendMail(To_addresses, "費用入帳通知單", strContent)

                                '回填寄信日期
                                Try
                                    sendEmailDate = Date.Now
                                    UpdateEmailSendDateDT(sendEmailDate, csmYear, csmMainNo, csmDNo)
                                Catch ex As Exception
                                    WebMsgFun.Show("回填寄信日期發生錯誤!" & ex.Message)
                                End Try

                            Catch ex As Exception
                                ' A send failure is shown and sets ErrMsg, but the loop goes on
                                ' with the remaining rows.
                                WebMsgFun.Show("通知受款人發生錯誤!" & ex.Message)
                                ErrMsg = "發送通知失敗。"
                            End Try
                        End If
                    Next
                Else
                    ErrMsg = "尚未完成入帳，無法發入帳通知。請先打勾「已完成入帳」。"
                End If
            Else
                ErrMsg = "尚未完成入帳，無法發入帳通知。請先打勾「已完成入帳」。"
            End If


        Else
            ErrMsg = "無資料。"
        End If
        Return ErrMsg
    End Function

    ''' <summary>
    ''' Loads the list for one year and main number, then hands it to the row-based overload; ReSend
    ''' "1" mails every row with an address again.
    ''' </summary>
    Public Shared Function EmailSendBill(ByVal csmYear As Integer, ByVal csmMainNo As Integer, ByVal ReSend As String) As String
        Dim retVal As String = ""

        Dim dtList As New DataTable
        dtList = DirectCast(GetEmailListDT(csmYear, csmMainNo), DataTable)

        retVal = EmailSendBill(dtList, ReSend)

        Return retVal
    End Function

End Class
