Imports System.Collections.Specialized
Imports DB.BeltaLor.DAT
Imports MyDBTools

''' <summary>Part 028 (DBBeltaLorDAT): entrusted and subsidy cases, their memos and activity links, the report tables, report 06. Keys 28001..28999, footnote year 128.</summary>
<Collection("Database")>
Public Class BeltaLorTests
    ''' <summary>The activity keys as the pages hand them on: year, numbers of case, item, award, payment and line.</summary>
    Private Shared Function Activity(ByVal acmNo As Integer, Optional ByVal acmNo1 As Integer = 0, Optional ByVal acmNo2 As Integer = 0,
                                     Optional ByVal acpPayNo As Integer = 0, Optional ByVal acpPayNo1 As Integer = 0) As NameValueCollection
        ' Each key set gets year 113, acvNo "1" and acmNoPrv equal to the case number. Deeper
        ' levels are added only for numbers above zero, so a level left at 0 is absent from the
        ' collection rather than holding "0".
        Dim nvc As New NameValueCollection
        nvc("acmYear") = "113" : nvc("acmNo") = CStr(acmNo) : nvc("acvNo") = "1" : nvc("acmNoPrv") = CStr(acmNo)
        ' In a single-line If, every colon-separated statement belongs to the Then part, so acvNo1
        ' is set only together with acmNo1. The same holds on the next three lines.
        If acmNo1 > 0 Then nvc("acmNo1") = CStr(acmNo1) : nvc("acvNo1") = "1"
        If acmNo2 > 0 Then nvc("acmNo2") = CStr(acmNo2) : nvc("acvNo2") = "1"
        ' The payment level fixes acpPayYear at 113 and acvSubNo at "2", and the payment line
        ' below fixes acvSubNo1 at "3". The report-table row checked in section 5 shows acvSubNo 2
        ' for this reason.
        If acpPayNo > 0 Then nvc("acpPayYear") = "113" : nvc("acpPayNo") = CStr(acpPayNo) : nvc("acvSubNo") = "2"
        If acpPayNo1 > 0 Then nvc("acpPayNo1") = CStr(acpPayNo1) : nvc("acvSubNo1") = "3"
        Return nvc
    End Function

    ' ---------- 1. entrust / subsidy cases and memos ----------

    <Fact>
    Public Sub EntrustAndSubsidyCasesAreInsertedReadMovedAndDeleted()
        ' Amounts and the date go in as strings, but the reads below compare them as Decimal and
        ' Date. So the insert is expected to convert them to the column types.
        Assert.Equal("Y", DAL.ficEntrustData.InsertData(113, 28001, parPrjCaseNum:="委28001", parPayName:="甲顧問公司", parAcmMemo:="委辦研究",
                                                        parV2Money:="1200000", parContractDate:="2024/03/01", parAcpPayMoney:="300000",
                                                        parGov_y:="V", parCreateUser:="u28"))
        Dim dt As DataTable = DAL.ficEntrustData.GetSelectDT(113, 28001)
        Assert.Equal("甲顧問公司", dt.Rows(0)("PayName"))
        Assert.Equal(1200000D, CDec(dt.Rows(0)("V2Money")))
        Assert.Equal(#3/1/2024#, dt.Rows(0)("ContractDate"))
        Assert.Equal("V", dt.Rows(0)("gov_y"))
        ' The key is taken: the second insert fails and the first row stays as it was.
        Assert.Throws(Of SqlException)(Function() DAL.ficEntrustData.InsertData(113, 28001, parPayName:="乙"))
        ' After the rejected duplicate insert, the original payee must still be there, so a key
        ' clash leaves the existing row untouched.
        Assert.Equal("甲顧問公司", DAL.ficEntrustData.GetSelectDT(113, 28001).Rows(0)("PayName"))

        ' The update moves the case to number 28002 and rewrites every column.
        Assert.Equal("Y", DAL.ficEntrustData.UpdateData(113, 28002, parPayName:="乙顧問公司", parV2Money:="1250000", parReserveMoney:="50000",
                                                        parOldPrjYear:=113, parOldPrjCaseNo:=28001))
        ' UpdateData with the old year and number moves the case, so nothing is left under 28001.
        Assert.Equal(0, DAL.ficEntrustData.GetSelectDT(113, 28001).Rows.Count)
        dt = DAL.ficEntrustData.GetSelectDT(113, 28002)
        Assert.Equal(50000D, CDec(dt.Rows(0)("ReserveMoney")))
        ' ContractDate was not passed to the update and comes back NULL, which shows the update
        ' writes every column and not only the ones given.
        Assert.True(IsDBNull(dt.Rows(0)("ContractDate")))
        Assert.Equal("Y", DAL.ficEntrustData.DeleteData(113, 28002))
        Assert.Equal(0, DAL.ficEntrustData.GetSelectDT(113, 28002).Rows.Count)

        ' Subsidy cases use the same year-and-number key as entrusted cases but with their own
        ' columns (OulName, KeepMoney, markdate).
        Assert.Equal("Y", DAL.ficSubsidyData.InsertData(113, 28011, parOulName:="丙協會", parAcmMemo:="社區活動", parPayMoney:="80000",
                                                        parKeepMoney:="20000", parTotalMoney:="100000", parMarkdate:="2024/06/30", parSubsidy_y:="V"))
        dt = DAL.ficSubsidyData.GetSelectDT(113, 28011)
        Assert.Equal("丙協會", dt.Rows(0)("OulName"))
        Assert.Equal(20000D, CDec(dt.Rows(0)("KeepMoney")))
        Assert.Equal(#6/30/2024#, dt.Rows(0)("markdate"))
        ' No old keys are given, so the update rewrites 28011 in place. KeepMoney is omitted here,
        ' which is why it reads back as NULL.
        Assert.Equal("Y", DAL.ficSubsidyData.UpdateData(113, 28011, parOulName:="丙協會", parPayMoney:="90000", parReturnMoney:="1500"))
        dt = DAL.ficSubsidyData.GetSelectDT(113, 28011)
        Assert.Equal(90000D, CDec(dt.Rows(0)("PayMoney")))
        Assert.Equal(1500D, CDec(dt.Rows(0)("ReturnMoney")))
        Assert.True(IsDBNull(dt.Rows(0)("KeepMoney")))
        Assert.Equal("Y", DAL.ficSubsidyData.DeleteData(113, 28011))
        Assert.Equal(0, DAL.ficSubsidyData.GetSelectDT(113, 28011).Rows.Count)
    End Sub

    <Fact>
    Public Sub EntrustAndSubsidyMemosAreInsertedReadMovedAndDeleted()
        ' The fourth argument is the alias number (7), read back as memoAliasNo. The footnote
        ' section orders memos by this value.
        Assert.Equal("Y", DAL.ficEntrustMemo.InsertData(113, 28001, "契約未完成", 7, parMemoShowFlag:="1"))
        Dim dt As DataTable = DAL.ficEntrustMemo.GetSelectDT(113, 28001)
        Assert.Equal("契約未完成", dt.Rows(0)("Memo"))
        Assert.Equal(7, CInt(dt.Rows(0)("memoAliasNo")))
        ' The old memo keys move the memo from 28001 to 28002. The show flag is not passed again,
        ' so it becomes NULL.
        Assert.Equal("Y", DAL.ficEntrustMemo.UpdateData(113, 28002, "展延履約", 8, parOldMemoYear:=113, parOldMemoNo:=28001))
        Assert.Equal(0, DAL.ficEntrustMemo.GetSelectDT(113, 28001).Rows.Count)
        dt = DAL.ficEntrustMemo.GetSelectDT(113, 28002)
        Assert.Equal("展延履約", dt.Rows(0)("Memo"))
        Assert.True(IsDBNull(dt.Rows(0)("memoShowFlag")))
        Assert.Equal("Y", DAL.ficEntrustMemo.DeleteData(113, 28002))
        Assert.Equal(0, DAL.ficEntrustMemo.GetSelectDT(113, 28002).Rows.Count)

        Assert.Equal("Y", DAL.ficSubsidyMemo.InsertData(113, 28011, "已繳回結餘", 9))
        Assert.Equal("已繳回結餘", DAL.ficSubsidyMemo.GetSelectDT(113, 28011).Rows(0)("Memo"))
        ' Without old keys the subsidy memo is rewritten under the same key 28011.
        Assert.Equal("Y", DAL.ficSubsidyMemo.UpdateData(113, 28011, "尚未結案", 9))
        Assert.Equal("尚未結案", DAL.ficSubsidyMemo.GetSelectDT(113, 28011).Rows(0)("Memo"))
        Assert.Equal("Y", DAL.ficSubsidyMemo.DeleteData(113, 28011))
        Assert.Equal(0, DAL.ficSubsidyMemo.GetSelectDT(113, 28011).Rows.Count)
    End Sub

    ' ---------- 2. activity links ----------

    <Fact>
    Public Sub ActivityCaseLinksAreInsertedPassedAndDeleted()
        ' An activity with only a case level, which gives a key of thirteen numbers with zeros for
        ' the missing levels.
        Dim act As String = BeltaLor.GetActKeys(Activity(28021))
        DAL.ficEntrustData.InsertData(113, 28021, parPayName:="丁顧問社")
        DAL.ficSubsidyData.InsertData(113, 28022, parOulName:="戊協會", parPayMoney:="5000")

        ' The link stores the case as "year:number". The read below joins that key to the
        ' entrusted case, which is how PayName appears without being stored on the link.
        Assert.Equal("Y", DAL.RelActEntrustDtl.InsertData(act, "113:28021", parCreateUser:="u28", parPassFlag:="0"))
        Dim dt As DataTable = DAL.RelActEntrustDtl.GetSelectDT(act)
        Assert.Equal("丁顧問社", dt.Rows(0)("PayName"))
        Assert.Equal("0", dt.Rows(0)("PassFlag"))
        ' UpdatePassFlag touches only the approval fields: CreateUser from the insert survives.
        ' UpdateData, by contrast, rewrites whole rows.
        Assert.Equal("Y", DAL.RelActEntrustDtl.UpdatePassFlag(act, "113:28021", parModifyUser:="u28", parPassFlag:="1", parPassDate:="2024/07/01"))
        dt = DAL.RelActEntrustDtl.GetSelectDT(act, "113:28021")
        Assert.Equal("1", dt.Rows(0)("PassFlag"))
        Assert.Equal("u28", dt.Rows(0)("CreateUser"))
        ' The drop-down read returns the activity key itself in ActKeys.
        Assert.Equal(act, DAL.RelActEntrustDtl.GetSelectDataForDDL(act).Rows(0)("ActKeys"))
        Assert.Equal("Y", DAL.RelActEntrustDtl.DeleteData(act, "113:28021"))
        Assert.Equal(0, DAL.RelActEntrustDtl.GetSelectDT(act).Rows.Count)

        Assert.Equal("Y", DAL.RelActSubSidyDtl.InsertData(act, "113:28022", parCreateUser:="u28"))
        dt = DAL.RelActSubSidyDtl.GetSelectDT(act)
        Assert.Equal("戊協會", dt.Rows(0)("OulName"))
        Assert.Equal(5000D, CDec(dt.Rows(0)("PayMoney")))
        Assert.Equal("Y", DAL.RelActSubSidyDtl.UpdatePassFlag(act, "113:28022", parPassFlag:="1"))
        Assert.Equal("1", DAL.RelActSubSidyDtl.GetSelectDT(act, "113:28022").Rows(0)("PassFlag"))
        Assert.Equal(1, DAL.RelActSubSidyDtl.GetSelectDataForDDL(act).Rows.Count)
        ' The next case key under this activity is the last linked case number plus one in the
        ' same year: 28022 + 1 gives "113:28023".
        Assert.Equal("113:28023", DAL.RelActSubSidyDtl.GetMaxPKCode(act))
        Assert.Equal("Y", DAL.RelActSubSidyDtl.DeleteData(act, "113:28022"))
        Assert.Equal(0, DAL.RelActSubSidyDtl.GetSelectDT(act).Rows.Count)
    End Sub

    <Fact>
    Public Sub ActivityMemoLinksAreInsertedMovedAndDeleted()
        Dim act As String = BeltaLor.GetActKeys(Activity(28031))
        DAL.ficEntrustMemo.InsertData(113, 28031, "分年付款", 31)
        DAL.ficEntrustMemo.InsertData(113, 28032, "尚未驗收", 32)
        DAL.ficSubsidyMemo.InsertData(113, 28033, "補助款已撥付", 33)

        ' Arguments are activity, case key and memo key. Here case 28031 is linked to memo 28031,
        ' whose text is joined in on read.
        Assert.Equal("Y", DAL.RelEntrustMemo.InsertData(act, "113:28031", "113:28031"))
        Assert.Equal("分年付款", DAL.RelEntrustMemo.GetSelectDT(act).Rows(0)("Memo"))
        ' parOldMemoKeys moves the link to memo 28032. The read then shows 尚未驗收, so the memo text
        ' comes from the memo table and is not copied onto the link.
        Assert.Equal("Y", DAL.RelEntrustMemo.UpdateData(act, "113:28031", "113:28032", parOldMemoKeys:="113:28031"))
        Dim dt As DataTable = DAL.RelEntrustMemo.GetSelectDT(act, "113:28031")
        Assert.Equal("113:28032", dt.Rows(0)("MemoKeys"))
        Assert.Equal("尚未驗收", dt.Rows(0)("Memo"))
        ' A memo link is deleted only by its full key of activity, case key and memo key.
        Assert.Equal("Y", DAL.RelEntrustMemo.DeleteData(act, "113:28031", "113:28032"))
        Assert.Equal(0, DAL.RelEntrustMemo.GetSelectDT(act).Rows.Count)

        ' Case key 28034 has no subsidy case row. The link is still stored and read back with its
        ' memo text.
        Assert.Equal("Y", DAL.RelSubSidyMemo.InsertData(act, "113:28034", "113:28033"))
        dt = DAL.RelSubSidyMemo.GetSelectDT(act)
        Assert.Equal("補助款已撥付", dt.Rows(0)("Memo"))
        ' For subsidy memo links the case key is the part that moves, given through
        ' parOldPrjCaseKeys.
        Assert.Equal("Y", DAL.RelSubSidyMemo.UpdateData(act, "113:28035", "113:28033", parOldPrjCaseKeys:="113:28034"))
        Assert.Equal("113:28035", DAL.RelSubSidyMemo.GetSelectDT(act).Rows(0)("PrjCaseKeys"))
        Assert.Equal("Y", DAL.RelSubSidyMemo.DeleteData(act, "113:28035", "113:28033"))
        Assert.Equal(0, DAL.RelSubSidyMemo.GetSelectDT(act).Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadsOnTheCallersConnectionKeepItsTransaction()
        Dim act As String = BeltaLor.GetActKeys(Activity(28081))
        DAL.ficEntrustData.InsertData(113, 28081, parPayName:="壬顧問社")
        DAL.ficSubsidyData.InsertData(113, 28082, parOulName:="癸協會")
        DAL.ficEntrustMemo.InsertData(113, 28081, "待驗收", 81)
        DAL.ficSubsidyMemo.InsertData(113, 28082, "待核銷", 82)

        ' As a page saving the links in one transaction reads them back on it before committing.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' All four links are written inside the open transaction and are not yet committed
            ' when they are read back.
            DAL.RelActEntrustDtl.InsertData(act, "113:28081", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelActSubSidyDtl.InsertData(act, "113:28082", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelEntrustMemo.InsertData(act, "113:28081", "113:28081", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.RelSubSidyMemo.InsertData(act, "113:28082", "113:28082", parSqlCn:=cn, parSqlTrans:=trans)

            ' The transaction argument is named parTrans on some classes and parSqlTrans on
            ' others, so each named argument has to match the signature of the class it is passed
            ' to.
            Assert.Equal("壬顧問社", DAL.RelActEntrustDtl.GetSelectDT(act, parSqlCn:=cn, parTrans:=trans).Rows(0)("PayName"))
            Assert.Equal("癸協會", DAL.RelActSubSidyDtl.GetSelectDT(act, parSqlCn:=cn, parTrans:=trans).Rows(0)("OulName"))
            Assert.Equal("待驗收", DAL.RelEntrustMemo.GetSelectDT(act, parSqlCn:=cn, parTrans:=trans).Rows(0)("Memo"))
            ' The subsidy-memo drop-down returns the memo key (MemoKeys), not the case key.
            Assert.Equal("113:28082", DAL.RelSubSidyMemo.GetSelectDataForDDL(act, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("MemoKeys"))
            Assert.Equal(1, DAL.ficEntrustData.GetPrimaryKeyDataDT(113, 28081, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ficSubsidyData.GetPrimaryKeyDataDT(113, 28082, parSqlCn:=cn, parTrans:=trans).Rows.Count)
            Assert.Equal("待驗收", DAL.ficEntrustMemo.GetSelectDT(113, 28081, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("Memo"))
            Assert.Equal("待核銷", DAL.ficSubsidyMemo.GetSelectDT(113, 28082, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("Memo"))
            ' Given only the transaction, a read leaves its connection open too.
            Assert.Equal(1, DAL.RelActSubSidyDtl.GetPrimaryKeyDataDT(act, parTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ficEntrustMemo.GetPrimaryKeyDataDT(113, 28081, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ficEntrustData.GetPrimaryKeyDataDT(113, 28081, parTrans:=trans).Rows.Count)
            ' Commit can succeed only if no read above closed the connection or ended the
            ' transaction. The counts after the Using block then run on new connections and see
            ' the committed links.
            trans.Commit()
        End Using

        Assert.Equal(1, DAL.RelActEntrustDtl.GetSelectDT(act).Rows.Count)
        Assert.Equal(1, DAL.RelActSubSidyDtl.GetSelectDT(act).Rows.Count)
        Assert.Equal(1, DAL.RelEntrustMemo.GetSelectDT(act).Rows.Count)
        Assert.Equal(1, DAL.RelSubSidyMemo.GetSelectDT(act).Rows.Count)
    End Sub

    <Fact>
    Public Sub MemoReadsTakeTheCallersWhereParameters()
        DAL.ficSubsidyMemo.InsertData(113, 28091, "結餘繳回", 91)
        DAL.ficSubsidyMemo.InsertData(113, 28092, "延期結案", 92)
        DAL.ficEntrustMemo.InsertData(113, 28093, "分期驗收", 93)
        ' The caller's parameters travel with the where text. Each name added here has to match a
        ' placeholder in parWhereTxt.
        Dim prm As New DBBaseTool.ParameterCollection
        prm.Add(DBSQLTool.GetSqlParameter("@parAlias", 92, SqlDbType.Int))
        ' The where text starts with " And", so it is appended to the read's own year condition.
        ' Only alias 92 matches, which leaves out 28091 of the same year.
        Dim dt As DataTable = DAL.ficSubsidyMemo.GetSelectData(113, parWhereTxt:=" And memoAliasNo = @parAlias", parParams:=prm)
        Assert.Equal({"延期結案"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Memo"))).ToArray())

        prm = New DBBaseTool.ParameterCollection
        prm.Add(DBSQLTool.GetSqlParameter("@parAlias", 93, SqlDbType.Int))
        ' The entrusted-memo drop-down accepts the same filter and returns the memo number in
        ' memoNo.
        Assert.Equal(28093, CInt(DAL.ficEntrustMemo.GetSelectDataForDDL(113, parWhereTxt:=" And memoAliasNo = @parAlias", parParams:=prm).Rows(0)("memoNo")))
    End Sub

    <Fact>
    Public Sub NextMemoKeyOfALinkAddsOneToTheLastMemoNumber()
        Dim act As String = BeltaLor.GetActKeys(Activity(28101))
        DAL.ficSubsidyMemo.InsertData(113, 28101, "待補正", 101)
        DAL.ficEntrustMemo.InsertData(113, 28102, "待補正", 102)
        DAL.RelSubSidyMemo.InsertData(act, "113:28103", "113:28101")
        DAL.RelEntrustMemo.InsertData(act, "113:28104", "113:28102")

        ' The next memo key of a link is the memo number it holds plus one: subsidy memo 28101
        ' gives "113:28102", and entrusted memo 28102 gives "113:28103".
        Assert.Equal("113:28102", DAL.RelSubSidyMemo.GetMaxPKCode(act, "113:28103"))
        Assert.Equal("113:28103", DAL.RelEntrustMemo.GetMaxPKCode(act, "113:28104"))
    End Sub

    ' ---------- 3. activity key ----------

    <Fact>
    Public Sub ActivityKeyJoinsTheThirteenNumbersWithZeroForTheMissingOnes()
        Assert.Equal("113:28041:1:2:1:0:0:113:5:2:0:0:28041", BeltaLor.GetActKeys(Activity(28041, acmNo1:=2, acpPayNo:=5)))
    End Sub

    ' ---------- 4. payee and memo of an activity ----------

    <Fact>
    Public Sub ActivityPayeeAndMemoComeFromTheDeepestLevelGiven()
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmPayName, acmMemo) VALUES (113, 28041, N'案件廠商', N'案件摘要')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayCode) VALUES (113, 28041, 1, '0201')")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmPayName, acmMemo) VALUES (113, 28041, 2, N'支出廠商', N'支出摘要')")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvOutlayCode) VALUES (113, 28041, 1, 2, 1, '0202')")
        Db.Exec("INSERT INTO actmain2 (acmYear, acmNo, acmNo1, acmNo2, acmPayName, acmMemo) VALUES (113, 28041, 2, 3, N'決標廠商', N'決標摘要')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMemo) VALUES (113, 28041, 113, 5, N'請款廠商', N'請款摘要')")
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvOutlayCode) VALUES (113, 28041, 113, 5, 1, 2, 1, 3, 1, 2, '0203')")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayName, acpMemo) VALUES (113, 28041, 113, 5, 4, N'細項廠商', N'細項摘要')")
        ' The payment-line visa row has no acvOutlayCode, so the deepest level must borrow one
        ' from the level above.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1) " &
                "VALUES (113, 28041, 113, 5, 1, 2, 1, 3, 1, 2, 4, 3)")

        ' With only the case level given, the case's own payee, memo and visa outlay code are
        ' returned.
        Dim caseRow As DataRow = BeltaLor.GetActDefData(Activity(28041)).Rows(0)
        Assert.Equal({"案件廠商", "案件摘要", "0201"}, {caseRow("PayName"), caseRow("Memo"), caseRow("acvOutlayCode")})
        Dim itemRow As DataRow = BeltaLor.GetActDefData(Activity(28041, acmNo1:=2)).Rows(0)
        Assert.Equal({"支出廠商", "支出摘要", "0202"}, {itemRow("PayName"), itemRow("Memo"), itemRow("acvOutlayCode")})
        ' Positional arguments here mean item 2 and award 3. The award's payee is returned.
        Assert.Equal("決標廠商", BeltaLor.GetActDefData(Activity(28041, 2, 3)).Rows(0)("PayName"))
        ' Adding payment 5 makes the payment's memo the answer.
        Assert.Equal("請款摘要", BeltaLor.GetActDefData(Activity(28041, 2, 3, 5)).Rows(0)("Memo"))
        ' The payment line has no outlay code of its own and takes its payment's line's.
        Dim lineRow As DataRow = BeltaLor.GetActDefData(Activity(28041, 2, 3, 5, 4)).Rows(0)
        Assert.Equal({"細項廠商", "細項摘要", "0203"}, {lineRow("PayName"), lineRow("Memo"), lineRow("acvOutlayCode")})
    End Sub

    ' ---------- 5. report tables ----------

    <Fact>
    Public Sub PassedLinksAreCopiedToTheReportTablesAndRemoved()
        ' Payment 6 of case 28051 with no item or award, so acmNo1 reads back as 0 in the report
        ' row.
        Dim act As String = BeltaLor.GetActKeys(Activity(28051, acpPayNo:=6))
        DAL.ficEntrustData.InsertData(113, 28051, parPayName:="己顧問社", parAcmMemo:="調查案", parV2Money:="400000", parGov_y:="V", parMemo1:="分年")
        DAL.ficEntrustData.InsertData(113, 28052, parPayName:="庚顧問社")
        DAL.ficSubsidyData.InsertData(113, 28053, parOulName:="辛協會", parPayMoney:="70000", parFinish_y:="V")
        ' Case 28051 is linked as passed and 28052 as not passed. Only passed links are expected
        ' in Report6.
        DAL.RelActEntrustDtl.InsertData(act, "113:28051", parCreateUser:="u28", parPassFlag:="1")
        DAL.RelActEntrustDtl.InsertData(act, "113:28052", parPassFlag:="0")
        DAL.RelActSubSidyDtl.InsertData(act, "113:28053", parPassFlag:="1")

        ' As the approval page does: both copies on its connection, inside its transaction; twice.
        For i As Integer = 1 To 2
            ' Both copies run twice inside the page's transaction, so a second run must not add
            ' rows. The count below expects one Report6 row, for 28051 only.
            Using cn As SqlConnection = Db.Connection()
                cn.Open()
                Dim trans As SqlTransaction = cn.BeginTransaction()
                BeltaLor.AutoSavePassDataToReport6(act, "113:28051", cn, trans)
                BeltaLor.AutoSavePassDataToReport6(act, "113:28052", cn, trans)
                BeltaLor.AutoSavePassDataToReport7(act, "113:28053", cn, trans)
                trans.Commit()
            End Using
        Next

        Assert.Equal("1", CStr(Db.Value("SELECT COUNT(*) FROM Report6 WHERE ActKeys = @p0", act)))
        ' The expected fields are the thirteen-part activity key's numbers, the entrusted case's
        ' payee, award, flag, memo1, the link's CreateUser, the case key and the auto-save flag
        ' "1".
        Assert.Equal("113|28051|1|0|113|6|2|28051|己顧問社|400000|V|分年|u28|113:28051|1",
                     Db.Value("SELECT LTRIM(acmYear) + '|' + LTRIM(acmNo) + '|' + LTRIM(acvNo) + '|' + LTRIM(acmNo1) + '|' + LTRIM(acpPayYear) + '|' + LTRIM(acpPayNo) + '|' + LTRIM(acvSubNo) + '|' + LTRIM(acmNoPrv) " &
                              "+ '|' + PayName + '|' + LTRIM(CAST(V2Money AS int)) + '|' + gov_y + '|' + memo1 + '|' + CreateUser + '|' + PrjCaseKeys + '|' + AutoSaveFlag FROM Report6 WHERE ActKeys = @p0", act))
        Assert.Equal("辛協會|70000|V", Db.Value("SELECT OulName + '|' + LTRIM(CAST(PayMoney AS int)) + '|' + finish_y FROM Report7 WHERE ActKeys = @p0 AND PrjCaseKeys = '113:28053'", act))

        ' Removal is by activity and case key. The sum of both counts must reach zero, so Report7
        ' is cleared as well.
        BeltaLor.AutoDelReport6Data(act, "113:28051")
        BeltaLor.AutoDelReport7Data(act, "113:28053")
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM Report6 WHERE ActKeys = @p0", act)) + CInt(Db.Value("SELECT COUNT(*) FROM Report7 WHERE ActKeys = @p0", act)))
    End Sub

    ' ---------- 6. report 06 ----------

    ''' <summary>Case AcmNo of word number 28-R6 (or wordNum): visa line 1 (plan Plan, outlay 0251 of outlayYear) and payment 1 on it, paid 113/4/10.</summary>
    Private Shared Sub PaidCase(ByVal acmNo As Integer, ByVal payName As String, ByVal memo As String, ByVal plan As String, ByVal visaMoney As Decimal, ByVal payMoney As Decimal,
                                Optional ByVal wordNum As String = "28-R6", Optional ByVal outlayYear As Integer = 113)
        ' The placeholders follow the argument order, so @p3 is wordNum in this statement but
        ' outlayYear in the visa statements below.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtYear, acmPayName, acmMemo, acmMarkDate) VALUES (113, @p0, @p3, 113, @p1, @p2, '2024-03-05')", acmNo, payName, memo, wordNum)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, @p0, 1, @p1, @p3, '0251', @p2)", acmNo, plan, visaMoney, outlayYear)
        ' Payment kind '1' dated 2024-04-10 is the paid amount. Report 06 shows the date in the
        ' ROC calendar: 2024 − 1911 = 113, printed 113年04月10日.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind, acpMarkDate) VALUES (113, @p0, 113, 1, '1', '2024-04-10')", acmNo)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) " &
                "VALUES (113, @p0, 113, 1, 1, 0, 0, 0, 0, 1, @p1, @p3, '0251', @p2)", acmNo, plan, payMoney, outlayYear)
    End Sub

    ''' <summary>Two paid cases of plan 28A01 under word number 28-R6; the first is linked to entrusted case 113:28061 and keeps 100000 for next year, the second carries 50000 payable.</summary>
    Private Shared Sub AddReport06Cases()
        ' Both report 06 tests call this setup. Once entrusted case 28061 exists, later calls
        ' return at once instead of inserting duplicate keys.
        If DAL.ficEntrustData.GetSelectDT(113, 28061).Rows.Count > 0 Then Exit Sub
        ' Both payment plan codes 28A0101 and 28A0102 begin with 28A01, and the report gives them
        ' one subtotal named after this plan.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES ('113', '28A01', N'委辦計畫乙', 3)")
        ' The budget of 3,000,000 appears in thousands as "3,000千元".
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtDate) VALUES (113, 28061, 113, '28A01', '0251', 3000000, '2024-01-02')")
        PaidCase(28061, "甲廠商", "甲摘要", "28A0101", 500000, 400000)
        PaidCase(28062, "乙廠商", "乙摘要", "28A0102", 650000, 600000)
        ' The year-end carry-over payments (kind 2): a reserve of case 28061, a payable of case 28062.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind) VALUES (113, 28061, 113, 9, '2'), (113, 28062, 113, 9, '2')")
        ' The 100000 reserve of 28061 is expected in ReserveMoney, and the 50000 payable of 28062
        ' in VisaMoney.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvDesc) " &
                "VALUES (113, 28061, 113, 9, 1, 0, 0, 0, 0, 1, '28A0101', 113, '0251', 100000, N'保留數準備結轉'), " &
                "(113, 28062, 113, 9, 1, 0, 0, 0, 0, 1, '28A0102', 113, '0251', 50000, N'歲出應付款結轉')")
        ' The entrusted award of 1000000 becomes Visa2Money of the linked row, and its memo 研究案A
        ' replaces the case memo 甲摘要.
        DAL.ficEntrustData.InsertData(113, 28061, parPayName:="A顧問社", parAcmMemo:="研究案A", parV2Money:="1000000", parContractDate:="2024/03/01",
                                      parGov_y:="V", parMemo1:="分年")
        DAL.RelActEntrustDtl.InsertData("113:28061:1:0:0:0:0:113:1:1:0:0:28061", "113:28061", parPassFlag:="1", parAttachFilesCode:="F28061")
        Db.Exec("INSERT INTO fileDetail (fimPK, fidName, fidExtension) VALUES ('F28061', N'契約書', '.pdf')")
    End Sub

    <Fact>
    Public Sub Report06ListsThePaidCasesWithTheirEntrustedValuesAndTotals()
        AddReport06Cases()

        ' Dates are given in ROC-year form, matching acmYear 113.
        Dim dt As DataTable = Report6.ShowRpt06(EDateStr:="113/12/31", SDateStr:="113/01/01", acmYear:=113, acmWordNum:="28-R6")

        Assert.Equal({"研究案A", "乙摘要", "小計", "113年度總計", "總計"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcmMemo"))).ToArray())
        ' The linked payment shows the entrusted case's payee, award, contract date, flags and memo with its file.
        Dim a As DataRow = dt.Rows(0)
        Assert.Equal({"A顧問社", "113年03月01日", "113年04月10日", "委辦計畫乙", "V", "分年、契約書.pdf", "28-R6-0-0-1-0"},
                     {a("PayName"), a("ContractDate"), a("ContractEDate"), a("PlanName"), a("gov_y"), a("memo1"), a("acmWordNum")})
        ' Row totals are paid plus carried over: 400000 + 100000 = 500000.
        Assert.Equal({1000000.0, 400000.0, 100000.0, 500000.0}, {Val(a("Visa2Money")), Val(a("AcpPayMoney")), Val(a("ReserveMoney")), Val(a("TotalMoney"))})
        ' Concatenating with "" makes a missing footnote compare as an empty string.
        Assert.Equal(Db.Value("SELECT RptMemo FROM codReportMemo WHERE RptYear = 113 AND RptCode = '06'") & "", a("FootMemo"))
        ' The unlinked payment keeps its case's payee; its payable carried over shows in VisaMoney.
        Dim b As DataRow = dt.Rows(1)
        Assert.Equal("乙廠商", b("PayName"))
        ' The unlinked row has no award; its total is 600000 + 50000 = 650000.
        Assert.Equal({0.0, 600000.0, 50000.0, 650000.0}, {Val(b("Visa2Money")), Val(b("AcpPayMoney")), Val(b("VisaMoney")), Val(b("TotalMoney"))})
        Dim subtotal As DataRow = dt.Rows(2)
        ' The subtotal adds both rows: paid 400000 + 600000 = 1000000, and total 500000 + 650000 =
        ' 1150000.
        Assert.Equal({1000000.0, 1000000.0, 50000.0, 100000.0, 1150000.0},
                     {Val(subtotal("Visa2Money")), Val(subtotal("AcpPayMoney")), Val(subtotal("VisaMoney")), Val(subtotal("ReserveMoney")), Val(subtotal("TotalMoney"))})
        Assert.Equal("委辦計畫乙(預算總數 3,000千元)", subtotal("PlanName"))
        Assert.Equal(1150000.0, Val(dt.Rows(4)("TotalMoney")))
        Assert.Equal("預算總數 3,000千元", dt.Rows(4)("MyField1"))
    End Sub

    <Fact>
    Public Sub Report06PassFlagAndPayeeFiltersNarrowTheList()
        AddReport06Cases()
        ' Only unpassed links count: the payment keeps its own payee and has no award.
        Dim dt As DataTable = Report6.ShowRpt06(acmYear:=113, acmWordNum:="28-R6", parPassFlag:="0")
        Dim a As DataRow = dt.Rows.Cast(Of DataRow).Single(Function(r) r("AcmMemo").Equals("甲摘要"))
        Assert.Equal({"甲廠商", "0"}, {a("PayName"), CStr(Val(a("Visa2Money")))})
        ' The payee filter "乙" keeps only case 28062's payment, followed by its subtotal and
        ' totals.
        dt = Report6.ShowRpt06(acmYear:=113, acmWordNum:="28-R6", parPayName:="乙")
        Assert.Equal({"乙摘要", "小計", "113年度總計", "總計"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcmMemo"))).ToArray())
    End Sub

    <Fact>
    Public Sub Report06YearTotalsShowTheBudgetOfTheYearTheyClose()
        ' Plan 28D01 exists only in code version 112, and its budget is split over outlays 0251
        ' (200000) and 0252 (100000).
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES ('113', '28C01', N'委辦計畫丙', 3), ('112', '28D01', N'委辦計畫丁', 3)")
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtDate) VALUES " &
                "(113, 28111, 113, '28C01', '0251', 1000000, '2024-01-02'), (113, 28112, 112, '28D01', '0251', 200000, '2024-01-02'), " &
                "(113, 28113, 112, '28D01', '0252', 100000, '2024-01-02')")
        PaidCase(28111, "丙廠商", "丙摘要", "28C0101", 500000, 400000, "28-R7")
        ' The second case is charged to outlay year 112, so it falls into a second year group
        ' after 113.
        PaidCase(28112, "丁廠商", "丁摘要", "28D0101", 300000, 250000, "28-R7", 112)

        Dim dt As DataTable = Report6.ShowRpt06(EDateStr:="113/12/31", SDateStr:="113/01/01", acmYear:=113, acmWordNum:="28-R7")

        ' Year groups run from 113 down to 112, each closed by a subtotal and a year total, then
        ' one grand total.
        Assert.Equal({"丙摘要", "小計", "113年度總計", "丁摘要", "小計", "112年度總計", "總計"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcmMemo"))).ToArray())
        ' The year total met at the next year's first row looks up the closing year's last plan.
        Assert.Equal({"28C01", "預算總數 1,000千元"}, {dt.Rows(2)("acvPlanCode"), dt.Rows(2)("PlanName")})
        ' The last year total looks up the plan's whole budget, as the one above does, not the 0251 part of its subtotal.
        Assert.Equal("預算總數 300千元", dt.Rows(5)("PlanName"))
    End Sub

    ' ---------- 7. report 06 footnotes ----------

    <Fact>
    Public Sub Report06FootnotesFoldTheYearsMemosInAliasOrder()
        ' The alias numbers are inserted out of order (2, then 1) so that ordering by alias can be
        ' seen in the result.
        DAL.ficEntrustMemo.InsertData(128, 28071, "分年付款", 2)
        DAL.ficEntrustMemo.InsertData(128, 28072, "尚未結案", 1)

        Dim dt As DataTable = Report6.GetAllMemoDT(128)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, CInt(dt.Rows(0)("memoNo")))
        ' The year's memos fold into one row with memoNo 1. Each becomes "註n：text" plus a line
        ' break, in ascending alias order.
        Assert.Equal("註1：尚未結案" & vbCrLf & "註2：分年付款" & vbCrLf, dt.Rows(0)("Memo"))

        ' Stored twice: the year keeps one footnote row for report 06.
        Report6.UpdateCodReportMemo(128)
        ' A second store must replace the year's report 06 footnote rather than add one. The count
        ' is expected to be 1.
        Report6.UpdateCodReportMemo(128)
        Assert.Equal("1|註1：尚未結案" & vbCrLf & "註2：分年付款" & vbCrLf,
                     Db.Value("SELECT LTRIM(COUNT(*)) + '|' + MAX(RptMemo) FROM codReportMemo WHERE RptYear = 128 AND RptCode = '06'"))
    End Sub

    ' ---------- 8. flag converters ----------

    <Fact>
    Public Sub ReportFlagsConvertBetweenCheckMarksAndBooleans()
        ' "1" and "True" print as the check mark "V"; "0" and Nothing print as empty.
        Assert.Equal({"V", "V", "", ""}, {BeltaLor.ConvetBoolenToRptString("1"), BeltaLor.ConvetBoolenToRptString("True"),
                                          BeltaLor.ConvetBoolenToRptString("0"), BeltaLor.ConvetBoolenToRptString(Nothing)})
        ' Only "V" reads back as True, so "1" converts to "V" but "1" itself reads as False.
        Assert.Equal({True, False, False}, {BeltaLor.ConvetRptStringToBoolen("V"), BeltaLor.ConvetRptStringToBoolen(""), BeltaLor.ConvetRptStringToBoolen("1")})
    End Sub
End Class
