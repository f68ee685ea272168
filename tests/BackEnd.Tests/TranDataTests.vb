Imports DB.GBA2.DAT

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
                "114, '1', @p5, '2', @p6, @p7, '', N'甲公司', @p8, @p9, 114, @p10, @p11, '1140301', 30001, @p12, N'購置文具', @p13, '_W30001', @p14, 1, 'W30001', 'D30', 'U30', @p15)",
                processNo, importRecNo, seqNo, accountNo, dcId, budgetNo, subProjectNo, objectNo, summary, amount,
                deducVoucherNo, If(deducVoucherNo Is Nothing, Nothing, CObj(amount)), geAmount, tranKind, acmNo, memo)
    End Sub

    ''' <summary>The code names the staged lines are shown with: plan 3030 (alias 3030301, sub alias 01), outlay 220100, department D30.</summary>
    Private Shared Sub Codes()
        If CInt(Db.Value("SELECT COUNT(*) FROM codPlanCode WHERE plnPlanCode LIKE '3030%'")) > 0 Then Return
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnAliasNo1, plnLevel, plnLevelEnd, plnAbatedKind) VALUES " &
                "('114', '3030', N'一般行政', '3030301', NULL, 3, NULL, '1'), ('114', '303001', N'基本行政', '3030301', '01', 4, NULL, NULL)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('114', '220100', N'物品')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptCreateDate) VALUES ('D30', N'舊會計室', '2010-01-01'), ('D30', N'會計室', '2020-01-01'), ('D30', N'未來室', '2030-01-01')")
        If CInt(Db.Value("SELECT COUNT(*) FROM codBgtOrigin WHERE orgCode = '1'")) = 0 Then Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('1', N'單位預算')")
        If CInt(Db.Value("SELECT COUNT(*) FROM codAccKindName WHERE accKind = '2'")) = 0 Then Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('2', N'資本門')")
    End Sub

    <Fact>
    Public Sub StagedLinesOfABatchAreSummedAndNamed()
        Codes()
        ' Record 1: two lines of one account on the debit side (summed), one on the credit side of account 211400.
        Stage("01", 1, 1, "510000", "1", "3030301", "01", "220100", N("一"), 300D, 1000D, "0", 30001)
        Stage("01", 1, 2, "510000", "1", "3030301", "01", "220100", N("二"), 700D, 1000D, "0", 30002)
        Stage("01", 1, 3, "211400", "2", "3030301", "01", "2201", N("三"), 1000D, 1000D, "0", 30001)
        ' A line that nets to nothing is dropped, and another batch is not read.
        Stage("01", 2, 1, "510000", "1", "3030301", "01", "220100", "", 0D, 0D, "0", 30003)
        Stage("02", 1, 1, "510000", "1", "3030301", "01", "220100", "", 50D, 50D, "0", 30004)

        Dim dt As DataTable = TranData.GetGBATmpTableDT("114030101")
        Assert.Equal(2, dt.Rows.Count)
        Dim debit As DataRow = dt.Select("gf_dcid = '1'")(0), credit As DataRow = dt.Select("gf_dcid = '2'")(0)
        Assert.Equal("114-30001-E-_W30001", CStr(debit("MyKey")))
        Assert.Equal({"510000", "220100", "211400", "2200"}, {debit("gf_accountno"), debit("gf_objectno"), credit("gf_accountno"), credit("gf_objectno")})
        Assert.Equal(1000D, CDec(debit("gf_amount")))
        Assert.Equal({"基本行政", "3030301-一般行政", "01-基本行政", "220100-物品", "會計室", "單位預算", "資本門", "甲公司"},
                     {debit("plnPlanName"), debit("WorkPlanName"), debit("SubPlanName"), debit("OulName"), debit("dptName"), debit("orgName"), debit("accKindName"), debit("gf_customername")})

        ' Grouped by voucher too, the two debit lines stay apart; the year filter keeps or drops the batch.
        Assert.Equal(3, TranData.GetGBATmpTableDT("114030101", 114, "1").Rows.Count)
        Assert.Equal(0, TranData.GetGBATmpTableDT("114030101", 113).Rows.Count)
    End Sub

    <Fact>
    Public Sub EachRecordTypeIsExtractedFromTheStagedLines()
        Dim longSummary As String = New String("甲"c, 70)
        ' Record 1 (kind 0): two debit lines of one account and a credit line with a deduction voucher.
        Stage("11", 1, 1, "510000", "1", "3030301", "01", "220100", longSummary, 300D, 1000D, "0", 30011, memo:="M1")
        Stage("11", 1, 2, "510000", "1", "3030301", "01", "220100", N("二"), 700D, 1000D, "0", 30011)
        Stage("11", 1, 3, "110901", "2", "3030301", "01", "220100", N("三"), 1000D, 1000D, "0", 30011, "V1")
        ' Record 2 (kind 1): a debit line and a credit line with a deduction voucher.
        Stage("11", 2, 1, "120000", "1", "3030301", "01", "220100", N("四"), 200D, 200D, "1", 30012)
        Stage("11", 2, 2, "220000", "2", "3030301", "01", "220100", N("五"), 200D, 200D, "1", 30012, "V2")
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

    Private Shared Function N(ByVal s As String) As String
        Return "摘要" & s
    End Function
End Class
