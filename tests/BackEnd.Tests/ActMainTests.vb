Imports DB.ActMain.DAT

''' <summary>
''' Runs in the shared "Database" collection with the other database tests; it uses cases 3001 to
''' 3070 of year 113.
''' </summary>
<Collection("Database")>
Public Class ActMainTests
    <Fact>
    Public Sub InsertReadUpdateDeleteOneCase()
        ' Insert returns "Y" on success; the mark date goes in as text and comes back as a date
        ' below.
        Assert.Equal("Y", DAL.ActMain.InsertData(113, 3001, parAcmKidNum:="A1", parAcmMonth:=5, parAcmWordNum:="11300001",
                                                  parAcmMarkDate:="2024/05/20", parAcmMoney:=1500.5, parAcmMemo:="出差旅費", parAcmCreateUser:="王小明"))

        Dim dt As DataTable = DAL.ActMain.GetSelectData(113, 3001)
        Assert.Equal(1, dt.Rows.Count)
        ' The read's table is named after the table it came from.
        Assert.Equal("actMain", dt.TableName)
        Assert.Equal("出差旅費", dt.Rows(0)("acmMemo"))
        ' The money keeps its fraction: 1500.5 reads back as 1500.5D.
        Assert.Equal(1500.5D, CDec(dt.Rows(0)("acmMoney")))
        Assert.Equal(New Date(2024, 5, 20), CDate(dt.Rows(0)("acmMarkDate")))
        Assert.Equal(5, CInt(dt.Rows(0)("acmMonth")))

        ' The Old key names the row, so the update may move it to a new number.
        Assert.Equal("Y", DAL.ActMain.UpdateData(113, 3002, parAcmMonth:=6, parAcmMemo:="改為會議費", parOldAcmYear:=113, parOldAcmNo:=3001))
        ' The key read finds nothing under 3001, which shows the row moved rather than was copied.
        Assert.Equal(0, DAL.ActMain.GetPrimaryKeyDataDT(113, 3001).Rows.Count)
        Dim moved As DataTable = DAL.ActMain.GetSelectData(113, 3002)
        Assert.Equal("改為會議費", moved.Rows(0)("acmMemo"))
        Assert.Equal(6, CInt(moved.Rows(0)("acmMonth")))

        Assert.Equal("Y", DAL.ActMain.DeleteData(113, 3002, parAcmModifyUser:="王小明"))
        Assert.Equal(0, DAL.ActMain.GetSelectData(113, 3002).Rows.Count)
    End Sub

    <Fact>
    Public Sub AKeyThatDoesNotExistGivesAnEmptyTable()
        ' No row exists for case 999999, yet the table still carries its two key columns.
        Dim dt As DataTable = DAL.ActMain.GetPrimaryKeyDataDT(113, 999999)
        Assert.Equal(0, dt.Rows.Count)
        Assert.Equal({"acmYear", "acmNo"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
    End Sub

    <Fact>
    Public Sub TheSameKeyTwiceIsRefused()
        DAL.ActMain.InsertData(113, 3010)
        Dim ex = Assert.Throws(Of SqlException)(Sub() DAL.ActMain.InsertData(113, 3010))
        ' 2627 is SQL Server's error number for a duplicate primary or unique key, so the second
        ' insert fails on the table's key.
        Assert.Equal(2627, ex.Number)
    End Sub

    <Fact>
    Public Sub DefaultMemoComesFromTheNearestLevelThatHasOne()
        ' Case 3020 has only actMain; case 3021 adds actMain1; case 3022 adds actMain2 as well.
        For Each no In {3020, 3021, 3022}
            ' All three cases get the same main-level texts, so any difference below comes from
            ' the lower levels.
            DAL.ActMain.InsertData(113, no, parAcmMemo:="總案摘要", parAcmSubMemo:="總案子摘要", parAcmPayName:="總案受款人")
        Next
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMemo, acmSubMemo, acmPayName) VALUES (113, 3021, 1, N'分案摘要', NULL, N'分案受款人')")
        ' Sub-case 1 of 3022 has a memo but no sub memo or payee.
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMemo, acmSubMemo, acmPayName) VALUES (113, 3022, 1, N'分案摘要', NULL, NULL)")
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMemo, acmSubMemo, acmPayName) VALUES (113, 3022, 1, 1, N'追加摘要', NULL, NULL)")

        ' Sub-case 0 reads the main case alone.
        Dim onlyMain As DataRow = ActApplyData.GetAddDefAcmMemo(113, 3020, 0).Rows(0)
        Assert.Equal({"總案摘要", "總案子摘要", "總案受款人"}, {onlyMain("acmMemo"), onlyMain("acmSubMemo"), onlyMain("acmPayName")})
        Dim withSub As DataRow = ActApplyData.GetAddDefAcmMemo(113, 3021, 1).Rows(0)
        ' Memo and payee come from the sub-case; its sub memo is NULL, so the main case's sub memo
        ' fills it.
        Assert.Equal({"分案摘要", "總案子摘要", "分案受款人"}, {withSub("acmMemo"), withSub("acmSubMemo"), withSub("acmPayName")})
        Dim withAdd As DataRow = ActApplyData.GetAddDefAcmMemo(113, 3022, 1).Rows(0)
        ' The addition's memo wins; every lower payee and sub memo is NULL, so both come from the
        ' main case.
        Assert.Equal({"追加摘要", "總案子摘要", "總案受款人"}, {withAdd("acmMemo"), withAdd("acmSubMemo"), withAdd("acmPayName")})
    End Sub

    <Fact>
    Public Sub VisaLinesInsertReadUpdateDelete()
        DAL.ActMain.InsertData(113, 3040, parAcmMemo:="辦公用品")
        Assert.Equal("Y", DAL.ActVisa.InsertData(113, 3040, 1, parAcvBgtYear:=113, parAcvBgtMonth:=4, parAcvPlanCode:="P01", parAcvOutlayCode:="O21",
                                                  parAcvMoney:=800.25, parAcvMemo:="文具", parAcvDesc:="紙張", parAcvPrePayMoney:=100))
        Assert.Equal("Y", DAL.ActVisa.InsertData(113, 3040, 2, parAcvPlanCode:="P02", parAcvMoney:=200))
        ' The next line number is the highest line, 2, plus one.
        Assert.Equal("3", DAL.ActVisa.GetMaxPKCode(113, 3040))

        Dim line As DataRow = DAL.ActVisa.GetSelectData(113, 3040, 1).Rows(0)
        Assert.Equal({"P01", "O21", "文具", "紙張"}, {line("acvPlanCode"), line("acvOutlayCode"), line("acvMemo"), line("acvDesc")})
        Assert.Equal(800.25D, CDec(line("acvMoney")))
        Assert.Equal(100D, CDec(line("acvPrePayMoney")))
        Assert.Equal(4, CInt(line("acvBgtMonth")))
        ' Amounts, numbers and codes left out are written as NULL, not as 0 or "".
        Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value}, {line("acvPassMoney"), line("acmNoPrv"), line("acvBgtKind")})

        ' Without Old key values the row is updated in place; with them it moves to the new key.
        Assert.Equal("Y", DAL.ActVisa.UpdateData(113, 3040, 1, parAcvPlanCode:="P01", parAcvMoney:=750, parAcvMemo:="文具改列"))
        Assert.Equal("Y", DAL.ActVisa.UpdateData(113, 3040, 5, parAcvPlanCode:="P02", parAcvMoney:=250, parOldAcvNo:=2))
        Dim lines As DataTable = DAL.ActVisa.GetSelectData(113, 3040, parOrderTxt:="acvNo")
        Assert.Equal({1, 5}, lines.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acvNo"))).ToArray())
        Assert.Equal({750D, 250D}, lines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("acvMoney"))).ToArray())
        Assert.Equal("文具改列", lines.Rows(0)("acvMemo"))
        ' acvDesc was not passed in the update and is now NULL, so an update writes every column,
        ' not only those given.
        Assert.Equal(DBNull.Value, lines.Rows(0)("acvDesc"))

        Assert.Equal("Y", DAL.ActVisa.DeleteData(113, 3040, 5))
        Assert.Equal({1}, DAL.ActVisa.GetPrimaryKeyDataDT(113, 3040).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acvNo"))).ToArray())
        DAL.ActVisa.DeleteData(113, 3040, 1)
        ' With no lines left the next number starts again at 1.
        Assert.Equal("1", DAL.ActVisa.GetMaxPKCode(113, 3040))
    End Sub

    <Fact>
    Public Sub ReadsInsideTheCallersTransactionLeaveItOpen()
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("Y", DAL.ActMain.InsertData(113, 3070, parAcmMemo:="交通費", parSqlCn:=cn, parSqlTrans:=trans))
            Assert.Equal("Y", DAL.ActVisa.InsertData(113, 3070, 1, parAcvMoney:=300, parSqlCn:=cn, parSqlTrans:=trans))

            ' Each read runs on the caller's connection and leaves it open for the commit.
            Assert.Equal("交通費", DAL.ActMain.GetSelectData(113, 3070, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("acmMemo"))
            Assert.Equal(1, DAL.ActMain.GetSelectDataForDDL(113, 3070, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActMain.GetPrimaryKeyDataDT(113, 3070, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            ' Given the transaction alone, the read takes its connection and leaves it open too.
            Assert.Equal(1, DAL.ActMain.GetSelectDT(113, 3070, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(300D, CDec(DAL.ActVisa.GetSelectData(113, 3070, 1, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("acvMoney")))
            Assert.Equal(1, DAL.ActVisa.GetSelectDataForDDL(113, 3070, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, DAL.ActVisa.GetPrimaryKeyDataDT(113, 3070, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        ' After the commit the visa line is visible on a new connection.
        Assert.Equal(1, DAL.ActVisa.GetPrimaryKeyDataDT(113, 3070).Rows.Count)
    End Sub

    <Fact>
    Public Sub ApplySummarySumsEachSubCaseWithTheSubCasesGroupedUnderIt()
        ' Case 3050 is split into sub-cases 1 and 2 through actVisa1; sub-case 3 is grouped under 1.
        DAL.ActMain.InsertData(113, 3050, parAcmKidNum:="A1", parAcmWordNum:="11303050", parAcmMarkDate:="2024/03/01", parAcmMoney:=1000)
        For Each acvNo In {1, 2, 3}
            DAL.ActVisa.InsertData(113, 3050, acvNo, parAcvMoney:=100)
        Next
        ' Sub-cases 1 and 3 share the mark date 2024-04-02; their money is 300 and 50.
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMarkDate, acmMoney) VALUES (113, 3050, 1, '2024-04-02', 300), (113, 3050, 2, '2024-04-09', 200), (113, 3050, 3, '2024-04-02', 50)")
        ' Visa line n goes to sub-case n, so no line stays on the case itself.
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1) VALUES (113, 3050, 1, 1, 1), (113, 3050, 2, 2, 1), (113, 3050, 3, 3, 1)")
        ' The group row puts sub-case 3 into sub-case 1's summary.
        Db.Exec("INSERT INTO actMain1Group (acmYear, acmNo, acmNo1, acmTopNo1) VALUES (113, 3050, 3, 1)")

        ' The fourth argument is the kind; the tests below show Nothing returns rows that other
        ' kinds narrow.
        Dim first As DataTable = ActApplyData.GetSelectDT(113, 3050, 1, Nothing)
        Assert.Equal(1, first.Rows.Count)
        Assert.Equal({113, 3050, 1}, {CInt(first.Rows(0)("acmYear")), CInt(first.Rows(0)("acmNo")), CInt(first.Rows(0)("acmNo1"))})
        ' Sub-case 1 sums its own 300 with grouped sub-case 3's 50: 350.
        Assert.Equal(350D, CDec(first.Rows(0)("acmMoney")))
        Assert.Equal(New Date(2024, 4, 2), CDate(first.Rows(0)("acmMarkDate")))
        ' The word number comes from the case's actMain row.
        Assert.Equal("11303050", first.Rows(0)("acmWordNum"))
        Dim second As DataRow = ActApplyData.GetSelectDT(113, 3050, 2, Nothing).Rows(0)
        ' Sub-case 2 stands alone: its 200 and its own date.
        Assert.Equal(200D, CDec(second("acmMoney")))
        Assert.Equal(New Date(2024, 4, 9), CDate(second("acmMarkDate")))
        ' Every visa line went to a sub-case, so nothing is left on the case itself.
        Assert.Equal(0, ActApplyData.GetSelectDT(113, 3050, 0, Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub ApplySummaryOfACaseWithoutSubCasesFiltersOnTheKindWhenOneIsGiven()
        DAL.ActMain.InsertData(113, 3060, parAcmKidNum:="A1", parAcmWordNum:="11303060", parAcmMarkDate:="2024/06/03", parAcmMoney:=1200)
        DAL.ActVisa.InsertData(113, 3060, 1, parAcvMoney:=1200)

        ' Sub-case 0 of a case without sub-cases summarizes the case itself, with the case's money
        ' and date.
        Dim all As DataRow = ActApplyData.GetSelectDT(113, 3060, 0, Nothing).Rows(0)
        Assert.Equal(0, CInt(all("acmNo1")))
        Assert.Equal(1200D, CDec(all("acmMoney")))
        Assert.Equal(New Date(2024, 6, 3), CDate(all("acmMarkDate")))
        ' The kind is compared with the case's acmKidNum, A1 here.
        Assert.Equal(1, ActApplyData.GetSelectDT(113, 3060, 0, "A1").Rows.Count)
        Assert.Equal(0, ActApplyData.GetSelectDT(113, 3060, 0, "B9").Rows.Count)
        ' Passing Nothing above returned the row; passing an empty text returns none.
        Assert.Equal(0, ActApplyData.GetSelectDT(113, 3060, 0, "").Rows.Count)
    End Sub
End Class
