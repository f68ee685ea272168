Imports DB.GBA2.DAT
Imports WorkStatus = DB.GBA2.DAT.GBAFun.enumWorkStatus

''' <summary>Part 030 (GBA2 export): case numbers 30001 to 30999, export batches of the dates 1140301 to 1140331.</summary>
<Collection("Database")>
Public Class TranDataTests
    Private Shared ReadOnly StagingColumns As String = "gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate, gf_processno, gf_importrecno, gf_seqno, gf_accountno, gf_dcid, " &
        "gf_budgetyear, gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno, gf_customeruniversalno, gf_customername, gf_summarization, gf_amount, " &
        "gh_deducyear, gh_deducvoucherno, gh_deducamt, ge_entrydate, ge_entryno, ge_amount, ge_summarization, trnTranKind, actGroupNo, acmNo, acvNo, acmWordNum, acmWorkUnitNo, acmWorkUserNo, gk_Memo"

    ''' <summary>One staged line of batch 1140301 + processNo, as getSQL writes it.</summary>
    Private Shared Sub Stage(ByVal processNo As String, ByVal importRecNo As Integer, ByVal seqNo As Integer, ByVal accountNo As String, ByVal dcId As String,
                             ByVal budgetNo As String, ByVal subProjectNo As String, ByVal objectNo As String, ByVal summary As String, ByVal amount As Decimal,
                             ByVal geAmount As Object, ByVal tranKind As String, ByVal acmNo As Integer, Optional ByVal deducVoucherNo As String = Nothing,
                             Optional ByVal memo As String = Nothing)
        Db.Exec("INSERT INTO GBA2_tagtmbudgetdetail (" & StagingColumns & ") VALUES (114, '5705', 'C', 'E', '1140301', @p0, @p1, @p2, @p3, @p4, " &
                "114, 'B30', @p5, 'K30', @p6, @p7, '', N'甲公司', @p8, @p9, 114, @p10, @p11, '1140301', 30001, @p12, N'購置文具', @p13, '_W30001', @p14, 1, 'W30001', 'D30', 'U30', @p15)",
                processNo, importRecNo, seqNo, accountNo, dcId, budgetNo, subProjectNo, objectNo, summary, amount,
                deducVoucherNo, If(deducVoucherNo Is Nothing, Nothing, CObj(amount)), geAmount, tranKind, acmNo, memo)
    End Sub

    ''' <summary>The code names the staged lines are shown with: plan 3030 (alias 3030301, sub alias 01), outlay O30301, source B30, kind K30, department D30.</summary>
    Private Shared Sub Codes()
        If CInt(Db.Value("SELECT COUNT(*) FROM codBgtOrigin WHERE orgCode = 'B30'")) > 0 Then Return
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnAliasNo1, plnLevel, plnLevelEnd, plnAbatedKind) VALUES " &
                "('114', '3030', N'一般行政', '3030301', NULL, 3, NULL, '1'), ('114', '303001', N'基本行政', '3030301', '01', 4, NULL, NULL)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('114', 'O30301', N'物品')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptCreateDate) VALUES ('D30', N'舊會計室', '2010-01-01'), ('D30', N'會計室', '2020-01-01'), ('D30', N'未來室', '2030-01-01')")
        Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('B30', N'單位預算')")
        Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('K30', N'資本門')")
    End Sub

    <Fact>
    Public Sub StagedLinesOfABatchAreSummedAndNamed()
        Codes()
        ' Record 1: two lines of one account on the debit side (summed), one on the credit side of account 211400.
        Stage("01", 1, 1, "510000", "1", "3030301", "01", "O30301", N("一"), 300D, 1000D, "0", 30001)
        Stage("01", 1, 2, "510000", "1", "3030301", "01", "O30301", N("二"), 700D, 1000D, "0", 30002)
        Stage("01", 1, 3, "211400", "2", "3030301", "01", "2201", N("三"), 1000D, 1000D, "0", 30001)
        ' A line that nets to nothing is dropped, and another batch is not read.
        Stage("01", 2, 1, "510000", "1", "3030301", "01", "O30301", "", 0D, 0D, "0", 30003)
        Stage("02", 1, 1, "510000", "1", "3030301", "01", "O30301", "", 50D, 50D, "0", 30004)

        Dim dt As DataTable = TranData.GetGBATmpTableDT("114030101")
        Assert.Equal(2, dt.Rows.Count)
        Dim debit As DataRow = dt.Select("gf_dcid = '1'")(0), credit As DataRow = dt.Select("gf_dcid = '2'")(0)
        Assert.Equal("114-30001-E-_W30001", CStr(debit("MyKey")))
        Assert.Equal({"510000", "O30301", "211400", "2200"}, {debit("gf_accountno"), debit("gf_objectno"), credit("gf_accountno"), credit("gf_objectno")})
        Assert.Equal(1000D, CDec(debit("gf_amount")))
        Assert.Equal({"基本行政", "3030301-一般行政", "01-基本行政", "O30301-物品", "會計室", "單位預算", "資本門", "甲公司"},
                     {debit("plnPlanName"), debit("WorkPlanName"), debit("SubPlanName"), debit("OulName"), debit("dptName"), debit("orgName"), debit("accKindName"), debit("gf_customername")})

        ' Grouped by voucher too, the two debit lines stay apart; the year filter keeps or drops the batch.
        Assert.Equal(3, TranData.GetGBATmpTableDT("114030101", 114, "1").Rows.Count)
        Assert.Equal(0, TranData.GetGBATmpTableDT("114030101", 113).Rows.Count)
    End Sub

    <Fact>
    Public Sub EachRecordTypeIsExtractedFromTheStagedLines()
        Dim longSummary As String = New String("甲"c, 70)
        ' Record 1 (kind 0): two debit lines of one account and a credit line with a deduction voucher.
        Stage("11", 1, 1, "510000", "1", "3030301", "01", "O30301", longSummary, 300D, 1000D, "0", 30011, memo:="M1")
        Stage("11", 1, 2, "510000", "1", "3030301", "01", "O30301", N("二"), 700D, 1000D, "0", 30011)
        Stage("11", 1, 3, "110901", "2", "3030301", "01", "O30301", N("三"), 1000D, 1000D, "0", 30011, "V1")
        ' Record 2 (kind 1): a debit line and a credit line with a deduction voucher.
        Stage("11", 2, 1, "120000", "1", "3030301", "01", "O30301", N("四"), 200D, 200D, "1", 30012)
        Stage("11", 2, 2, "220000", "2", "3030301", "01", "O30301", N("五"), 200D, 200D, "1", 30012, "V2")
        Const bno As String = "114030111"

        Dim ge As DataTable = TranData.GetTranGEDT("U30", bno)
        Assert.Equal({"1:1000:U30:0101", "2:200:U30:0101"}, ge.Select("", "ge_importrecno").Select(Function(r) $"{r("ge_importrecno")}:{CDec(r("ge_amount")):0}:{r("ge_entryuserno")}:{r("ge_pusdcno")}"))

        ' GF: kind-0 lines per account and side, the last line number padded, the summary cut to 120 columns.
        Dim gf As DataTable = TranData.GetTranGFDT(bno)
        Assert.Equal({"110901:2:003:1000", "510000:1:002:1000"}, gf.Select("", "gf_accountno").Select(Function(r) $"{r("gf_accountno")}:{r("gf_dcid")}:{r("gf_seqno")}:{CDec(r("gf_amount")):0}"))
        Assert.Equal(New String("甲"c, 60), gf.Select("gf_accountno = '510000'")(0)("gf_summarization"))
        Assert.Equal({"120000:200", "220000:200"}, TranData.GetTranGGDT(bno).Select("", "gg_accountno").Select(Function(r) $"{r("gg_accountno")}:{CDec(r("gg_amount")):0}"))

        ' GH and GI: the credit lines with a deduction voucher, of kind 0 and kind 1.
        Dim gh As DataRow = TranData.GetTranGHDT(bno).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"110901", "V1", "1000"}, {gh("gh_accountno"), gh("gh_deducvoucherno"), CDec(gh("gh_deducamount")).ToString("0")})
        Dim gi As DataRow = TranData.GetTranGIDT(bno).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"220000", "V2", "200"}, {gi("gi_accountno"), gi("gi_deducvoucherno"), CDec(gi("gi_deducamount")).ToString("0")})

        Dim gj As DataTable = TranData.GetTranGJDT(bno)
        Assert.Equal({"1:4", "2:4"}, gj.Select("", "gj_importrecno").Select(Function(r) $"{r("gj_importrecno")}:{r("gj_takemethod")}"))
        ' GK: one cheque line per record, numbered from 001, the record's largest memo or 1.
        Dim gk As DataTable = TranData.GetTranGKDT(bno)
        Assert.Equal({"1:1000:M1", "2:200:1"}, gk.Select("", "gk_importrecno").Select(Function(r) $"{r("gk_importrecno")}:{CDec(r("gk_checkamt")):0}:{r("gk_memo")}"))
        Assert.Equal({"001", "002"}, gk.Select("", "gk_seqno").Select(Function(r) CStr(r("gk_seqno"))))

        ' G05 and G09 give only their layout.
        Dim g05 As DataTable = TranData.GetTranG05DT(bno), g09 As DataTable = TranData.GetTranG09DT(bno)
        Assert.True(g05.Rows.Count = 0 AndAlso g05.Columns.Contains("g05_summarization") AndAlso g09.Rows.Count = 0 AndAlso g09.Columns.Contains("g09_total"))
    End Sub

    <Fact>
    Public Sub KindOneLinesOfOneAccountGiveTheirTotal()
        ' Two kind-1 debit lines of one account and budget number make one GG line of 80 + 120.
        Stage("12", 1, 1, "120000", "1", "3030301", "01", "O30301", N("一"), 80D, 200D, "1", 30013)
        Stage("12", 1, 2, "120000", "1", "3030301", "01", "O30301", N("二"), 120D, 200D, "1", 30013)
        Assert.Equal({"120000:200"}, TranData.GetTranGGDT("114030112").Select("", "gg_accountno").Select(Function(r) $"{r("gg_accountno")}:{CDec(r("gg_amount")):0}"))
    End Sub

    <Fact>
    Public Sub AnExtractBecomesXml()
        Stage("21", 1, 1, "510000", "1", "3030301", "01", "O30301", N("一"), 400D, 400D, "0", 30021)
        Dim ge As DataTable = TranData.GetTranGEDT("U30", "114030121")
        Dim xml As New Xml.XmlDocument
        xml.LoadXml(TranData.GetTranGEXML(ge))
        Dim row As Xml.XmlElement = CType(xml.SelectSingleNode("/results/row"), Xml.XmlElement)
        Assert.Equal({"1", "U30", "購置文具", ""}, {row.GetAttribute("ge_importrecno"), row.GetAttribute("ge_entryuserno"), row.GetAttribute("ge_summarization"), row.GetAttribute("ge_receptcnt")})
        Assert.Equal(1, xml.SelectNodes("/results/row").Count)
    End Sub

    ''' <summary>Case 114/acmNo with pay item 1 (passed) and its pay item 1-1, written by unit D30.</summary>
    Private Shared Sub CaseWithPay(ByVal acmNo As Integer)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmWorkUserNo, acmBgtKind, acmPayName) VALUES (114, @p0, @p1, 'D30', 'U30', '0', N'乙廠商')", acmNo, "W" & acmNo)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMemo, acpPayCnt, acpPassFlag, acpEtcPayment, acpProdVisaKind, acpSubMemo) VALUES (114, @p0, 114, 1, N'文具費', 2, '1', '0', '0', N'備註')", acmNo)
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag, acpSubMemo) VALUES (114, @p0, 114, 1, 1, '1', N'備註1')", acmNo)
    End Sub

    ''' <summary>A line of pay item 1 of case 114/acmNo: plan 303001, outlay O30301 of year 114.</summary>
    Private Shared Sub Visa(ByVal acmNo As Integer, ByVal acvNo As Integer, ByVal money As Decimal, ByVal wTranBNo As String, Optional ByVal acvNo2 As Integer = 0,
                            Optional ByVal wTranID As String = Nothing, Optional ByVal wExchNo As String = Nothing, Optional ByVal wTranUser As String = Nothing, Optional ByVal tranBNo As String = Nothing)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvPrePayFlag, " &
                "acvMoney, acvMemo, acvWTranBNo, acvWTranID, acvWExchNo, acvWTranUser, acvTranBNo) VALUES (114, @p0, 114, 1, @p1, 0, 0, 0, @p2, 1, '303001', 114, 'O30301', 'B30', 'K30', '0', @p3, N'購置文具', @p4, @p5, @p6, @p7, @p8)",
                acmNo, acvNo, acvNo2, money, wTranBNo, wTranID, wExchNo, wTranUser, tranBNo)
    End Sub

    ''' <summary>A line of pay item 1-1 of case 114/acmNo, under the line acvNo of pay item 1.</summary>
    Private Shared Sub Visa1(ByVal acmNo As Integer, ByVal acvNo As Integer, ByVal subNo1 As Integer, ByVal money As Decimal, ByVal adjustMoney As Decimal, ByVal wTranBNo As String,
                             Optional ByVal wTranID1 As String = Nothing, Optional ByVal wExchNo1 As String = Nothing)
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney, acvMemo, acvWTranBNo, acvWTranID1, acvWExchNo1) " &
                "VALUES (114, @p0, 114, 1, @p1, 0, 0, 0, 0, 1, 1, @p2, @p3, @p4, N'沖轉', @p5, @p6, @p7)", acmNo, acvNo, subNo1, money, adjustMoney, wTranBNo, wTranID1, wExchNo1)
    End Sub

    ''' <summary>The export rule of plans 3030...: entry 30001 of account type E, debit 510000 (mapped by outlay O303 to 5102010), credit 211400.</summary>
    Private Shared Sub Rule()
        Codes()
        If CInt(Db.Value("SELECT COUNT(*) FROM GBA2_ActTran WHERE trnEntryNo = 30001")) > 0 Then Return
        Db.Exec("INSERT INTO GBA2_ActTran (trnYear, trnPlanCode, trnBgtKind, trnProdVisaKind, trnExchKind, trnBgtKindSet, trnNegative, trnAccountType, trnEntryNo, trnDcId, trnTranKind) " &
                "VALUES (114, '3030', '', '', '', NULL, '', 'E', 30001, '1', '0')")
        Db.Exec("INSERT INTO GBA2_agtcglmasteracc (gb_accounttype, gb_entryno, gb_dcid, gb_accountno) VALUES ('E', 30001, '1', '510000'), ('E', 30001, '2', '211400')")
        Db.Exec("INSERT INTO GBA2_OutlayCodeMapping (acvOutlayYear, acvOutlayCode, acvAccKindCode, gbaOutlayCode) VALUES (114, 'O303', '', '5102010')")
    End Sub

    <Fact>
    Public Sub BatchesAreListedCheckedAndNumbered()
        CaseWithPay(30101)
        Visa(30101, 1, 100D, "114033001", wTranID:="1", wExchNo:="X1", wTranUser:="U30")
        Visa(30101, 2, 200D, "114033001", wTranID:="2", wExchNo:="")
        Visa(30101, 3, 300D, "114033007", wTranID:="0", tranBNo:="113123199")
        Visa1(30101, 1, 1, 50D, 0D, "114033009", wTranID1:="5", wExchNo1:="X5")

        Dim dt As DataTable = GBAFun.GetWTranBNoDT("1140330", "1140330")
        Assert.Equal({"114033009:1:1:否", "114033007:0:0:否", "114033001:2:1:是"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("acvWTranBNo")}:{r("acvWTranIDCnt")}:{r("acvWExchNoCnt")}:{r("OutputCnt")}"))
        Assert.Equal("114033007", GBAFun.GetWTranBNoDT("1140330", "1140330", "114033007").Rows.Cast(Of DataRow).Single()("acvWTranBNo"))
        Dim byUser As DataRow = GBAFun.GetWTranBNoDT("1140330", "1140330", , " And acvWTranUser = 'U30' ").Rows.Cast(Of DataRow).Single()
        Assert.Equal("114033001:1:1", $"{byUser("acvWTranBNo")}:{byUser("acvWTranIDCnt")}:{byUser("acvWExchNoCnt")}")

        ' The number of a batch is the end of its own batch number; an unknown number is free.
        Assert.True(GBAFun.CheckWGBABatchNumExist(114, "1140330", "07"))
        Assert.False(GBAFun.CheckWGBABatchNumExist(114, "1140330", "05"))

        ' The next number of the date follows the highest of both voucher tables, inside the caller's transaction.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("10", GBAFun.GetNewAcvWTranBatchNum("1140330", trans))
            trans.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub BatchNumbersRunFromDigitsToLetters()
        CaseWithPay(30111)
        Visa(30111, 1, 100D, Nothing)
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim nextAfter = Function(last As String) As String
                                Dim cm As New SqlCommand("UPDATE actPayVisa SET acvWTranBNo = @p0 WHERE acmYear = 114 AND acmNo = 30111", cn, trans)
                                cm.Parameters.AddWithValue("@p0", If(last Is Nothing, CObj(DBNull.Value), "1140329" & last))
                                cm.ExecuteNonQuery()
                                Return GBAFun.GetNewAcvWTranBatchNum("1140329", trans)
                            End Function
            ' A date without batches starts at 01; 99 is followed by A1, A9 by AA; after ZZ no number is left.
            Assert.Equal({"01", "09", "A1", "A4", "AA", "AB", ""}, {nextAfter(Nothing), nextAfter("08"), nextAfter("99"), nextAfter("A3"), nextAfter("A9"), nextAfter("AA"), nextAfter("ZZ")})
            trans.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub AfterAZTheNextLetterStartsAgainAtOne()
        CaseWithPay(30112)
        Visa(30112, 1, 100D, "1140326AZ")
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("B1", GBAFun.GetNewAcvWTranBatchNum("1140326", trans))
            trans.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub VoucherLinesWithoutABatchAreCounted()
        CaseWithPay(30201)
        Visa(30201, 1, 100D, Nothing)
        Visa(30201, 2, 100D, "114032701")
        Visa1(30201, 1, 1, 50D, 0D, "")
        Visa1(30201, 1, 2, 50D, 0D, "114032701")
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim cm As New SqlCommand() With {.Connection = cn}
            Assert.Equal(1, GBAFun.GetNoAcvWTranBNoQty(cm, 114, 30201, 0, 0, 1, 0, 0, 114, 1, 1))
            Assert.Equal(0, GBAFun.GetNoAcvWTranBNoQty(cm, 114, 30201, 0, 0, 2, 0, 0, 114, 1, 1))
            ' With a pay item 1-1 line number the lines of actPayVisa1 are counted.
            Assert.Equal(1, GBAFun.GetNoAcvWTranBNoQty(cm, 114, 30201, 0, 0, 1, 0, 0, 114, 1, 1, 1, 1))
            Assert.Equal(0, GBAFun.GetNoAcvWTranBNoQty(cm, 114, 30201, 0, 0, 1, 0, 0, 114, 1, 1, 1, 2))
        End Using
    End Sub

    <Fact>
    Public Sub TheExportSqlStagesTheLinesOfABatch()
        Rule()
        CaseWithPay(30301)
        Visa(30301, 1, 1000D, "114033101")
        ' A line of pay item 1-1 under line 1, and a line that differs from line 1 only in acvNo2 and is in no batch.
        Visa(30301, 1, 900D, Nothing, acvNo2:=1)
        Visa1(30301, 1, 1, 300D, 0D, "114033101")

        ' As the export page does: the batch's SQL with its parameters, on its connection.
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand(CStr(GBAFun.getSQL("1140331", "01", , "U30")), cn)
            cm.Parameters.AddWithValue("@acmYear", 114)
            cm.Parameters.AddWithValue("@AcvTranBNo", "114033101")
            cm.Parameters.AddWithValue("@Processdate", "1140331")
            cm.Parameters.AddWithValue("@ProcessNo", "01")
            cn.Open()
            cm.ExecuteNonQuery()
        End Using

        Dim dt As New DataTable
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand("SELECT * FROM GBA2_tagtmbudgetdetail WHERE gf_processdate = '1140331' AND gf_processno = '01' ORDER BY gf_seqno", cn)
            cn.Open()
            dt.Load(cm.ExecuteReader())
        End Using
        ' Each voucher line (its own group key) gives a header record and one line per master account: the debit side first.
        Assert.Equal({"1:5102010:1:1000:_W303011-0", "2:5102010:1:300:_W303011-1", "3:211400:2:1000:_W303011-0", "4:211400:2:300:_W303011-1"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("gf_seqno")}:{r("gf_accountno")}:{r("gf_dcid")}:{CDec(r("gf_amount")):0}:{r("actGroupNo")}"))
        Dim debit As DataRow = dt.Rows(0), credit As DataRow = dt.Rows(2)
        ' Budget fields are written on the rule's side only, with the plan's alias numbers.
        Assert.Equal({"3030301", "01", "O30301", "K30", "B30"}, {debit("gf_budgetno"), debit("gf_subprojectno"), debit("gf_objectno"), debit("gf_ordinaryid"), debit("gf_budgetsource")})
        Assert.True(IsDBNull(credit("gf_budgetno")) AndAlso IsDBNull(credit("gf_objectno")))
        Assert.Equal({"114", "5705", "C", "E", "30001", "1140331", "乙廠商", "購置文具", "U30", "0", "0", "備註"},
                     {CStr(debit("gf_fiscalyear")), debit("gf_agenno"), debit("gf_agentype"), debit("gf_accounttype"), CStr(debit("ge_entryno")), debit("ge_entrydate"),
                      debit("gf_customername"), debit("gf_summarization"), debit("gf_upduserno"), debit("trnTranKind"), debit("trnExchKind"), debit("gk_Memo")})
        Assert.Equal({"1000", "2", "2"}, {CDec(credit("ge_amount")).ToString("0"), CStr(credit("ge_receptcnt")), CStr(dt.Rows(3)("trnExchKind"))})
        Assert.Equal(CInt(debit("gf_importrecno")), CInt(credit("gf_importrecno")))
    End Sub

    <Fact>
    Public Sub VouchersForExportAreListedByWorkStatus()
        Rule()
        CaseWithPay(30401)
        Visa(30401, 1, 500D, Nothing)
        Visa(30401, 1, 600D, Nothing, acvNo2:=1)
        Visa(30401, 2, 700D, "114032801", wTranID:="3")
        Visa1(30401, 1, 1, 300D, 0D, Nothing)
        Const mine As String = " And acmNo = 30401 "
        Dim lines = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("actKeys")}={CDec(r("acvMoney")):0}:{r("SelectFlag")}").OrderBy(Function(x) x).ToArray()

        ' Add: the lines in no batch, the pay item 1-1 line once, waiting (0) while its pay item 1 line has no exchange number.
        Dim add As DataTable = GBAFun.GetActDataForGBADT(114, Nothing, WorkStatus.Add, parWhereTxt:=mine)
        Assert.Equal({"114:30401:1:0:0:0:0:114:1:1:0:0=500:1", "114:30401:1:0:0:0:0:114:1:1:1:1=300:0", "114:30401:1:0:0:0:1:114:1:1:0:0=600:1"}, lines(add))
        Dim row As DataRow = add.Select("acvMoney = 500")(0)
        Assert.Equal({"303001-基本行政", "O30301-物品", "3030301-一般行政", "01-基本行政", "單位預算", "資本門", "W30401", "乙廠商"},
                     {row("plnPlanName"), row("oulOutlayName"), row("WorkPlanName"), row("SubPlanName"), row("orgName"), row("accKindName"), row("acmWordNum"), row("acmPayName")})
        ' Edit: also the lines of the batch being edited; View: only those.
        Assert.Equal(4, GBAFun.GetActDataForGBADT(114, "114032801", WorkStatus.Edit, parWhereTxt:=mine).Rows.Count)
        Assert.Equal({"114:30401:2:0:0:0:0:114:1:1:0:0=700:1"}, lines(GBAFun.GetActDataForGBADT(114, "114032801", WorkStatus.View, parWhereTxt:=mine)))
        Assert.Equal(0, GBAFun.GetActDataForGBADT(114, "114032801", WorkStatus.View, parWorkDepCode:="D99", parWhereTxt:=mine).Rows.Count)
    End Sub

    Private Shared Function N(ByVal s As String) As String
        Return "摘要" & s
    End Function
End Class
