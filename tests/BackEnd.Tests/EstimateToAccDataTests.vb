Imports DB.ActToOldAcc.BIZ

''' <summary>
''' Part 002: sending subsidy estimates (cysalinEstimate) and payment lines (actPayVisa) to the
''' accounting database's yearly Y113_ voucher tables (catalog AccSys), and taking them back.
''' Keys: cysalinApplyNo and acmNo 2001..2999.
''' </summary>
<Collection("Database")>
Public Class EstimateToAccDataTests
    ''' <summary>
    ''' Joined with a suffix such as _VisaMain or _AccExch, this gives a three-part table name in
    ''' the AccSys catalog, so checks on the accounting tables run over the same connection string
    ''' as the checks on the local tables.
    ''' </summary>
    Private Const Acc As String = "AccSys.dbo.Y113"
    ''' <summary>
    ''' Shared, so it holds for every test of the class in the process; SeedEstimate and SeedPayment
    ''' both call SeedCodes, and the code rows are inserted only by the first of them.
    ''' </summary>
    Private Shared seeded As Boolean

    ''' <summary>The code rows every estimate and payment here reads: outlay, plan levels, fee subject, payee, departments.</summary>
    Private Shared Sub SeedCodes()
        ' The flag is set before the inserts run, so if one of them throws, a later test does not
        ' try the code rows again.
        If seeded Then Return
        seeded = True
        ' Outlay O2001 of code version 113 is the code the decide detail row points to in
        ' cysalinOutlayCode.
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode) VALUES ('113', 'O2001')")
        ' Q2X01 sits under Q2 (1), Q2X (2) and Q2X0 (3); the subject comes from level 3 - 1 = 2.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel) VALUES ('113', 'Q2', 1), ('113', 'Q2X', 2), ('113', 'Q2X0', 3)")
        ' The fee-plan row sits on the level-2 code Q2X; its PK_AllSubject 5.1-02 is what the
        ' estimate tests expect in F_DetailSubject and F_APaySubject.
        Db.Exec("INSERT INTO cysalinFeePlanCode (codCodeVer, plnPlanCode, PK_AllSubject) VALUES ('113', 'Q2X', '5.1-02')")
        ' Payee 2001 matches briraViaNo in the decide detail, and its name comes back as F_Payee
        ' of the estimate voucher detail.
        Db.Exec("INSERT INTO briraVia (briraViaNo, briraViaName) VALUES (2001, N'青年發展協會')")
        ' The aliases show up in the expected units: mark or budget unit D2001 appears as U-A21,
        ' and work unit W2001 appears as U-A22 on a payment line.
        Db.Exec("INSERT INTO codDepartName (dptCode, dptAliasNo, dptName) VALUES ('D2001', 'A21', N'企劃科'), ('W2001', 'A22', N'會計室')")
    End Sub

    ''' <summary>An apply 113/applyNo with one decide detail and one estimate (no. 1) of 5000 marked on 2024/03/10.</summary>
    Private Shared Sub SeedEstimate(ByVal applyNo As Integer, ByVal passFlag As String)
        ' The code rows go in first because the apply, decide and estimate rows name them.
        SeedCodes()
        ' The word number is "113" joined to the apply number, so 2001 gives 1132001, the value
        ' later expected as F_DepanNo and F_MakeNo; the mark date 2024-03-05 is expected back as
        ' 2024/03/05 in F_MakeDate of the head.
        Db.Exec("INSERT INTO cysalinApply (cysalinYear, cysalinApplyNo, cysalinApplyWordNum, cysalinPlanCode, cysalinMarkUnitNo, cysalinWorkUnitNo, cysalinMarkDate, cysalinMemo) " &
                "VALUES (113, @p0, @p1, 'Q2X01', 'D2001', 'W2001', '2024-03-05', N'申請說明')", applyNo, "113" & applyNo)
        Db.Exec("INSERT INTO cysalinApplyDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq) VALUES (113, @p0, 1)", applyNo)
        Db.Exec("INSERT INTO cysalinDecide (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinMemo, cysalinWorkUserNo, cysalinWorkUnitNo) " &
                "VALUES (113, @p0, 1, N'補助活動經費', 'U2001', 'W2001')", applyNo)
        Db.Exec("INSERT INTO cysalinDecideDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinOutlayYear, cysalinOutlayCode, briraViaNo) " &
                "VALUES (113, @p0, 1, 1, 1, 113, 'O2001', 2001)", applyNo)
        ' With pass flag "1" the sent detail carries passed money 5000 and pass date 2024/03/10;
        ' with "0" the read-back row has passed money 0 and a blank date.
        Db.Exec("INSERT INTO cysalinEstimate (cysalinYear, cysalinEstimateNo, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinEstimateMoney, " &
                "cysalinEstimateDate, cysalinPassFlag, cysalinCreateUser, cysalinCreateDTime, cysalinModifyUser, cysalinModifyDTime) " &
                "VALUES (113, 1, @p0, 1, 1, 1, 5000, '2024-03-10', @p1, N'林美華', '2024-03-10', N'林美華', '2024-03-11')", applyNo, passFlag)
    End Sub

    ''' <summary>Case 113/acmNo with payment 113/1 of one line: plan ABCD12XY, outlay 7, 3000, marked and passed on 2024/04/02.</summary>
    Private Shared Sub SeedPayment(ByVal acmNo As Integer)
        SeedCodes()
        ' acmWordNum is built as "113" & acmNo, in the same way as the apply word number;
        ' acmPayName is the name later expected as F_Payee on the payment line.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUserNo, acmBgtUnitNo, acmWorkUnitNo, acmMemo, acmPayName) " &
                "VALUES (113, @p0, @p1, 'U2001', 'D2001', 'W2001', N'案件說明', N'王小明')", acmNo, "113" & acmNo)
        ' The pass flag '1' and mark date 2024-04-02 give the line's pass date, and acpCreateUser
        ' is expected back as F_CreateUser on the head.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMarkDate, acpPassFlag, acpMemo, acpBgtUnitNo, acpCreateUser, acpCreateDTime, acpModifyUser, acpModifyDTime) " &
                "VALUES (113, @p0, 113, 1, '2024-04-02', '1', N'四月份支付', 'D2001', N'陳志明', '2024-04-01', N'陳志明', '2024-04-02')", acmNo)
        ' Biz code B1 is the one the transaction variant shows as P-B1; prepay flag '0' keeps the
        ' line on the ordinary subject until a test sets it to '1'.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayCode, " &
                "acvMoney, acvBgtDepCode, acvBgtSourceCode, acvPrePayFlag, acvBizCode) VALUES (113, @p0, 113, 1, 1, 0, 0, 0, 0, 1, 'ABCD12XY', '7', 3000, 'D2001', '1A', '0', 'B1')", acmNo)
    End Sub

    Private Shared Function Count(ByVal table As String, ByVal where As String, ByVal visaNo As Object) As Integer
        Return CInt(Db.Value("SELECT COUNT(*) FROM " & Acc & table & " WHERE " & where, visaNo))
    End Function

    <Fact>
    Public Sub SendsAnEstimateAsVoucherHeadDetailExchangeAndRelation()
        ' Pass flag "1", so the sent detail expects both apply money and passed money of 5000.
        SeedEstimate(2001, "1")

        ' The call writes head, detail, exchange and relation rows and stores the new head number
        ' in cysalinEstimate.FK_VisaNo, which the test reads back next.
        EstimateToAccData.ChkAccExchNo(113, 1, 2001, 1, 1, 1, parspplyWordNum:="1132001")

        Dim visaNo As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2001"))
        Assert.True(visaNo > 0)
        ' Decide seq 1 and estimate 1 give detail 101; the counter keeps the next free head number.
        Assert.Equal(101, CInt(Db.Value("SELECT FK_DetailNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2001")))
        ' The counter table holds the next number to hand out, so after one head is taken its
        ' maximum is one past that head.
        Assert.Equal(visaNo + 1, CInt(Db.Value("SELECT MAX(F_CurNewNo) FROM " & Acc & "_VisaNewMainNo")))
        ' Expected pieces, in order: word number 1132001, U- plus alias A21 of mark unit D2001,
        ' the decide memo, the apply mark date with slashes, and the worker U2001.
        Assert.Equal("1132001|U-A21|補助活動經費|2024/03/05|U2001",
                     Db.Value("SELECT F_DepanNo + '|' + F_ApplyUnit + '|' + F_MainMemo + '|' + F_MakeDate + '|' + F_Worker FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        ' The top subject uses the raw unit code D2001, not its alias; the subject 5.1-02 comes
        ' from the fee-plan row of Q2X; apply and passed money are both 5000 because the estimate
        ' passed.
        Assert.Equal("U-D2001|5.1-02|Q2X01|5000|2024/03/10|5000|青年發展協會|5.1-02",
                     Db.Value("SELECT F_TopSubject + '|' + F_DetailSubject + '|' + F_OtherSubject + '|' + CAST(CAST(F_ApplyMoney AS int) AS varchar(10)) + '|' + " &
                              "F_PassDate + '|' + CAST(CAST(F_PassMoney AS int) AS varchar(10)) + '|' + F_Payee + '|' + F_APaySubject " &
                              "FROM " & Acc & "_VisaDetail WHERE PFK_VisaNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' The exchange row carries the apply word number as F_MakeNo and the same 5000.
        Assert.Equal("1132001|5000", Db.Value("SELECT F_MakeNo + '|' + CAST(CAST(F_Money AS int) AS varchar(10)) FROM " & Acc & "_AccExch WHERE PFK_MainNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' The relation row points its group head at its own head, and its amount matches the
        ' detail.
        Assert.Equal(1, Count("_AbateRelation", "PFK_MainNo = @p0 AND PFK_GroupMainNo = PFK_MainNo AND PFK_DetailNo = 101 AND F_Money = 5000", visaNo))
    End Sub

    <Fact>
    Public Sub DeletingAnEstimateRemovesItsVoucherRowsAndClearsTheLink()
        SeedEstimate(2002, "1")
        EstimateToAccData.ChkAccExchNo(113, 1, 2002, 1, 1, 1, parspplyWordNum:="1132002")
        Dim visaNo As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2002"))

        ' An empty string is the success result; mode "Delete" asks for the head to go as well as
        ' the detail.
        Assert.Equal("", EstimateToAccData.DeleteAccVisaData(113, 1, 2002, 1, 1, 1, "Delete", "1132002"))

        Assert.Equal(0, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, Count("_AccExch", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, Count("_AbateRelation", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, Count("_VisaMain", "PK_VisaNo = @p0", visaNo))
        ' After the delete, the estimate's link column reads back as DBNull rather than the old
        ' head number.
        Assert.Equal(DBNull.Value, Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2002"))
    End Sub

    <Fact>
    Public Sub TheEstimateRowsCarryTheAccountingColumnsAndTheCarriedOverKey()
        ' Pass flag "0", so the row read back carries no passed amount.
        SeedEstimate(2003, "0")
        ' The estimate was carried over from apply 112/2903, word number 1122903.
        Db.Exec("INSERT INTO cysalinTransfer (cysalinNewYear, cysalinNewApplyNo, cysalinNewApplySeq, cysalinNewDecideNo, cysalinNewDecideSeq, " &
                "cysalinOldYear, cysalinOldApplyNo, cysalinOldApplySeq, cysalinOldDecideNo, cysalinOldDecideSeq, cysalinOldApplyWordNum) " &
                "VALUES (113, 2003, 1, 1, 1, 112, 2903, 2, 3, 4, '1122903')")

        Dim dt As DataTable
        ' GetEstimateDT is handed a command whose connection the test never opens itself; the
        ' table comes back even though nothing was sent to the accounting tables.
        Using cn = Db.Connection(), cm = cn.CreateCommand()
            dt = EstimateToAccData.GetEstimateDT(113, 1, 2003, 1, 1, 1, cm)
        End Using

        Assert.Equal(1, dt.Rows.Count)
        Dim r As DataRow = dt.Rows(0)
        ' The detail number 101 is already worked out when the row is read, before any voucher
        ' exists.
        Assert.Equal(101, CInt(r("FK_DetailNo")))
        ' In the read-back row the top subject is built from the work unit W2001.
        Assert.Equal("U-W2001", r("F_TopSubject"))
        Assert.Equal("5.1-02", r("F_DetailSubject"))
        Assert.Equal("Q2X01", r("F_OtherSubject"))
        ' The make date here is the estimate date 2024/03/10, not the apply's mark date 2024/03/05
        ' used on the head.
        Assert.Equal("2024/03/10", r("F_MakeDate"))
        ' Not passed: no passed money and the blank date.
        Assert.Equal(0, CInt(r("F_PassMoney")))
        Assert.Equal("    /  /  ", r("F_PassDate"))
        Assert.Equal("補助活動經費", r("F_RealMemo"))
        Assert.Equal("青年發展協會", r("F_Payee"))
        ' The carried-over columns come from the cysalinTransfer row that matches the new year,
        ' apply, seq, decide and decide seq keys.
        Assert.Equal("1122903|112|2903|2|3|4", String.Join("|", r("cysalinOldApplyWordNum"), r("cysalinOldYear"), r("cysalinOldApplyNo"),
                                                          r("cysalinOldApplySeq"), r("cysalinOldDecideNo"), r("cysalinOldDecideSeq")))
    End Sub

    <Fact>
    Public Sub SendsAPaymentLineToTheAccountingTables()
        SeedPayment(2004)
        Dim visaNo As Integer

        ' parNewVisaNo is passed by reference and receives the head number the call created.
        PayVisaToAccData.ChkAccExchNo(113, 2004, parAcpPayYear:=113, parAcpPayNo:=1, parNewVisaNo:=visaNo)

        Assert.True(visaNo > 0)
        ' Both the head number and detail 101 are written back onto the actPayVisa line.
        Assert.Equal(visaNo & "|101", Db.Value("SELECT CAST(FK_VisaNo AS varchar(10)) + '|' + CAST(FK_DetailNo AS varchar(10)) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2004"))
        Assert.Equal("1132004|U-A21|四月份支付|2024/04/02|陳志明",
                     Db.Value("SELECT F_DepanNo + '|' + F_ApplyUnit + '|' + F_MainMemo + '|' + F_MakeDate + '|' + F_CreateUser FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        ' For a payment line the top subject is the alias form U-A21, the other subject is the
        ' plan code ABCD12XY, the payee is acmPayName and the pay source is 1.
        Assert.Equal("U-A21|0-5.1-12.3-7|ABCD12XY|3000|2024/04/02|王小明|1|0-5.1-12.3-7",
                     Db.Value("SELECT F_TopSubject + '|' + F_DetailSubject + '|' + F_OtherSubject + '|' + CAST(CAST(F_PassMoney AS int) AS varchar(10)) + '|' + " &
                              "F_PassDate + '|' + F_Payee + '|' + F_PaySource + '|' + F_APaySubject FROM " & Acc & "_VisaDetail WHERE PFK_VisaNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' The exchange row carries the case word number as F_MakeNo, with the same subject and
        ' amount as the detail.
        Assert.Equal("1132004|0-5.1-12.3-7|3000", Db.Value("SELECT F_MakeNo + '|' + F_DetailSubject + '|' + CAST(CAST(F_Money AS int) AS varchar(10)) FROM " & Acc & "_AccExch WHERE PFK_MainNo = @p0 AND PK_DetailNo = 101", visaNo))
        Assert.Equal(1, Count("_AbateRelation", "PFK_MainNo = @p0 AND PFK_GroupMainNo = PFK_MainNo AND PFK_DetailNo = 101 AND F_Money = 3000", visaNo))
    End Sub

    <Fact>
    Public Sub DeletingAPaymentRemovesItsVoucherRowsAndClearsTheLink()
        SeedPayment(2005)
        Dim visaNo As Integer
        PayVisaToAccData.ChkAccExchNo(113, 2005, parAcpPayYear:=113, parAcpPayNo:=1, parNewVisaNo:=visaNo)

        Assert.Equal("", PayVisaToAccData.DeleteAccVisaData(113, 2005, parAcpPayYear:=113, parAcpPayNo:=1))

        Assert.Equal(0, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, Count("_AccExch", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, Count("_AbateRelation", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, Count("_VisaMain", "PK_VisaNo = @p0", visaNo))
        Assert.Equal(DBNull.Value, Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2005"))
    End Sub

    <Fact>
    Public Sub ACashBatchIsSentAndTakenBackUnderItsBatchNumber()
        SeedPayment(2011)
        ' The batch row and its one detail row list the seeded payment line under batch 2011; the
        ' batch memo is what the head is expected to carry.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmBatchNo, csmMemo) VALUES (113, 2011, '2011', N'第十一批付款')")
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo) VALUES (113, 2011, 113, 2011, 1, 0, 0, 0, 0, 113, 1, 1)")
        Dim visaNo As Integer

        ' Given only a batch number, the call sends the lines listed in cashDtl1 and hands back
        ' one head.
        PayVisaToAccData.ChkAccExchNo(113, parCsmNo:=2011, parNewVisaNo:=visaNo)

        ' For a batch the head's F_DepanNo is the batch number 2011 and its memo is the batch
        ' memo, in place of the case word number and payment memo.
        Assert.Equal("2011|第十一批付款|U-A21", Db.Value("SELECT F_DepanNo + '|' + F_MainMemo + '|' + F_ApplyUnit FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        Assert.Equal("2011|3000", Db.Value("SELECT F_MakeNo + '|' + CAST(CAST(F_Money AS int) AS varchar(10)) FROM " & Acc & "_AccExch WHERE PFK_MainNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' The line inside the batch is linked to the batch head in the same way as a single
        ' payment line.
        Assert.Equal(visaNo, CInt(Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2011")))

        ' Taking the batch back by its number removes the head and clears the line's link.
        Assert.Equal("", PayVisaToAccData.DeleteAccVisaData(113, parCsmNo:=2011))
        Assert.Equal(0, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, Count("_VisaMain", "PK_VisaNo = @p0", visaNo))
        Assert.Equal(DBNull.Value, Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2011"))
    End Sub

    <Fact>
    Public Sub ThePaymentLinesComeAsPaymentLinesConvertedMoneyAndAdjustments()
        SeedPayment(2006)
        ' Marking the line prepaid changes which subject its F_APaySubject is built on.
        Db.Exec("UPDATE actPayVisa SET acvPrePayFlag = '1' WHERE acmYear = 113 AND acmNo = 2006")
        ' A converted line (payment 2, sub 1) of 800 with an adjustment of -50.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1) VALUES (113, 2006, 113, 1, 1)")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney) " &
                "VALUES (113, 2006, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 800, -50)")

        Dim dt As DataTable = PayVisaToAccData.GetPayVisaDT(113, 2006, parAcpPayYear:=113, parAcpPayNo:=1)

        Assert.Equal("1:3000|2:800|3:-50", String.Join("|", dt.Select("", "DataKind").Select(Function(r) r("DataKind") & ":" & CInt(r("F_ApplyMoney")))))
        Dim line As DataRow = dt.Select("DataKind = 1")(0)
        ' A prepaid line is booked under 1154.
        Assert.Equal("0-1154.1-12.3-7", line("F_APaySubject"))
        Assert.Equal("0-5.1-12.3-7", line("F_DetailSubject"))
        Assert.Equal("U-A21", line("acmBgtUnitNo"))
        Assert.Equal("U-A22", line("acmWorkUnitNo"))
        ' The word number comes back as 1132006, the "113" & acmNo value seeded for the case.
        Assert.Equal(1132006, CInt(line("acmWordNum")))
        Assert.Equal(101, CInt(line("FK_DetailNo")))

        ' A DataKind picks one kind.
        Dim kind3 As DataTable = PayVisaToAccData.GetPayVisaDT(113, 2006, parAcpPayYear:=113, parAcpPayNo:=1, parDataKind:="3")
        Assert.Equal(-50, CInt(kind3.Rows.Cast(Of DataRow).Single()("F_ApplyMoney")))
    End Sub

    <Fact>
    Public Sub AVoucheredLineCannotBeTakenBack()
        SeedEstimate(2007, "1")
        EstimateToAccData.ChkAccExchNo(113, 1, 2007, 1, 1, 1, parspplyWordNum:="1132007")
        Dim estVisa As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2007"))
        SeedPayment(2008)
        Dim payVisa As Integer
        PayVisaToAccData.ChkAccExchNo(113, 2008, parAcpPayYear:=113, parAcpPayNo:=1, parNewVisaNo:=payVisa)
        ' Accounting voucher 92007 (kind 2) abates both details.
        Db.Exec("INSERT INTO " & Acc & "_AccMain (PK_MainNo, F_VouKind, F_MakeCode) VALUES (92007, 2, 'V113-0042')")
        ' Each exchange row abates detail 101 of one sent head with abated kind 1; this is what
        ' blocks both deletes.
        Db.Exec("INSERT INTO " & Acc & "_AccExch (PFK_MainNo, PK_DetailNo, F_VouKind, F_AbatedVouKind, F_AbatedMainNo, F_AbatedDetailNo) VALUES (92007, 1, 2, 1, @p0, 101), (92007, 2, 2, 1, @p1, 101)", estVisa, payVisa)

        ' The delete throws rather than returning a message, and the exception text names the make
        ' code in parentheses.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() EstimateToAccData.DeleteAccVisaData(113, 1, 2007, 1, 1, 1, "Delete", "1132007"))
        Assert.Contains("已開立傳票(V113-0042)", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Function() PayVisaToAccData.DeleteAccVisaData(113, 2008, parAcpPayYear:=113, parAcpPayNo:=1))
        Assert.Contains("已開立傳票(V113-0042)", ex.Message)

        ' Nothing was taken back.
        Assert.Equal(1, Count("_VisaDetail", "PFK_VisaNo = @p0", estVisa))
        ' The payment's detail also stays, so the failed delete left no partial removal on either
        ' side.
        Assert.Equal(1, Count("_VisaDetail", "PFK_VisaNo = @p0", payVisa))
        Assert.Equal(estVisa, CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2007")))
    End Sub

    <Fact>
    Public Sub AnEstimateSentAgainKeepsItsHeadAndOnlyDeleteModeDropsIt()
        SeedEstimate(2009, "1")
        EstimateToAccData.ChkAccExchNo(113, 1, 2009, 1, 1, 1, parspplyWordNum:="1132009")
        Dim visaNo As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2009"))

        ' An edit (mode other than "Delete") takes the detail back and keeps the head and the link.
        Assert.Equal("", EstimateToAccData.DeleteAccVisaData(113, 1, 2009, 1, 1, 1, "Edit", "1132009"))
        Assert.Equal(0, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(1, Count("_VisaMain", "PK_VisaNo = @p0", visaNo))
        ' Sent again under the same apply word number, it goes under the same head.
        EstimateToAccData.ChkAccExchNo(113, 1, 2009, 1, 1, 1, parspplyWordNum:="1132009")
        Assert.Equal(visaNo, CInt(Db.Value("SELECT FK_VisaNo FROM cysalinEstimate WHERE cysalinYear = 113 AND cysalinApplyNo = 2009")))
        Assert.Equal(1, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        ' The reused head still holds the apply word number 1132009 in F_DepanNo.
        Assert.Equal(1, Count("_VisaMain", "F_DepanNo = '1132009' AND PK_VisaNo = @p0", visaNo))
    End Sub

    <Fact>
    Public Sub TheCallersTransactionVariantsSendAndDeleteInOneTransaction()
        SeedPayment(2010)
        Dim visaNo As Integer
        ' The caller owns the connection and transaction; the variant returns "" on success and
        ' fills parNewVisaNo, and nothing is visible to other connections until Commit.
        Using cn = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim cm As SqlCommand = cn.CreateCommand()
            cm.Transaction = trans
            Assert.Equal("", PayVisaToAccData.ChkAccExchNo_BELBERA(113, 2010, parAcpPayYear:=113, parAcpPayNo:=1, parSqlCm:=cm, parSqlCn:=cn, parSqlTrans:=trans, parNewVisaNo:=visaNo))
            trans.Commit()
        End Using

        Assert.Equal(visaNo & "|101", Db.Value("SELECT CAST(FK_VisaNo AS varchar(10)) + '|' + CAST(FK_DetailNo AS varchar(10)) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2010"))
        ' Through this variant the head's apply unit is the raw code U-D2001, not the alias form
        ' that ChkAccExchNo gives.
        Assert.Equal("U-D2001|1132010", Db.Value("SELECT F_ApplyUnit + '|' + F_DepanNo FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        ' The detail subject is built from plan ABCD12XY and outlay 7, and the other subject is P-
        ' plus biz code B1.
        Assert.Equal("U-D2001|0-ABCD12XY.3-7|P-B1|3000", Db.Value("SELECT F_TopSubject + '|' + F_DetailSubject + '|' + F_OtherSubject + '|' + CAST(CAST(F_ApplyMoney AS int) AS varchar(10)) " &
                                                             "FROM " & Acc & "_VisaDetail WHERE PFK_VisaNo = @p0 AND PK_DetailNo = 101", visaNo))

        ' Taken back and rolled back: the rows stay; taken back and committed: they go.
        Using cn = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim cm As SqlCommand = cn.CreateCommand()
            cm.Transaction = trans
            Assert.Equal("", PayVisaToAccData.DeleteAccVisaData_BELBERA(113, 2010, parAcpPayYear:=113, parAcpPayNo:=1, parSqlCm:=cm, parSqlCn:=cn, parSqlTrans:=trans))
            ' Rolling back undoes the delete, so the detail row checked next is still present.
            trans.Rollback()
        End Using
        Assert.Equal(1, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        ' Called without connection or transaction, the variant runs and commits on its own.
        Assert.Equal("", PayVisaToAccData.DeleteAccVisaData_BELBERA(113, 2010, parAcpPayYear:=113, parAcpPayNo:=1))
        Assert.Equal(0, Count("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, Count("_VisaMain", "PK_VisaNo = @p0", visaNo))
        Assert.Equal(DBNull.Value, Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 2010"))
    End Sub

    <Fact>
    Public Sub AnUnknownEstimateOrPaymentSendsAndDeletesNothing()
        ' No rows are seeded for key 2999, so both sends should find nothing to write.
        Dim before As Object = Db.Value("SELECT COUNT(*) FROM " & Acc & "_VisaDetail")
        EstimateToAccData.ChkAccExchNo(113, 1, 2999, 1, 1, 1, parspplyWordNum:="1132999")
        Assert.Equal("", EstimateToAccData.DeleteAccVisaData(113, 1, 2999, 1, 1, 1, "Delete", "1132999"))
        Dim visaNo As Integer = -1
        PayVisaToAccData.ChkAccExchNo(113, 2999, parAcpPayYear:=113, parAcpPayNo:=1, parNewVisaNo:=visaNo)
        ' visaNo keeps its -1 starting value, so the send never touched the ByRef parameter.
        Assert.Equal(-1, visaNo)
        ' The detail count is unchanged, so neither the send nor the delete wrote anything.
        Assert.Equal(before, Db.Value("SELECT COUNT(*) FROM " & Acc & "_VisaDetail"))
    End Sub
End Class
