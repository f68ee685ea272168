Imports DB.ActComFun.DAT

' Part 055: ActDataStatus and CoreFun (the name CoreFunTests is taken by part 043).
<Collection("Database")>
Public Class ActDataStatusTests
    ''' <summary>
    ''' Adds a main record of the given year with its budget kind always '0'. sourWordNum names the
    ''' word number the record was made from, and the search and child-line tests below reach
    ''' derived records through it.
    ''' </summary>
    Private Shared Sub AddMain(ByVal year As Integer, ByVal no As Integer, ByVal wordNum As String, ByVal sourWordNum As String, ByVal kind As String, ByVal month As Integer,
                               ByVal workUnit As String, ByVal unitPass As String, ByVal pass As String)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmSourWordNum, acmKidNum, acmMonth, acmBgtKind, acmWorkUnitNo, acmUnitPassFlag, acmPassFlag) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, '0', @p6, @p7, @p8)",
                year, no, wordNum, sourWordNum, kind, month, workUnit, unitPass, pass)
    End Sub

    ''' <summary>
    ''' Adds child line no1 of case no, always in year 113 and with its pass flag '0'. A word number
    ''' such as "W55020-1" addresses the line whose no1 is 1.
    ''' </summary>
    Private Shared Sub AddLine(ByVal no As Integer, ByVal no1 As Integer, ByVal kind As String, ByVal month As Integer, ByVal workUnit As String, ByVal unitPass As String)
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmKidNum, acmMonth, acmWorkUnitNo, acmUnitPassFlag, acmPassFlag) VALUES (113, @p0, @p1, @p2, @p3, @p4, @p5, '0')", no, no1, kind, month, workUnit, unitPass)
    End Sub

    Private Shared Function Row(ByVal sql As String, ParamArray ByVal values As Object()) As Object()
        Using cn = Db.Connection(), cm As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Using rd = cm.ExecuteReader()
                rd.Read()
                ' DBNull turns into Nothing here, so expectations such as {"0", Nothing, Nothing}
                ' can state that a user and date were cleared.
                Return Enumerable.Range(0, rd.FieldCount).Select(Function(c) If(rd.IsDBNull(c), Nothing, rd.GetValue(c))).ToArray()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub APaymentTakenByPettyCashOrABatchRequestIsLocked()
        ' cashDtl names the case by its earlier number, cashDtl1 by its own.
        Db.Exec("INSERT INTO cashDtl (acmYear, acmNo, acmNoPrv, acpPayYear, acpPayNo) VALUES (113, 55002, 55001, 113, 1)")
        ' cashDtl1 holds payment 2 under 55001 itself, while cashDtl above holds payment 1 under
        ' 55001 only through acmNoPrv.
        Db.Exec("INSERT INTO cashDtl1 (acmYear, acmNo, acpPayYear, acpPayNo) VALUES (113, 55001, 113, 2)")
        Assert.Equal("本筆核銷資料，已被零用金領用或整批請撥，不允許異動!!", ActDataStatus.ChkActDataInCash(113, 55001, 113, 1))
        Assert.Equal("本筆核銷資料，已被零用金領用或整批請撥，不允許異動!!", ActDataStatus.ChkActDataInCash(113, 55001, 113, 2))
        ' Payment 3 is in neither table, so the check answers with an empty string rather than a
        ' message.
        Assert.Equal("", ActDataStatus.ChkActDataInCash(113, 55001, 113, 3))
        ' 55002 is cashDtl's own acmNo, yet nothing is found for it. The row is reached only
        ' through its acmNoPrv.
        Assert.Equal("", ActDataStatus.ChkActDataInCash(113, 55002, 113, 1))
    End Sub

    <Fact>
    Public Sub ThePassStatusIsTheHighestFlagOfTheCasesOwnPayments()
        ' The case's pass flag is '0' and its unit pass flag '1'. The expected answers below come
        ' from the actPay rows, not from these flags.
        AddMain(113, 55010, "W55010", Nothing, "K55A", 1, "U55A", "1", "0")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPassFlag, acmAutoPrePayFlag) VALUES (113, 55010, 113, 1, NULL, '1', NULL), (113, 55010, 113, 2, NULL, NULL, NULL), " &
                "(113, 55010, 113, 3, NULL, '2', '1'), (113, 55010, 113, 4, 1, '2', NULL)")
        ' The automatic prepayment is left out; a child line's payments count only for that line.
        Assert.Equal("1", ActDataStatus.ChkPayDataPassStatus(113, 55010))
        Assert.Equal("2", ActDataStatus.ChkPayDataPassStatus(113, 55010, parAcmNo1:=1))
        ' Finding the case by its word number instead of acmNo gives the same '1'.
        Assert.Equal("1", ActDataStatus.ChkPayDataPassStatus(113, parAcmWordNum:="W55010"))
        ' A case with no payments yields an empty string.
        Assert.Equal("", ActDataStatus.ChkPayDataPassStatus(113, 55011))
    End Sub

    <Fact>
    Public Sub EachSearchVariantGivesTheSortUnitMonthAndPassFlagOfTheNumber()
        AddMain(113, 55020, "W55020", Nothing, "K55A", 3, "U55A", "1", "1")
        AddLine(55020, 1, "K55B", 5, "U55C", "1")
        AddLine(55020, 2, "K55C", 7, "U55C", "0")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtDepCode) VALUES (113, 55020, 1, 'D55A')")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1) VALUES (113, 55020, 1, 1, 1)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPassFlag) VALUES (113, 55020, 113, 1, 1, '1')")
        ' A record made from W55020, worked by U55A through actMainAss.
        AddMain(113, 55021, "W55021", "W55020", "K55D", 8, "U55B", "1", "0")
        Db.Exec("INSERT INTO actMainAss (acmYear, acmNo, assWorkUnitNo) VALUES (113, 55021, 'U55A')")
        AddMain(114, 55022, "W55022", Nothing, "K55A", 2, "U55A", "1", "0")
        ' These variables receive the ByRef results of each search. Every call overwrites them, so
        ' each assertion checks only the call just before it.
        Dim dep As String = Nothing, month, maxMonth, minMonth As Integer, flag As String = Nothing

        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumM(113, "W55020-1", "1", "U55A", "", "", "M", "0", "0", dep, month, maxMonth, minMonth, flag))
        Assert.Equal({"U55A", "8", "8", "3", "1"}, {dep, CStr(month), CStr(maxMonth), CStr(minMonth), flag})
        ' The expected month 8 belongs to W55021, whose kind K55D is passed as the seventh
        ' argument. The flag comes back empty.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumM1(113, "W55020", "1", "U55A", "K55B", "", "K55D", "0", "0", dep, month, flag))
        Assert.Equal({"U55A", "8", ""}, {dep, CStr(month), flag})
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumP(113, "W55020", 1, "2", "", "", "", "M", "0", "0", dep, month, flag))
        Assert.Equal({"U55C", "5", "1"}, {dep, CStr(month), flag})
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumPV1(113, "W55020", "1", "U55C", "K55B", "", "M", "0", "0", dep, month, flag))
        Assert.Equal({"U55C", "5", "1"}, {dep, CStr(month), flag})
        ' The second child line is the match: its month and flag come with it.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNum(113, "W55020", "1", "U55C", "K55C", "", "M", "0", "0", dep, month, flag))
        Assert.Equal({"U55C", "7", "0"}, {dep, CStr(month), flag})
        ' The old variant has no year.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumOld("W55022", "1", "U55A", "K55A", "", "M", "0", "0", dep, month, flag))
        ' W55022 lies in year 114 yet is still found. Its expected flag '1' equals its unit pass
        ' flag, because its pass flag is '0'.
        Assert.Equal({"U55A", "2", "1"}, {dep, CStr(month), flag})
    End Sub

    <Fact>
    Public Sub ModeFlagKindAndBudgetKindDecideTheSearchAnswer()
        ' The main record's kind "Case" has no actKind row. Only the child line's kind K55B has a
        ' name to report.
        AddMain(113, 55030, "W55030", Nothing, "Case", 4, "U55A", "1", "1")
        AddLine(55030, 1, "K55B", 4, "U55A", "1")
        Db.Exec("INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmProdAssFlag) VALUES (113, 55030, 0, '0'), (113, 55030, 1, '1')")
        Db.Exec("INSERT INTO actKind (kidNum, kidName) VALUES ('K55B', N'修繕55')")
        Dim dep As String = Nothing, month, maxMonth, minMonth As Integer, flag As String = Nothing

        ' The short overload is used here. A word number with no record gives the not-found
        ' message with that number inserted.
        Assert.Equal("找不到 W55999 該筆資料。", CoreFun.ChkSearchAcmWordNumM(113, "W55999", "1", "U55A", "", ""))
        ' Mode 2 reads the record's pass flag, mode 3 the lowest product flag.
        CoreFun.ChkSearchAcmWordNumM(113, "W55030", "2", "", "", "", "M", "0", "0", dep, month, maxMonth, minMonth, flag)
        Assert.Equal("1", flag)
        CoreFun.ChkSearchAcmWordNumM(113, "W55030", "3", "", "", "", "M", "0", "0", dep, month, maxMonth, minMonth, flag)
        Assert.Equal("0", flag)
        ' For a root number, mode 3 reads only the products of child lines.
        Assert.Equal("OK", CoreFun.ChkSearchAcmWordNumM1(113, "W55030", "3", "", "K55B", "", Nothing, "0", "0", dep, month, flag))
        Assert.Equal("1", flag)
        Assert.Equal("動支編號：W55030 是《修繕55》的資料，請至該單元尋找。", CoreFun.ChkSearchAcmWordNumP(113, "W55030", 1, "2", "", "K55Z", ""))
        Assert.Equal("動支編號：W55030 是《財物請購請示作業》資料，請至該單元尋找。", CoreFun.ChkSearchAcmWordNumP(113, "W55030", 0, "2", "", "", "1"))
        ' The old variant compares the main record's kind and names its module.
        Assert.Equal("動支編號：W55030 是《一般簽文單元》的資料，請至該單元尋找。", CoreFun.ChkSearchAcmWordNumOld("W55030", "1", "U55A", "K55Z", ""))
    End Sub

    <Fact>
    Public Sub EveryVisaLineNeedsAPlanAndWhereTheAccountCodesAskAnOutlay()
        AddMain(113, 55040, "W55040", Nothing, "K55A", 1, "U55A", "1", "0")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode) VALUES (113, 55040, 1, NULL, 113, 'O55A'), (113, 55040, 2, 'P55A', 113, ''), (113, 55040, 3, 'P55B', 113, '')")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accPlanCode, accOutlayCode) VALUES ('113', 'P55A', '')")
        ' One message per faulty line, in line order, joined by vbCrLf.
        Assert.Equal("第1筆明細的計畫尚未設定，無法審核。請先設定計畫科目。" & vbCrLf & "第2筆明細的用途別尚未設定，無法審核。請先設定用途別。", CoreFun.ChkPlanOulDataM(113, 55040))
        ' Passing the case's own word number as the root number changes nothing.
        Assert.Equal("第1筆明細的計畫尚未設定，無法審核。請先設定計畫科目。" & vbCrLf & "第2筆明細的用途別尚未設定，無法審核。請先設定用途別。", CoreFun.ChkPlanOulDataM(113, 55040, "W55040"))
        ' Another root number leaves no line to check.
        Assert.Equal("OK", CoreFun.ChkPlanOulDataM(113, 55040, "W55041"))
        Db.Exec("UPDATE actVisa SET acvPlanCode='P55B', acvOutlayCode='O55A' WHERE acmYear=113 AND acmNo=55040 AND acvNo<3")
        Assert.Equal("OK", CoreFun.ChkPlanOulDataM(113, 55040))
    End Sub

    <Fact>
    Public Sub AChildLineIsAddressedByRootNumberAndLineNumber()
        AddMain(113, 55050, "W55050", Nothing, "K55A", 1, "U55A", "1", "0")
        AddLine(55050, 1, "K55B", 1, "U55B", "1")
        AddMain(113, 55051, "W55051", "W55050", "K55A", 1, "U55A", "1", "0")
        AddLine(55051, 2, "K55B", 1, "U55C", "1")
        Assert.Equal("U55B", CoreFun.GetM1AcmWorkUnitNoData(113, "W55050-1"))
        Assert.Equal("U55C", CoreFun.GetM1AcmWorkUnitNoData(113, "W55050-2"))
        Assert.Null(CoreFun.GetM1AcmWorkUnitNoData(113, "W55050-3"))
    End Sub

    <Fact>
    Public Sub TheVisaLinesPointAtTheRecordThatOwnsTheRootNumber()
        ' 55060 owns W55060 directly. 55061 carries W55062 as its top word number, and no record
        ' has W55062 as its own word number.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum) VALUES (113, 55060, 'W55060', ''), (113, 55061, 'W55061', 'W55062')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo) VALUES (113, 55061, 1), (113, 55061, 2), (113, 55063, 1)")
        Using cn = Db.Connection()
            cn.Open()
            ' The update runs on the caller's command and transaction. Its rows become visible to
            ' the separate connection used by Db.Value only after the commit below.
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim cm As New SqlCommand("", cn, trans)
            Assert.Equal("Y", CoreFun.UpdateAcmNoPrvInActVisa(113, "55061", "W55060", cm, cn, trans))
            trans.Commit()
        End Using
        ' Both visa lines of 55061 now point at 55060, the record whose word number is W55060.
        Assert.Equal(2L, CLng(Db.Value("SELECT COUNT(*) FROM actVisa WHERE acmYear=113 AND acmNo=55061 AND acmNoPrv=55060")))
        ' Without a command of the caller's it runs on its own connection.
        Assert.Equal("Y", CoreFun.UpdateAcmNoPrvInActVisa(113, "55063", "W55062"))
        ' W55062 resolves to 55061 through acmTopWordNum, and that acmNo is written as acmNoPrv.
        Assert.Equal(55061, CInt(Db.Value("SELECT acmNoPrv FROM actVisa WHERE acmYear=113 AND acmNo=55063")))
    End Sub

    <Fact>
    Public Sub AnApprovedPaymentPassesTheCaseAndItsLossRevertsIt()
        AddMain(113, 55070, "W55070", Nothing, "K55A", 1, "U55A", "1", "0")
        AddLine(55070, 1, "K55B", 1, "U55A", "1")
        AddMain(113, 55071, "W55071", "W55070", "K55A", 1, "U55A", "1", Nothing)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPassFlag) VALUES (113, 55070, 113, 1, 1, '1')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo) VALUES (113, 55070, 113, 1, 1, 1, 0, 0, 0, 0)")
        Const flags As String = "SELECT acmPassFlag, acmPassUser, acmPassDate FROM {0} WHERE acmYear=113 AND acmNo=@p0{1}"

        Assert.Equal("Y", CoreFun.AutoPassVisa(113, "W55070", 55070, 1, parPassDate:="113/05/20"))
        For Each no In {55070, 55071}
            Assert.Equal({"1", "(核銷代審)", CObj(New Date(2024, 5, 20))}, Row(String.Format(flags, "actMain", ""), no))
        Next
        Assert.Equal({"1", "(核銷代審)", CObj(New Date(2024, 5, 20))}, Row(String.Format(flags, "actMain1", " AND acmNo1=1"), 55070))

        ' Withdrawing the payment's approval reverts the same records when the call is made again
        ' without a date.
        Db.Exec("UPDATE actPay SET acpPassFlag='0' WHERE acmYear=113 AND acmNo=55070")
        Assert.Equal("Y", CoreFun.AutoPassVisa(113, "W55070", 55070, 1))
        ' The revert sets the flag back to '0' and clears the user and date.
        Assert.Equal({"0", Nothing, Nothing}, Row(String.Format(flags, "actMain", ""), 55071))
        Assert.Equal({"0", Nothing, Nothing}, Row(String.Format(flags, "actMain1", " AND acmNo1=1"), 55070))
    End Sub

    <Fact>
    Public Sub SubPaymentsPassTheirPaymentAndAPersonsApprovalIsNeverUndone()
        AddMain(113, 55080, "W55080", Nothing, "K55A", 1, "U55A", "1", "1")
        Db.Exec("UPDATE actMain SET acmPassUser='E55A' WHERE acmYear=113 AND acmNo=55080")
        ' The payment itself is unapproved, and only its sub-payment in actPay1 is approved.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpAutoPrePayFlag) VALUES (113, 55080, 113, 1, '0', '1')")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag) VALUES (113, 55080, 113, 1, 1, '1')")
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1) VALUES (113, 55080, 113, 1, 1, 0, 0, 0, 0, 0, 1, 0)")

        ' The sub-payment arguments follow the line number. A western-style date is accepted as
        ' well as the year-113 form.
        Assert.Equal("Y", CoreFun.AutoPassVisa(113, "W55080", 55080, 0, 1, 1, "2024/05/21"))
        Assert.Equal({"1", "(核銷代審)", CObj(New Date(2024, 5, 21))}, Row("SELECT acpPassFlag, acpPassUser, acpPassDate FROM actPay WHERE acmYear=113 AND acmNo=55080"))
        ' The main record was already passed by E55A, and the automatic pass leaves that user in
        ' place.
        Assert.Equal({"1", "E55A"}, Row("SELECT acmPassFlag, acmPassUser FROM actMain WHERE acmYear=113 AND acmNo=55080"))

        Db.Exec("UPDATE actPay1 SET acpPassFlag='0' WHERE acmYear=113 AND acmNo=55080")
        CoreFun.AutoPassVisa(113, "W55080", 55080, 0, 1, 1)
        ' Withdrawing the sub-payment's approval reverts the payment.
        Assert.Equal({"0", Nothing}, Row("SELECT acpPassFlag, acpPassUser FROM actPay WHERE acmYear=113 AND acmNo=55080"))
        ' The main record keeps E55A's approval even after the revert.
        Assert.Equal({"1", "E55A"}, Row("SELECT acmPassFlag, acmPassUser FROM actMain WHERE acmYear=113 AND acmNo=55080"))
    End Sub
End Class
