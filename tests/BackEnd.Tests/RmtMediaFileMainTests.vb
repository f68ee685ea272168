Imports DB.Remit.DAT
Imports Main = DB.Remit.DAT.DAL.RmtMediaFileMain
Imports Dtl = DB.Remit.DAT.DAL.RmtMediaFileDtl
Imports Kind = DB.Remit.DAT.DAL.RmtCodeRemitKindName
Imports ColName = DB.Remit.DAT.DAL.RmtCodeRMFColName

''' <summary>Part 023 (bank remittance-file layouts): layouts rmfNo, kinds rmkCode and field codes mdfColNo 23001 to 23999.</summary>
<Collection("Database")>
Public Class RmtMediaFileMainTests
    ''' <summary>
    ''' Inserts layout 23001 with every header column set, reads it back, moves it to key 23002
    ''' through the old key, then deletes it. Both the "Y" result of each call and the rows read
    ''' afterwards are checked, so a call that reports success without writing fails here.
    ''' </summary>
    <Fact>
    Public Sub InsertReadEditDeleteALayoutHeader()
        ' Positional arguments fill the header columns in order, ending with stop flag, stop date
        ' (Nothing), create user and create time; the order number, mfn number and report header
        ' flag follow as named optionals.
        Assert.Equal("Y", Main.InsertData(23001, "700", "中華郵政", "0001", "12345678901234", "03795904", "ROC", 120, "Y", "5",
                                          "txt", "備註", "郵局格式", "N", Nothing, "u023", "2025-01-02 08:30:00", parRmfOrderNo:=3, parMfnNo:=2, parTmtRptHeaderFlag:="Y"))

        ' Single throws if the key read returns no row or more than one, so the read must give
        ' back exactly the inserted row.
        Dim row As DataRow = Main.GetSelectDT(23001).Rows.Cast(Of DataRow).Single()
        ' Assert.Equal compares the two Object arrays element by element with Equals, so each text
        ' column must come back as a String equal to what was written.
        Assert.Equal({"700", "中華郵政", "0001", "12345678901234", "03795904", "ROC", "Y", "5", "txt", "郵局格式", "u023", "Y"},
                     {row("rmfBankCode"), row("rmfBankName"), row("rmfBranchCode"), row("rmfBankAccount"), row("rmfOrgTaxID"), row("rmfYearFormat"),
                      row("rmfBytesFlag"), row("rmkCode"), row("rmfFileExtension"), row("rmfDesc"), row("rmfCreateUser"), row("tmtRptHeaderFlag")})
        ' CInt turns the numeric column values into Integer, so the comparison with 120, 3 and 2
        ' does not depend on the column's .NET numeric type.
        Assert.Equal({120, 3, 2}, {CInt(row("rmfRecordLength")), CInt(row("rmfOrderNo")), CInt(row("mfnNo"))})
        ' The create time was passed as text; CDate reads the stored value as a DateTime, showing
        ' that the text was kept as that exact moment.
        Assert.Equal(New DateTime(2025, 1, 2, 8, 30, 0), CDate(row("rmfCreateDTime")))
        ' Numbers left at 0 are stored as NULL.
        Assert.True(IsDBNull(row("rmfSourNo")) AndAlso IsDBNull(row("rmfStopDate")))
        ' With a key, GetPrimaryKeyDataDT returns the matching rows, and their rmfNo values are
        ' exactly {23001}.
        Assert.Equal({23001}, Main.GetPrimaryKeyDataDT(23001).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("rmfNo"))))
        ' GetMaxPKCode answers in text, one above the highest key it finds. With 23001 the only
        ' layout in this range, the answer is "23002".
        Assert.Equal("23002", Main.GetMaxPKCode(23001))
        ' GetEmptyDT gives a table with no rows.
        Assert.Equal(0, Main.GetEmptyDT().Rows.Count)

        ' The old key moves the row to 23002; every column is rewritten from the arguments.
        Assert.Equal("Y", Main.UpdateData(23002, "812", "台新銀行", parRmfRecordLength:=200, parRmfStopFlag:="Y", parRmfStopDate:="2025-06-30",
                                          parRmfModifyUser:="u023b", parOldRmfNo:=23001))
        ' The old key reads empty, so the update changed the key of the existing row instead of
        ' adding a second row.
        Assert.Equal(0, Main.GetSelectDT(23001).Rows.Count)
        row = Main.GetSelectDT(23002).Rows(0)
        Assert.Equal({"812", "台新銀行", "Y", "u023b"}, {row("rmfBankCode"), row("rmfBankName"), row("rmfStopFlag"), row("rmfModifyUser")})
        Assert.Equal(200, CInt(row("rmfRecordLength")))
        Assert.Equal(New DateTime(2025, 6, 30), CDate(row("rmfStopDate")))
        ' Description and order number were not passed to UpdateData. The order number goes from 3
        ' to the default 0, which is stored as NULL, and the description is cleared too.
        Assert.True(IsDBNull(row("rmfDesc")) AndAlso IsDBNull(row("rmfOrderNo")))

        ' DeleteData takes the key, a user and a time; afterwards the key read returns no rows.
        Assert.Equal("Y", Main.DeleteData(23002, "u023c", "2025-07-01 09:00:00"))
        Assert.Equal(0, Main.GetSelectDT(23002).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertReadEditDeleteLayoutFields()
        ' Field rows are keyed by layout and field number, and no header row for layout 23003 is
        ' inserted first. Positions are 1-based: field 1 covers columns 1 to 14, so field 2 starts
        ' at 15 and, with length 13, ends at 27.
        Assert.Equal("Y", Dtl.InsertData(23003, 1, "帳號", "acpAccount", 1, 14, 0, "L", "0", Nothing, 0, Nothing, 2, "1", "Y"))
        Assert.Equal("Y", Dtl.InsertData(23003, 2, "金額", "acpMoney", 15, 13, 2, "R", "0", "0", 0, "含角分", 1, "1", "N"))

        ' Single requires the two-part key to pick out field 2 alone.
        Dim row As DataRow = Dtl.GetSelectDT(23003, 2).Rows.Cast(Of DataRow).Single()
        ' The returned table carries the database table's name.
        Assert.Equal("rmtMediaFileDtl", Dtl.GetSelectDT(23003, 2).TableName)
        Assert.Equal({"金額", "acpMoney", "R", "0", "0", "含角分", "1", "N"},
                     {row("rmdFieldName"), row("rmdDBFieldName"), row("rmdAlignment"), row("rmdFillContent"), row("rmdDefValue"), row("rmdMemo"), row("rmdRowPosition"), row("rmdMainTableFlag")})
        ' Field 2 has order number 1 and field 1 has order number 2, so the order number is kept
        ' as written rather than taken from the field number or the start position.
        Assert.Equal({15, 13, 2, 1}, {CInt(row("rmdStartPosition")), CInt(row("rmdFieldLength")), CInt(row("rmdDecimalDigits")), CInt(row("rmdOrderNo"))})
        ' Zero decimal digits are stored as NULL.
        Assert.True(IsDBNull(Dtl.GetSelectDT(23003, 1).Rows(0)("rmdDecimalDigits")))
        ' parOrderTxt names the sort column; sorting on rmdNo gives field 1, then field 2.
        Assert.Equal({1, 2}, Dtl.GetPrimaryKeyDataDT(23003, parOrderTxt:="rmdNo").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("rmdNo"))))
        ' Within a layout the next field number is one above the highest, so 2 gives "3".
        Assert.Equal("3", Dtl.GetMaxPKCode(23003))

        ' Field 1 becomes field 5 through the old key; field 2 is edited in place.
        Assert.Equal("Y", Dtl.UpdateData(23003, 5, "受款帳號", "acpAccount", 1, 16, parRmdAlignment:="L", parRmdOrderNo:=3, parOldRmfNo:=23003, parOldRmdNo:=1))
        ' Without old-key arguments, the update finds the row by its own key (23003, 2) and edits
        ' it in place. Its 0 decimal digits are stored as NULL, and its memo, which is not passed,
        ' is cleared.
        Assert.Equal("Y", Dtl.UpdateData(23003, 2, "金額", "acpMoney", 17, 11, 0, "R", "0"))
        ' Field 1 is gone, so the first update moved the row to field 5 rather than copying it.
        Assert.Equal(0, Dtl.GetSelectDT(23003, 1).Rows.Count)
        row = Dtl.GetSelectDT(23003, 5).Rows(0)
        Assert.Equal({"受款帳號", "L"}, {row("rmdFieldName"), row("rmdAlignment")})
        ' Length 16 and order number 3 come from the named arguments of the first update.
        Assert.Equal({16, 3}, {CInt(row("rmdFieldLength")), CInt(row("rmdOrderNo"))})
        row = Dtl.GetSelectDT(23003, 2).Rows(0)
        ' Start 17 and length 11 replace 15 and 13.
        Assert.Equal({17, 11}, {CInt(row("rmdStartPosition")), CInt(row("rmdFieldLength"))})
        Assert.True(IsDBNull(row("rmdMemo")))

        ' Both remaining fields are deleted by their two-part keys, and the read by layout alone
        ' then finds none.
        Assert.Equal("Y", Dtl.DeleteData(23003, 5))
        Assert.Equal("Y", Dtl.DeleteData(23003, 2))
        Assert.Equal(0, Dtl.GetSelectDT(23003).Rows.Count)
    End Sub

    <Fact>
    Public Sub BatchSavesLayoutFieldsFromATableAndADataSet()
        ' The rows below fill this table positionally with text: layout number, old layout number,
        ' field number, old field number, field name, database field name, start, length and
        ' decimal digits. The remaining columns are left null.
        Dim dt As DataTable = Dtl.GetEmptyDTByStringType()
        dt.Rows.Add("23008", Nothing, "1", Nothing, "帳號", "acpAccount", "1", "14")
        dt.Rows.Add("23008", Nothing, "2", Nothing, "金額", "acpMoney", "15", "13", "2")
        ' With the Insert type, each row becomes a new field; the old-key columns stay null
        ' because there is no earlier key.
        Dtl.AutoUpdateDataToDBSrv(dt, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert)
        ' Read back in field-number order, the lengths match the text values "14" and "13" as
        ' numbers.
        Dim rows As DataRow() = Dtl.GetSelectDT(23008, parOrderTxt:="rmdNo").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"帳號", "金額"}, rows.Select(Function(r) CStr(r("rmdFieldName"))))
        Assert.Equal({14, 13}, rows.Select(Function(r) CInt(r("rmdFieldLength"))))

        ' Through a DataSet: the Old columns hold the key before the edit, so field 2 becomes field 7.
        dt.Rows.Clear()
        ' The row gives new key (23008, 7), old key (23008, 2), and length 12 in place of 13.
        dt.Rows.Add("23008", "23008", "7", "2", "金額", "acpMoney", "15", "12", "2")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        ' The DataSet overload works on the table it holds, under the same Update rule as a table
        ' passed directly.
        Dtl.AutoUpdateDataToDBSrv(ds, MyAutoUpdateDBData.EnumClass.SqlDMLType.Update)
        ' Field 2 no longer exists and field 7 has the new length, so the row was moved, not
        ' duplicated.
        Assert.Equal(0, Dtl.GetSelectDT(23008, 2).Rows.Count)
        Assert.Equal(12, CInt(Dtl.GetSelectDT(23008, 7).Rows(0)("rmdFieldLength")))

        dt.Rows.Clear()
        ' ds still holds dt, so refilling dt after Clear changes what the next call reads. A
        ' delete needs only layout and field numbers, and 7 is the moved field's new number.
        dt.Rows.Add("23008", Nothing, "1")
        dt.Rows.Add("23008", Nothing, "7")
        Dtl.AutoUpdateDataToDBSrv(ds, MyAutoUpdateDBData.EnumClass.SqlDMLType.Del)
        Assert.Equal(0, Dtl.GetSelectDT(23008).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertReadEditDeleteARemitKind()
        ' The arguments in order are kind name, memo (kept in the column rmfMemo), description,
        ' stop flag, stop date (Nothing), create user and create time.
        Assert.Equal("Y", Kind.InsertData(23001, "薪資轉帳", "月薪", "每月發薪", "N", Nothing, "u023", "2025-02-03 10:00:00"))
        Dim row As DataRow = Kind.GetSelectDT(23001).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"薪資轉帳", "月薪", "每月發薪", "N", "u023"}, {row("rmkName"), row("rmfMemo"), row("rmkDesc"), row("rmkStopFlag"), row("rmkCreateUser")})
        Assert.Equal(New DateTime(2025, 2, 3, 10, 0, 0), CDate(row("rmkCreateDTime")))
        ' As with layouts, the next kind code is one above the highest: "23002".
        Assert.Equal("23002", Kind.GetMaxPKCode(23001))
        ' parWhereTxt is appended to the query's own condition, hence its leading " And". The
        ' range keeps other parts' kinds out of the list.
        Assert.Equal({23001}, Kind.GetSelectDataForDDL(parWhereTxt:=" And rmkCode Between 23001 And 23999").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("rmkCode"))))

        ' parOldRmkCode names the row. The new code 23002 replaces it, together with the stop
        ' flag, stop date and modify user.
        Assert.Equal("Y", Kind.UpdateData(23002, "廠商付款", parRmkStopFlag:="Y", parRmkStopDate:="2025-12-31", parRmkModifyUser:="u023b", parOldRmkCode:=23001))
        Assert.Equal(0, Kind.GetSelectDT(23001).Rows.Count)
        row = Kind.GetSelectDT(23002).Rows(0)
        Assert.Equal({"廠商付款", "Y", "u023b"}, {row("rmkName"), row("rmkStopFlag"), row("rmkModifyUser")})
        Assert.Equal(New DateTime(2025, 12, 31), CDate(row("rmkStopDate")))
        ' The memo was not passed to the update, so it is cleared like the other omitted columns.
        Assert.True(IsDBNull(row("rmfMemo")))

        Assert.Equal("Y", Kind.DeleteData(23002, "u023c", "2026-01-01"))
        Assert.Equal(0, Kind.GetSelectDT(23002).Rows.Count)
    End Sub

    <Fact>
    Public Sub InsertReadEditDeleteAFieldNameCode()
        ' Field name codes are keyed by text, unlike the integer keys of layouts and kinds. The
        ' arguments after the code are name, database field name, stop flag, stop date (Nothing),
        ' memo and description.
        Assert.Equal("Y", ColName.InsertData("23001", "受款人帳號", "acpAccount", "N", Nothing, "備註", "說明"))
        Dim row As DataRow = ColName.GetSelectDT("23001").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"受款人帳號", "acpAccount", "N", "備註", "說明"}, {row("mdfColName"), row("mdfDBFieldName"), row("mdfStopFlag"), row("mdfMemo"), row("mdfDesc")})
        Assert.Equal({"23001"}, ColName.GetPrimaryKeyDataDT("23001").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("mdfColNo"))))
        ' Even with a text key, the next code is one above the highest: "23001" gives "23002".
        Assert.Equal("23002", ColName.GetMaxPKCode("23001"))

        ' The positional arguments are new code, name, database field name, stop flag and stop
        ' date; the named old code picks the row.
        Assert.Equal("Y", ColName.UpdateData("23002", "受款人戶名", "acpName", "Y", "2025-03-31", parOldMdfColNo:="23001"))
        Assert.Equal(0, ColName.GetSelectDT("23001").Rows.Count)
        row = ColName.GetSelectDT("23002").Rows(0)
        Assert.Equal({"受款人戶名", "acpName", "Y"}, {row("mdfColName"), row("mdfDBFieldName"), row("mdfStopFlag")})
        Assert.Equal(New DateTime(2025, 3, 31), CDate(row("mdfStopDate")))
        Assert.True(IsDBNull(row("mdfMemo")))

        ' Unlike layouts and kinds, this delete takes only the code.
        Assert.Equal("Y", ColName.DeleteData("23002"))
        Assert.Equal(0, ColName.GetSelectDT("23002").Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadsAFullLayoutInStartPositionOrder()
        ' Layout 23004 has record length 80; its rmkCode is given as text.
        Main.InsertData(23004, "700", "中華郵政", parRmfRecordLength:=80, parRmkCode:="1", parRmfFileExtension:="txt")
        ' Category and file name have no writer in the part.
        Db.Exec("UPDATE rmtMediaFileMain SET rmfCateCode = 'A', rmfFileName = 'POST' WHERE rmfNo = 23004")
        ' Fields are inserted out of position order. Field 1 starts at 21 with order number 9,
        ' field 2 starts at 1 and field 3 at 15, and the last two have no order number.
        Dtl.InsertData(23004, 1, "金額", "acpMoney", 21, 10, 0, "R", "0", parRmdOrderNo:=9)
        Dtl.InsertData(23004, 2, "帳號", "acpAccount", 1, 14, 0, "L", " ")
        Dtl.InsertData(23004, 3, "戶名", "acpName", 15, 6, 0, "L", " ")
        ' Field 3 gets a full-width flag and a data type, so the joined read can be checked for
        ' these columns.
        Db.Exec("UPDATE rmtMediaFileDtl SET rmdFullWidthFlag = 'Y', rmdDataType = 'C' WHERE rmfNo = 23004 AND rmdNo = 3")

        ' The joined read returns one row per field, each also carrying the header columns, sorted
        ' by start position. Starts 1, 15 and 21 belong to fields 2, 3 and 1.
        Dim rows As DataRow() = rmtMediaFileFun.GetSelectDT(23004).Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({2, 3, 1}, rows.Select(Function(r) CInt(r("rmdNo"))))
        Assert.Equal({1, 15, 21}, rows.Select(Function(r) CInt(r("rmdStartPosition"))))
        ' A field without an order number takes its field number.
        Assert.Equal({2, 3, 9}, rows.Select(Function(r) CInt(r("rmdOrderNo"))))
        ' Every row repeats the same header values, including the file name set by the direct
        ' UPDATE.
        Assert.True(rows.All(Function(r) CInt(r("rmfNo")) = 23004 AndAlso CStr(r("rmfBankName")) = "中華郵政" AndAlso CInt(r("rmfRecordLength")) = 80 AndAlso CStr(r("rmfFileName")) = "POST"))
        ' rows(1) is field 3, the one at start position 15.
        Assert.Equal({"Y", "C"}, {rows(1)("rmdFullWidthFlag"), rows(1)("rmdDataType")})

        ' A layout without fields, like an unknown number, gives no rows.
        Main.InsertData(23005, "812")
        Assert.Equal(0, rmtMediaFileFun.GetSelectDT(23005).Rows.Count)
        Assert.Equal(0, rmtMediaFileFun.GetSelectDT(23999).Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsTheLayoutsForADropDown()
        ' 23007 is inserted before 23006, yet the list gives 23006 first, so the list is not in
        ' insert order.
        Main.InsertData(23007, "700")
        Main.InsertData(23006, "812")
        ' Only this test's two keys are kept, because the shared database holds other layouts too.
        Dim keys As Integer() = rmtMediaFileFun.GetSelectDTForDDL().Rows.Cast(Of DataRow).Select(Function(r) CInt(r("rmfNo"))).Where(Function(n) n = 23006 OrElse n = 23007).ToArray()
        Assert.Equal({23006, 23007}, keys)
    End Sub

    <Fact>
    Public Sub KeyReadsKeepTheCallersTransactionAndParameters()
        ' The same parameter name @parKey is given as Int for the three numeric keys and as
        ' VarChar for the text key mdfColNo.
        Dim no As New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parKey", 23010, SqlDbType.Int)}
        Dim code As New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parKey", "23010", SqlDbType.VarChar)}
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            ' All inserts and reads below run in one open transaction. A command on a connection
            ' with a pending local transaction must be given that transaction, so every call
            ' passes it.
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Main.InsertData(23010, "700", parSqlCn:=cn, parSqlTrans:=trans)
            Dtl.InsertData(23010, 1, "帳號", "acpAccount", 1, 14, parSqlCn:=cn, parSqlTrans:=trans)
            Kind.InsertData(23010, "薪資轉帳", parSqlCn:=cn, parSqlTrans:=trans)
            ColName.InsertData("23010", "受款人帳號", parSqlCn:=cn, parSqlTrans:=trans)
            ' The reads take the caller's parameters and run in its transaction, which stays open for its commit;
            ' a caller may pass the transaction alone.
            Assert.Equal(1, Main.GetPrimaryKeyDataDT(parWhereTxt:=" And rmfNo = @parKey", parParams:=no, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, Main.GetSelectDataForDDL(parWhereTxt:=" And rmfNo = @parKey", parParams:=no, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, Dtl.GetPrimaryKeyDataDT(parWhereTxt:=" And rmfNo = @parKey", parParams:=no, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            ' Here only the layout number and the transaction are passed, with no connection and
            ' no where text.
            Assert.Equal(1, Dtl.GetPrimaryKeyDataDT(23010, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, Kind.GetPrimaryKeyDataDT(parWhereTxt:=" And rmkCode = @parKey", parParams:=no, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            Assert.Equal(1, ColName.GetPrimaryKeyDataDT(parWhereTxt:=" And mdfColNo = @parKey", parParams:=code, parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        ' After the commit, each table yields exactly one deleted row. This shows each insert was
        ' committed and the reads changed nothing, and it also clears these rows from the shared
        ' database.
        Assert.Equal(1, Db.Exec("DELETE FROM rmtMediaFileDtl WHERE rmfNo = 23010"))
        Assert.Equal(1, Db.Exec("DELETE FROM rmtMediaFileMain WHERE rmfNo = 23010"))
        Assert.Equal(1, Db.Exec("DELETE FROM rmtCodeRemitKindName WHERE rmkCode = 23010"))
        Assert.Equal(1, Db.Exec("DELETE FROM rmtCodeRMFColName WHERE mdfColNo = '23010'"))
    End Sub
End Class
