Imports DB.SelteZa.DAT

''' <summary>Part 013 (DBSelteZaDAT): final review of entrusted and subsidy cases, their memo links, reports 06 and 07. Keys 13001..13999.</summary>
<Collection("Database")>
Public Class FicEntrustDataFinalTests
    <Fact>
    Public Sub EntrustFinalCaseIsInsertedReadUpdatedAndDeleted()
        ' InsertData returns "Y" when the row is written; the date is passed as a yyyy/MM/dd
        ' string.
        Assert.Equal("Y", DAL.FicEntrustDataFinal.InsertData(113, 13001, parPrjCaseNum:="委13001", parPayName:="甲顧問公司", parAcmMemo:="委辦研究",
                                                             parV2Money:=1200000, parContractDate:="2024/03/01", parAcpPayMoney:=300000,
                                                             parAcvOutlayYear:=113, parAcvPlanCode:="13A0101", parAcmBgtYear:=113, parCreateUser:="u13"))
        Dim dt As DataTable = DAL.FicEntrustDataFinal.GetSelectDT(113, 13001)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("甲顧問公司", dt.Rows(0)("PayName"))
        Assert.Equal(1200000D, CDec(dt.Rows(0)("V2Money")))
        ' The string "2024/03/01" is read back as a date value.
        Assert.Equal(#3/1/2024#, dt.Rows(0)("ContractDate"))
        ' ReserveMoney was not passed, so the column is NULL.
        Assert.True(IsDBNull(dt.Rows(0)("ReserveMoney")))

        ' The update moves the case to number 13002 and rewrites every column.
        Assert.Equal("Y", DAL.FicEntrustDataFinal.UpdateData(113, 13002, parPrjCaseNum:="委13001", parPayName:="乙顧問公司",
                                                             parV2Money:=1250000, parReserveMoney:=50000, parAcvOutlayYear:=113,
                                                             parOldPrjYear:=113, parOldPrjCaseNo:=13001))
        ' The old key 113/13001 no longer exists after the move, so the update changes the key
        ' rather than copying the row.
        Assert.Equal(0, DAL.FicEntrustDataFinal.GetSelectDT(113, 13001).Rows.Count)
        dt = DAL.FicEntrustDataFinal.GetSelectDT(113, 13002)
        Assert.Equal("乙顧問公司", dt.Rows(0)("PayName"))
        Assert.Equal(50000D, CDec(dt.Rows(0)("ReserveMoney")))
        ' ContractDate was left out of the update and is now NULL.
        Assert.True(IsDBNull(dt.Rows(0)("ContractDate")))
        ' The first column of the list table is the key as "year:case".
        Assert.Equal("113:13002", DAL.FicEntrustDataFinal.GetSelectDTForDDL(113, 13002).Rows(0)(0))

        ' DeleteData also takes a time string and a user, besides the key.
        Assert.Equal("Y", DAL.FicEntrustDataFinal.DeleteData(113, 13002, "2024/05/01 10:00:00", "u13"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM ficEntrustDataFinal WHERE prjYear = 113 AND prjCaseNo = 13002")))
    End Sub

    <Fact>
    Public Sub SubsidyFinalCaseIsInsertedReadUpdatedAndDeleted()
        Assert.Equal("Y", DAL.FicSubsidyDataFinal.InsertData(113, 13011, parPrjCaseNum:="補13011", parOulName:="社區補助", parPayName:="丙協會",
                                                             parPayMoney:=80000, parKeepMoney:=20000, parMarkdate:="2024/06/30",
                                                             parAcvOutlayYear:=113, parAcvOutlayCode:="04010101", parAcpPayNo1:=2))
        Dim dt As DataTable = DAL.FicSubsidyDataFinal.GetSelectDT(113, 13011)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("丙協會", dt.Rows(0)("PayName"))
        Assert.Equal(20000D, CDec(dt.Rows(0)("KeepMoney")))
        Assert.Equal(#6/30/2024#, dt.Rows(0)("markdate"))
        ' acpPayNo1 keeps the 2 passed at insert time.
        Assert.Equal(2, CInt(dt.Rows(0)("acpPayNo1")))

        Assert.Equal("Y", DAL.FicSubsidyDataFinal.UpdateData(113, 13011, parPrjCaseNum:="補13011", parPayName:="丙協會",
                                                             parPayMoney:=90000, parReturnMoney:=1500, parFinish_y:="V"))
        dt = DAL.FicSubsidyDataFinal.GetSelectDT(113, 13011)
        Assert.Equal(90000D, CDec(dt.Rows(0)("PayMoney")))
        Assert.Equal(1500D, CDec(dt.Rows(0)("ReturnMoney")))
        ' KeepMoney was left out of the update, so it is NULL again.
        Assert.True(IsDBNull(dt.Rows(0)("KeepMoney")))
        Assert.Equal("V", dt.Rows(0)("finish_y"))

        Assert.Equal("Y", DAL.FicSubsidyDataFinal.DeleteData(113, 13011, "2024/07/01 09:00:00", "u13"))
        Assert.Equal(0, DAL.FicSubsidyDataFinal.GetSelectDT(113, 13011).Rows.Count)
    End Sub

    <Fact>
    Public Sub EntrustCaseMemoLinkIsInsertedReadMovedAndDeleted()
        ' The memo rows 13021 and 13022 supply the text that the link rows show through their
        ' "113:number" keys.
        Db.Exec("INSERT INTO ficEntrustMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13021, N'契約未完成', 1), (113, 13022, N'展延履約', 2)")
        ' The first argument is the case key and the second the memo key, both in year:number
        ' form.
        Assert.Equal("Y", DAL.RelEntrustMemoFinal.InsertData("113:13021", "113:13021"))
        Dim dt As DataTable = DAL.RelEntrustMemoFinal.GetSelectDT("113:13021")
        Assert.Equal(1, dt.Rows.Count)
        ' The Memo column is the text of the ficEntrustMemo row with year 113 and number 13021.
        Assert.Equal("契約未完成", dt.Rows(0)("Memo"))

        ' Arguments are the new case key, the new memo key, then the old case key and the old memo
        ' key; here only the memo moves, from 13021 to 13022.
        Assert.Equal("Y", DAL.RelEntrustMemoFinal.UpdateData("113:13021", "113:13022", "113:13021", "113:13021"))
        dt = DAL.RelEntrustMemoFinal.GetSelectDT("113:13021")
        Assert.Equal("113:13022", dt.Rows(0)("MemoKeys"))
        Assert.Equal("展延履約", dt.Rows(0)("Memo"))

        Assert.Equal("Y", DAL.RelEntrustMemoFinal.DeleteData("113:13021", "113:13022"))
        Assert.Equal(0, DAL.RelEntrustMemoFinal.GetSelectDT("113:13021").Rows.Count)
    End Sub

    <Fact>
    Public Sub SubsidyCaseMemoLinkIsInsertedReadMovedAndDeleted()
        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.InsertData("113:13031", "113:13031"))
        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.InsertData("113:13031", "113:13032"))
        ' parOrderTxt names the sort column, so the link to 13032 comes second.
        Dim dt As DataTable = DAL.RelSubSidyMemoFinal.GetSelectDT("113:13031", parOrderTxt:="MemoKeys")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("113:13032", dt.Rows(1)("MemoKeys"))

        ' Here the case key moves from 13031 to 13033 while the memo key 13032 stays.
        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.UpdateData("113:13033", "113:13032", "113:13031", "113:13032"))
        ' The list column joins the case key and the memo key with a colon.
        Assert.Equal("113:13033:113:13032", DAL.RelSubSidyMemoFinal.GetSelectDTForDDL("113:13033").Rows(0)(0))

        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.DeleteData("113:13031", "113:13031"))
        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.DeleteData("113:13033", "113:13032"))
        ' The LIKE pattern covers every case key this test used, so no links remain.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM RelSubSidyMemoFinal WHERE PrjCaseKeys LIKE '113:1303%'")))
    End Sub

    ''' <summary>
    ''' Wraps one NVarChar parameter in the collection that the parWhereTxt variants take, so the
    ''' where text can refer to it by name.
    ''' </summary>
    Private Shared Function Params(ByVal name As String, ByVal value As String) As MyDBTools.DBBaseTool.ParameterCollection
        Return New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter(name, value, SqlDbType.NVarChar)}
    End Function

    <Fact>
    Public Sub KeysAndListsAreReadInsideTheCallersTransactionWithItsParameters()
        Db.Exec("INSERT INTO ficEntrustMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13094, N'待驗收', 1)")
        ' As a page does within one unit of work: write, read the keys on its connection and transaction
        ' with its own where parameter, then commit.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' Each write runs on the caller's connection and transaction, which stay open
            ' afterwards.
            DAL.FicEntrustDataFinal.InsertData(113, 13091, parPrjCaseNum:="委13091", parPayName:="丁顧問社", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.FicSubsidyDataFinal.InsertData(113, 13092, parPrjCaseNum:="補13092", parPayName:="戊協會", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelEntrustMemoFinal.InsertData("113:13091", "113:13094", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelSubSidyMemoFinal.InsertData("113:13092", "113:13093", parSqlCn:=cn, parSqlTrans:=trans)

            ' The where text starts with " And" because it is appended to the method's own
            ' conditions; the rows are still uncommitted, so the reads only see them on the same
            ' connection and transaction.
            Assert.Equal(13091, CInt(DAL.FicEntrustDataFinal.GetPrimaryKeyDataDT(113, parWhereTxt:=" And PayName = @parName", parParams:=Params("@parName", "丁顧問社"),
                                                                                parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("prjCaseNo")))
            Assert.Equal(13092, CInt(DAL.FicSubsidyDataFinal.GetPrimaryKeyDataDT(113, parWhereTxt:=" And PayName = @parName", parParams:=Params("@parName", "戊協會"),
                                                                                parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("prjCaseNo")))
            Assert.Equal("113:13094", DAL.RelEntrustMemoFinal.GetPrimaryKeyDataDT(parWhereTxt:=" And PrjCaseKeys = @parCase", parParams:=Params("@parCase", "113:13091"),
                                                                                  parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("MemoKeys"))
            Assert.Equal("113:13093", DAL.RelSubSidyMemoFinal.GetPrimaryKeyDataDT(parWhereTxt:=" And PrjCaseKeys = @parCase", parParams:=Params("@parCase", "113:13092"),
                                                                                  parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("MemoKeys"))

            ' In the case list table the second column is the PrjCaseNum given at insert.
            Assert.Equal("委13091", DAL.FicEntrustDataFinal.GetSelectDTForDDL(113, parWhereTxt:=" And PayName = @parName", parParams:=Params("@parName", "丁顧問社"),
                                                                             parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(1))
            Assert.Equal("補13092", DAL.FicSubsidyDataFinal.GetSelectDTForDDL(113, parWhereTxt:=" And PayName = @parName", parParams:=Params("@parName", "戊協會"),
                                                                             parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(1))
            Assert.Equal("113:13091:113:13094", DAL.RelEntrustMemoFinal.GetSelectDTForDDL(parWhereTxt:=" And PrjCaseKeys = @parCase", parParams:=Params("@parCase", "113:13091"),
                                                                                         parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))
            Assert.Equal("113:13092:113:13093", DAL.RelSubSidyMemoFinal.GetSelectDTForDDL(parWhereTxt:=" And PrjCaseKeys = @parCase", parParams:=Params("@parCase", "113:13092"),
                                                                                         parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))
            ' Given only the transaction, the key reads run in it and leave its connection open too.
            For Each keys As DataTable In {DAL.FicEntrustDataFinal.GetPrimaryKeyDataDT(113, 13091, parSqlTrans:=trans), DAL.FicSubsidyDataFinal.GetPrimaryKeyDataDT(113, 13092, parSqlTrans:=trans),
                                           DAL.RelEntrustMemoFinal.GetPrimaryKeyDataDT("113:13091", parSqlTrans:=trans), DAL.RelSubSidyMemoFinal.GetPrimaryKeyDataDT("113:13092", parSqlTrans:=trans)}
                ' Each call finds exactly the one row inserted earlier in the transaction.
                Assert.Equal(1, keys.Rows.Count)
            Next
            ' Commit makes the rows visible to the plain read that follows on a fresh connection.
            trans.Commit()
        End Using
        Assert.Equal(1, DAL.FicEntrustDataFinal.GetSelectDT(113, 13091).Rows.Count)
    End Sub

    <Fact>
    Public Sub NewMemoLinkCodeFollowsTheLargestKeyOfTheCase()
        ' Plain serial numbers are compared as numbers: after 1 to 10 comes 11, not a second 10.
        For n As Integer = 1 To 10
            ' Memo keys "1" to "10" are stored as plain strings; compared as text the largest
            ' would be "9", giving a new code of "10", which already exists.
            DAL.RelSubSidyMemoFinal.InsertData("113:13095", CStr(n))
        Next
        Assert.Equal("11", DAL.RelSubSidyMemoFinal.GetNewPKCode("113:13095"))
        ' Year:number keys, the tables' own form, raise the number after the colon.
        DAL.RelSubSidyMemoFinal.InsertData("113:13096", "113:13096")
        ' 113:13096 becomes 113:13097: the year part stays and the number after the colon goes up
        ' by one.
        Assert.Equal("113:13097", DAL.RelSubSidyMemoFinal.GetNewPKCode("113:13096"))
        Db.Exec("INSERT INTO ficEntrustMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13097, N'逾期', 1)")
        DAL.RelEntrustMemoFinal.InsertData("113:13097", "113:13097")
        Assert.Equal("113:13098", DAL.RelEntrustMemoFinal.GetNewPKCode("113:13097"))
    End Sub

    <Fact>
    Public Sub Report06And07FootnotesFoldTheYearsMemosInAliasOrder()
        ' Inserted out of alias order, so the expected text shows that the fold sorts by alias,
        ' 131 before 132.
        Db.Exec("INSERT INTO ficEntrustMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13062, N'尚未結案', 132), (113, 13061, N'分年付款', 131)")
        Db.Exec("INSERT INTO ficSubsidyMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13063, N'已繳回結餘', 133)")

        ' All the year's entrust memos fold into a single row numbered 1, each as 註, alias, a
        ' full-width colon and the text, ended by CRLF.
        Dim dt As DataTable = Report6.GetAllMemoDT(113)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, CInt(dt.Rows(0)("memoNo")))
        Dim entrustText As String = CStr(dt.Rows(0)("Memo"))
        Assert.Contains("註131：分年付款" & vbCrLf & "註132：尚未結案" & vbCrLf, entrustText)
        ' Report 07 folds subsidy memos the same way.
        Assert.Contains("註133：已繳回結餘" & vbCrLf, CStr(Report7.GetAllMemoDT(113).Rows(0)("Memo")))

        ' Stored twice: the year keeps one footnote row per report.
        Report6.UpdateCodReportMemo(113)
        Report6.UpdateCodReportMemo(113)
        Report7.UpdateCodReportMemo(113)
        ' The second store replaced the row rather than adding one, so the year still has one row
        ' for report 06.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM codReportMemo WHERE RptYear = 113 AND RptCode = '06'")))
        Assert.Equal(entrustText, Db.Value("SELECT RptMemo FROM codReportMemo WHERE RptYear = 113 AND RptCode = '06'"))
        Assert.Contains("註133：已繳回結餘", CStr(Db.Value("SELECT RptMemo FROM codReportMemo WHERE RptYear = 113 AND RptCode = '07'")))
    End Sub

    <Fact>
    Public Sub Report06ListsEntrustedCasesWithPlanSubtotalsYearTotalsAndBudget()
        ' The cases are entered under 13A0101 and 13A0102 but are listed and subtotalled under
        ' 13A01, the code whose name and budgets are seeded for versions 113 and 112.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES ('113', '13A01', N'委辦計畫甲', 3), ('112', '13A01', N'委辦計畫甲', 3)")
        ' 5,000,000 shows as 5,000 thousand in the budget text, and the 800,000 for outlay year
        ' 112 shows as 800 thousand.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtDate) VALUES (113, 13071, 113, '13A01', '0251', 5000000, @p0)", #1/2/2024#)
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtDate) VALUES (113, 13072, 112, '13A01', '0252', 800000, @p0)", #1/2/2024#)
        DAL.FicEntrustDataFinal.InsertData(113, 13071, parPayName:="A顧問社", parAcmMemo:="研究案A", parV2Money:=1000000, parContractDate:="2024/03/01",
                                           parAcpPayMoney:=400000, parAcpTempPayMoney:=100000, parReserveMoney:=500000,
                                           parAcmWordNum:="13-R6", parAcvOutlayYear:=113, parAcvPlanCode:="13A0101", parAcmBgtYear:=113)
        ' NoV2MoneyFlag "1" shows the no-contract text in the case's Visa2Money, yet its 600,000
        ' still counts in the sums.
        DAL.FicEntrustDataFinal.InsertData(113, 13072, parPayName:="B顧問社", parAcmMemo:="研究案B", parV2Money:=600000, parNoV2MoneyFlag:="1",
                                           parAcpPayMoney:=600000, parAcmWordNum:="13-R6", parAcvOutlayYear:=113, parAcvPlanCode:="13A0102", parAcmBgtYear:=113)
        ' Outlay year 112 puts case C in a block of its own with its own subtotal and year total.
        DAL.FicEntrustDataFinal.InsertData(113, 13073, parPayName:="C顧問社", parAcmMemo:="研究案C", parAcpPayMoney:=50000,
                                           parAcmWordNum:="13-R6", parAcvOutlayYear:=112, parAcvPlanCode:="13A0101", parAcmBgtYear:=112)

        ' Dates are given as ROC-year strings; the contract date 2024/03/01 comes back as
        ' 113年03月01日, since 2024 - 1911 = 113.
        Dim dt As DataTable = Report6.ShowRpt06(EDateStr:="113/12/31", SDateStr:="113/01/01", acmYear:=113, acmWordNum:="13-R6")

        ' The order: cases, then the plan subtotal, then the year total, for 113 and then 112, and
        ' one grand total at the end.
        Assert.Equal({"研究案A", "研究案B", "小計", "113年度總計", "研究案C", "小計", "112年度總計", "總計"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcmMemo"))).ToArray())
        Dim a As DataRow = dt.Rows(0)
        ' DataNo numbers the case rows as zero-padded five-digit strings.
        Assert.Equal("00001", a("DataNo"))
        Assert.Equal("A顧問社", a("PayName"))
        Assert.Equal(1000000.0, Val(a("Visa2Money")))
        Assert.Equal(1000000.0, Val(a("TotalMoney")))
        Assert.Equal("113年03月01日", a("ContractDate"))
        Assert.Equal("13A01", a("acvPlanCode"))
        Assert.Equal("委辦計畫甲", a("PlanName"))
        ' The footnote is the stored report 06 memo; & "" turns a missing one into an empty string
        ' on both sides.
        Assert.Equal(Db.Value("SELECT RptMemo FROM codReportMemo WHERE RptYear = 113 AND RptCode = '06'") & "", a("FootMemo"))
        Assert.Equal("無簽約", dt.Rows(1)("Visa2Money"))
        ' The plan subtotal still adds the unsigned case's amount, and shows the plan's budget in thousands.
        Assert.Equal(1600000.0, Val(dt.Rows(2)("Visa2Money")))
        ' The subtotal of paid money is 400,000 + 600,000 = 1,000,000, without A's temporary or
        ' reserved money.
        Assert.Equal(1000000.0, Val(dt.Rows(2)("AcpPayMoney")))
        Assert.Equal("委辦計畫甲(預算總數 5,000千元)", dt.Rows(2)("PlanName"))
        Assert.Equal(1600000.0, Val(dt.Rows(3)("TotalMoney")))
        ' Each year total shows the budget of its own outlay year, the last one included.
        Assert.Equal("預算總數 5,000千元", dt.Rows(3)("PlanName"))
        Assert.Equal("預算總數 800千元", dt.Rows(6)("PlanName"))
        Dim total As DataRow = dt.Rows(7)
        Assert.Equal(1600000.0, Val(total("Visa2Money")))
        ' Paid money over all three cases is 400,000 + 600,000 + 50,000 = 1,050,000.
        Assert.Equal(1050000.0, Val(total("AcpPayMoney")))
        ' The grand TotalMoney 1,650,000 is the 113 year's 1,600,000 plus 50,000 from the 112
        ' block.
        Assert.Equal(1650000.0, Val(total("TotalMoney")))
        ' The grand total row shows the budget text in MyField1, with the 5,000 thousand of year
        ' 113.
        Assert.Equal("預算總數 5,000千元", total("MyField1"))
    End Sub

    <Fact>
    Public Sub Report06WithNoMatchingCaseGivesOneZeroSubtotal()
        ' No case carries this word number, yet the report still returns one subtotal row whose
        ' total is 0.
        Dim dt As DataTable = Report6.ShowRpt06(acmYear:=113, acmWordNum:="13-NONE")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("小計", dt.Rows(0)("AcmMemo"))
        Assert.Equal(0.0, Val(dt.Rows(0)("TotalMoney")))
    End Sub

    <Fact>
    Public Sub Report06PassFlagKeepsOnlyTheCasesInThatReviewState()
        ' Only case 13041 has pass flag "1"; 13042 is left without a flag.
        DAL.FicEntrustDataFinal.InsertData(113, 13041, parPayName:="P顧問社", parAcmMemo:="已審案", parAcpPayMoney:=7000, parPassFlag:="1",
                                           parAcmWordNum:="13-P6", parAcvOutlayYear:=113, parAcmBgtYear:=113)
        DAL.FicEntrustDataFinal.InsertData(113, 13042, parPayName:="Q顧問社", parAcmMemo:="未審案", parAcpPayMoney:=3000,
                                           parAcmWordNum:="13-P6", parAcvOutlayYear:=113, parAcmBgtYear:=113)
        Dim dt As DataTable = Report6.ShowRpt06(acmYear:=113, acmWordNum:="13-P6", parPassFlag:="1")
        Assert.Equal({"已審案", "小計", "113年度總計", "總計"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcmMemo"))).ToArray())
        ' The grand total holds only the 7,000 of the passed case; the 3,000 of the other case is
        ' left out.
        Assert.Equal(7000.0, Val(dt.Rows(3)("AcpPayMoney")))
    End Sub

    ''' <summary>
    ''' InsertData is not given the category, so it is set afterwards with a direct UPDATE on
    ''' acmSubsidyCode.
    ''' </summary>
    Private Shared Sub InsertSubsidyCase(ByVal caseNo As Integer, ByVal payName As String, ByVal memo As String, ByVal catCode As String,
                                         ByVal pay As Double, Optional ByVal keep As Double = 0, Optional ByVal realPay As Double = 0,
                                         Optional ByVal returnMoney As Double = 0)
        DAL.FicSubsidyDataFinal.InsertData(113, caseNo, parPayName:=payName, parAcmMemo:=memo, parPayMoney:=pay, parKeepMoney:=keep,
                                           parAcpRealPayMoney:=realPay, parReturnMoney:=returnMoney, parAcmWordNum:="13-R7",
                                           parAcvOutlayYear:=113, parAcvOutlayCode:="0401")
        Db.Exec("UPDATE ficSubsidyDataFinal SET acmSubsidyCode = @p0 WHERE prjYear = 113 AND prjCaseNo = @p1", catCode, caseNo)
    End Sub

    Private Shared Function Report07Rows(ByVal dt As DataTable) As Dictionary(Of String, DataRow)
        ' Keys by DataNo; ToDictionary throws if two rows share one, so the check also shows that
        ' the keys are unique.
        Return dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("DataNo")))
    End Function

    Private Shared Sub AddReport07Cases()
        ' Case 13081 acts as the marker that the shared Report 07 rows already exist, so every
        ' Report 07 test can call this.
        If DAL.FicSubsidyDataFinal.GetSelectDT(113, 13081).Rows.Count > 0 Then Exit Sub
        ' 13 is the level-1 category, and 1301 and 1302 are its level-2 children; the cases are
        ' tied to the children.
        Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatName, SubCatLevel) VALUES " &
                "('113', '13', N'十三類補助', 1), ('113', '1301', N'社區補助', 2), ('113', '1302', N'學術補助', 2)")
        ' Only this case has kept money, actual payment and returned money: 20,000, 90,000 and
        ' 500.
        InsertSubsidyCase(13081, "甲協會", "社區活動", "1301", 100000, keep:=20000, realPay:=90000, returnMoney:=500)
        InsertSubsidyCase(13082, "甲協會", "社區講座", "1301", 50000)
        InsertSubsidyCase(13083, "乙學會", "學術研討", "1302", 70000)
    End Sub

    <Fact>
    Public Sub Report07SumsSubsidiesByPayeeCategoryAndYear()
        AddReport07Cases()

        Dim rows = Report07Rows(New Report7().ShowRpt07(113, parAcmWordNum:="13-R7"))

        Dim leaf As DataRow = rows("000130100000")
        Assert.Equal("社區補助", leaf("OulName"))
        ' Category 1301 adds 100,000 + 50,000 = 150,000; its TotalMoney 170,000 is that plus the
        ' 20,000 kept.
        Assert.Equal(150000.0, Val(leaf("Pay")))
        Assert.Equal(20000.0, Val(leaf("KeepMoney")))
        Assert.Equal(90000.0, Val(leaf("RealPay")))
        Assert.Equal(170000.0, Val(leaf("TotalMoney")))
        ' The order of the two cases within the category is not fixed, so the memos are sorted
        ' before they are compared.
        Assert.Equal({"社區活動", "社區講座"}, {rows("000130100002")("Memo"), rows("000130100003")("Memo")}.OrderBy(Function(m) m).ToArray())
        Assert.Equal("甲協會", rows("000130100002")("OulName"))
        Assert.Equal("V", rows("000130100002")("subsidy_y"))
        Assert.Equal("小計", rows("000130100004")("OulName"))
        Assert.Equal(150000.0, Val(rows("000130100004")("Pay")))
        Assert.Equal(70000.0, Val(rows("000130200000")("Pay")))
        ' The level-1 category adds its two children; the year and grand totals take level 1 once.
        Dim top As DataRow = rows("000130000000")
        Assert.Equal("十三類補助", top("OulName"))
        ' 150,000 from 1301 plus 70,000 from 1302 gives 220,000; adding the 20,000 kept gives the
        ' TotalMoney of 240,000.
        Assert.Equal(220000.0, Val(top("Pay")))
        Assert.Equal(240000.0, Val(top("TotalMoney")))
        Assert.Equal("113年總計", rows("000zzzzzzzzzz")("OulName"))
        ' The year total is 220,000, not 440,000, so the level-1 row is not added on top of its
        ' children.
        Assert.Equal(220000.0, Val(rows("000zzzzzzzzzz")("Pay")))
        ' The grand total row uses the key zzzzzzzzzzzz and carries the single returned amount of
        ' 500.
        Assert.Equal(500.0, Val(rows("zzzzzzzzzzzz")("ReturnMoney")))
        Assert.Equal(Db.Value("SELECT RptMemo FROM codReportMemo WHERE RptYear = 113 AND RptCode = '07'") & "", rows("zzzzzzzzzzzz")("FootMemo") & "")
    End Sub

    <Fact>
    Public Sub Report07PayeeAndMoneyKindFiltersNarrowTheCases()
        AddReport07Cases()
        ' The name filter matches part of a payee name; only 乙學會's 70,000 case remains, and none
        ' of 甲協會's cases.
        Dim rows = Report07Rows(New Report7().ShowRpt07(113, parAcmWordNum:="13-R7", parPayName:="學會"))
        Assert.Equal(70000.0, Val(rows("zzzzzzzzzzzz")("Pay")))
        Assert.False(rows.ContainsKey("000130100002"))
        ' Money kind 0: only cases with an actual payment.
        rows = Report07Rows(New Report7().ShowRpt07(113, parAcmWordNum:="13-R7", parMoneyKind:="0"))
        ' With money kind 0 only case 13081 has an actual payment, so the grand Pay is its
        ' 100,000.
        Assert.Equal(100000.0, Val(rows("zzzzzzzzzzzz")("Pay")))
    End Sub

    <Fact>
    Public Sub Report07RunTwiceOnOneInstanceGivesTheSameGrandTotals()
        AddReport07Cases()
        Dim report As New Report7()
        report.ShowRpt07(113, parAcmWordNum:="13-R7")
        ' The second run on the same instance must give the single-run totals, 220,000 paid and
        ' 90,000 actually paid, not twice these.
        Dim rows = Report07Rows(report.ShowRpt07(113, parAcmWordNum:="13-R7"))
        Assert.Equal(220000.0, Val(rows("zzzzzzzzzzzz")("Pay")))
        Assert.Equal(90000.0, Val(rows("zzzzzzzzzzzz")("RealPay")))
    End Sub

    <Fact>
    Public Sub Report07WorkUserAndPassFlagNarrowTheCases()
        AddReport07Cases()
        ' Each tuple is case, work user, pass flag and amount; the word number 13-U7 keeps these
        ' cases apart from the 13-R7 set.
        For Each c In {(13051, "u13a", "1", 11000), (13052, "u13b", "1", 22000), (13053, "u13a", "", 44000)}
            DAL.FicSubsidyDataFinal.InsertData(113, c.Item1, parPayName:="丁學會", parAcmMemo:="研討" & c.Item1, parPayMoney:=c.Item4, parPassFlag:=c.Item3,
                                               parAcmWorkUserNo:=c.Item2, parAcmWordNum:="13-U7", parAcvOutlayYear:=113, parAcvOutlayCode:="0401")
            Db.Exec("UPDATE ficSubsidyDataFinal SET acmSubsidyCode = '1302' WHERE prjYear = 113 AND prjCaseNo = @p0", c.Item1)
        Next
        ' User u13a owns 13051 and 13053, so 11,000 + 44,000 = 55,000; pass flag "1" keeps 13051
        ' and 13052, so 11,000 + 22,000 = 33,000.
        Assert.Equal(55000.0, Val(Report07Rows(New Report7().ShowRpt07(113, parAcmWordNum:="13-U7", parAcmWorkUserNo:="u13a"))("zzzzzzzzzzzz")("Pay")))
        Assert.Equal(33000.0, Val(Report07Rows(New Report7().ShowRpt07(113, parAcmWordNum:="13-U7", parPassFlag:="1"))("zzzzzzzzzzzz")("Pay")))
    End Sub
End Class
