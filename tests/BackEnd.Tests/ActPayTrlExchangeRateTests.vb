Imports ExRate = DB.ExchangeRate.DAT.DAL.ActPayTrlExchangeRate
Imports MyAutoUpdateDBData

''' <summary>Part 018 (exchange rates of a travel voucher): rows of year 114, voucher numbers 18001 to 18999.</summary>
<Collection("Database")>
Public Class ActPayTrlExchangeRateTests
    <Fact>
    Public Sub InsertReadEditDeleteAnExchangeRate()
        Assert.Equal("Y", ExRate.InsertData(114, 18001, 1, 1, "USD", "美金", "US Dollar", "$", 31.25, "2"))
        Assert.Equal("Y", ExRate.InsertData(114, 18001, 1, 2, "JPY", "日圓", "Yen", "¥", 0.2125, "1"))

        Dim dt As DataTable = ExRate.GetSelectDT(114, 18001, 1, 1)
        Assert.Equal("actPayTrlExchangeRate", dt.TableName)
        Dim row As DataRow = dt.Rows.Cast(Of DataRow).Single()
        ' The values are compared as an Object array, so each column must read back as a string
        ' equal to the inserted text; the count passed as "2" comes back as "2".
        Assert.Equal({"USD", "美金", "US Dollar", "$", "2"}, {row("crnCode"), row("crnCName"), row("crnEName"), row("crnSign"), row("acdTrlPayCnt")})
        ' CDec turns the stored amount into a Decimal so it can be compared with 31.25D; the
        ' Double argument 31.25 must round-trip exactly.
        Assert.Equal(31.25D, CDec(row("aceMoney")))
        Assert.Equal(0.2125D, CDec(ExRate.GetSelectDT(114, 18001, 1, 2).Rows(0)("aceMoney")))
        ' Only year and voucher are given, so both lines of trip 1 are returned; ordering by aceNo
        ' fixes the expected sequence 1, 2.
        Assert.Equal({1, 2}, ExRate.GetPrimaryKeyDataDT(114, 18001, parOrderTxt:="aceNo").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("aceNo"))))
        ' The list read is expected to return the four key columns and nothing else, in this
        ' order: year, voucher, trip, line.
        Assert.Equal({"acmYear", "acmTrlNo", "acpTrlNo", "aceNo"}, ExRate.GetSelectDataForDDL(114, 18001).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim empty As DataTable = ExRate.GetEmptyDT()
        Assert.True(empty.Rows.Count = 0 AndAlso empty.Columns.Contains("aceMoney"))
        Assert.Equal("3", ExRate.GetMaxPKCode(114, 18001, 1))
        Assert.Equal("1", ExRate.GetMaxPKCode(114, 18001, 2))

        ' The old key moves the row to aceNo 3; an amount of 0 and a blank sign are stored as NULL.
        Assert.Equal("Y", ExRate.UpdateData(114, 18001, 1, 3, "EUR", "歐元", "Euro", "", 0, "4", parOldAceNo:=1))
        ' The renumbering update must remove the row under aceNo 1 rather than leave a copy beside
        ' the new aceNo 3.
        Assert.Equal(0, ExRate.GetSelectDT(114, 18001, 1, 1).Rows.Count)
        row = ExRate.GetSelectDT(114, 18001, 1, 3).Rows(0)
        Assert.Equal({"EUR", "歐元", "Euro", "4"}, {row("crnCode"), row("crnCName"), row("crnEName"), row("acdTrlPayCnt")})
        Assert.True(IsDBNull(row("aceMoney")) AndAlso IsDBNull(row("crnSign")))
        ' Without an old key the row of the given key is edited in place.
        Assert.Equal("Y", ExRate.UpdateData(114, 18001, 1, 2, "JPY", "日圓", "Yen", "¥", 0.25, "1"))
        Assert.Equal(0.25D, CDec(ExRate.GetSelectDT(114, 18001, 1, 2).Rows(0)("aceMoney")))

        Assert.Equal("Y", ExRate.DeleteData(114, 18001, 1, 3))
        Assert.Equal("Y", ExRate.DeleteData(114, 18001, 1, 2))
        ' With both lines deleted, a read by year and voucher alone is empty, so voucher 18001 is
        ' free for the next run.
        Assert.Equal(0, ExRate.GetSelectDT(114, 18001).Rows.Count)
    End Sub

    <Fact>
    Public Sub AKeyReadInsideTheCallersTransactionLeavesItOpen()
        ' The insert and the key read both receive this connection and transaction; the read must
        ' neither commit nor close them, or the Commit below would fail.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("Y", ExRate.InsertData(114, 18003, 1, 1, "USD", "美金", "US Dollar", "$", 31.5, "1", parSqlCn:=cn, parSqlTrans:=trans))
            Assert.Equal(1, ExRate.GetPrimaryKeyDataDT(114, 18003, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        ' This read runs outside the transaction, so it shows that the commit made the inserted
        ' row visible.
        Assert.Equal(1, ExRate.GetSelectDT(114, 18003).Rows.Count)
        Assert.Equal("Y", ExRate.DeleteData(114, 18003, 1, 1))
    End Sub

    <Fact>
    Public Sub BatchSavesATableAndADataSet()
        ' The rows are filled by position: each key column (year, voucher, trip, line) is followed
        ' by its Old column, then the currency data, the amount as text and the count.
        Dim dt As DataTable = ExRate.GetEmptyDTByStringType()
        dt.Rows.Add("114", Nothing, "18002", Nothing, "1", Nothing, "1", Nothing, "USD", "美金", "US Dollar", "$", "31.5", "2")
        dt.Rows.Add("114", Nothing, "18002", Nothing, "1", Nothing, "2", Nothing, "HKD", "港幣", "HK Dollar", "", "4.05", "1")
        ExRate.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Insert)
        ' Ordering by aceNo puts USD first, so the arrays below can be compared in insert order.
        Dim rows As DataRow() = ExRate.GetSelectDT(114, 18002, parOrderTxt:="aceNo").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"USD", "HKD"}, rows.Select(Function(r) CStr(r("crnCode"))))
        Assert.Equal({31.5D, 4.05D}, rows.Select(Function(r) CDec(r("aceMoney"))))
        Assert.True(IsDBNull(rows(1)("crnSign")))

        ' Through a DataSet: the Old columns carry the key before the edit, so line 2 becomes line 5.
        dt.Rows.Clear()
        dt.Rows.Add("114", "114", "18002", "18002", "1", "1", "5", "2", "HKD", "港幣", "HK Dollar", "HK$", "4.1", "3")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        ' dt now belongs to ds, so the delete below sees the rows added to dt without the table
        ' being added again.
        ExRate.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Update)
        Assert.Equal(0, ExRate.GetSelectDT(114, 18002, 1, 2).Rows.Count)
        Dim row As DataRow = ExRate.GetSelectDT(114, 18002, 1, 5).Rows(0)
        Assert.Equal({"HK$", "3"}, {row("crnSign"), row("acdTrlPayCnt")})
        Assert.Equal(4.1D, CDec(row("aceMoney")))

        dt.Rows.Clear()
        ' A delete needs only the four key columns, so the rest of each row is left empty.
        dt.Rows.Add("114", Nothing, "18002", Nothing, "1", Nothing, "1", Nothing)
        dt.Rows.Add("114", Nothing, "18002", Nothing, "1", Nothing, "5", Nothing)
        ExRate.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Del)
        Assert.Equal(0, ExRate.GetSelectDT(114, 18002).Rows.Count)

        ' No table: nothing is written and nothing fails.
        Dim none As DataTable = Nothing
        ' The Nothing table reaches the DataTable overload, which is expected to return without
        ' writing or throwing.
        ExRate.AutoUpdateDataToDBSrv(none, EnumClass.SqlDMLType.Insert)
    End Sub
End Class
