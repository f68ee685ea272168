Imports Grp = DB.VelvaVio.DAT.DAL.ActMain1Group
Imports MyAutoUpdateDBData

''' <summary>Part 035 (grouping of a case's lines): cases 35001 to 35999 of year 113.</summary>
<Collection("Database")>
Public Class ActMain1GroupTests
    ''' <summary>A case with the given lines in actMain1 (memo "L" + line, money 100 x line).</summary>
    Private Shared Sub CaseWithLines(ByVal acmNo As Integer, ByVal ParamArray lines As Integer())
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmSourWordNum) VALUES (113, @p0, 'W' + CONVERT(varchar, @p0), 'S' + CONVERT(varchar, @p0))", acmNo)
        For Each no1 As Integer In lines
            Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMemo, acmMoney) VALUES (113, @p0, @p1, @p2, @p3)", acmNo, no1, "L" & no1, 100 * no1)
        Next
    End Sub

    Private Shared Function GroupRows(ByVal acmNo As Integer) As Integer
        Return CInt(Db.Value("SELECT COUNT(*) FROM actMain1Group WHERE acmYear = 113 AND acmNo = @p0", acmNo))
    End Function

    <Fact>
    Public Sub InsertReadUpdateDeleteAGroupRow()
        CaseWithLines(35001, 1, 2, 3)
        Assert.Equal("Y", Grp.InsertData(113, 35001, 2, 1, 0, "U35", "2024/05/01 10:00"))
        Dim row As DataRow = Grp.GetSelectDT(113, 35001, 2).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"L2", "1"}, {CStr(row("acmMemo")), CStr(row("acmTopNo1"))})
        ' A source line of 0 is stored as NULL.
        Assert.True(IsDBNull(row("acmSourNo1")))
        Assert.Equal("U35", Db.Value("SELECT acmModifyUser FROM actMain1Group WHERE acmYear = 113 AND acmNo = 35001 AND acmNo1 = 2"))

        ' The same key twice is refused by the table's key; the first row stays.
        Assert.Throws(Of SqlException)(Function() Grp.InsertData(113, 35001, 2, 3))
        Assert.Equal(1, GroupRows(35001))

        ' The old line number moves the group row from line 2 to line 3.
        Assert.Equal("Y", Grp.UpdateData(113, 35001, 3, 1, 2, "U35b", "2024/05/02 11:00", parOldAcmNo1:=2))
        Assert.True(IsDBNull(Grp.GetSelectDT(113, 35001, 2).Rows(0)("acmTopNo1")))
        row = Grp.GetSelectDT(113, 35001, 3).Rows(0)
        Assert.Equal({"1", "2"}, {CStr(row("acmTopNo1")), CStr(row("acmSourNo1"))})
        Assert.Equal(#2024-05-02 11:00#, CDate(Db.Value("SELECT acmModifyDTime FROM actMain1Group WHERE acmYear = 113 AND acmNo = 35001 AND acmNo1 = 3")))

        ' Inside the caller's transaction the write is left for the caller to commit or roll back.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("Y", Grp.DeleteData(113, 35001, 3, "U35c", "2024/05/03", parSqlCn:=cn, parSqlTrans:=trans))
            trans.Rollback()
        End Using
        Assert.Equal(1, GroupRows(35001))

        Assert.Equal("Y", Grp.DeleteData(113, 35001, 3, "U35c", "2024/05/03"))
        Assert.Equal(0, GroupRows(35001))
    End Sub

    <Fact>
    Public Sub LinesComeWithTheirGroupWordNumberAndPaymentCount()
        CaseWithLines(35002, 1, 2, 3)
        Grp.InsertData(113, 35002, 2, 1)
        Grp.InsertData(113, 35002, 3, 1, 2)
        ' Two payments on line 1; one more on line 3 filed under case 35009 but moved from 35002.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv) VALUES " &
                "(113, 35002, 113, 1, 1, 1, 0, 0, 0, 0, NULL), (113, 35002, 113, 2, 1, 1, 0, 0, 0, 0, NULL), (113, 35009, 113, 3, 1, 3, 0, 0, 0, 0, 35002)")

        Dim rows As DataRow() = Grp.GetSelectDT(113, 35002, , , , "M1.acmNo1").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal("actMain1Group", Grp.GetSelectDT(113, 35002).TableName)
        Assert.Equal({"1", "2", "3"}, rows.Select(Function(r) CStr(r("acmNo1"))))
        Assert.Equal(300D, CDec(rows(2)("acmMoney")))
        Assert.True(IsDBNull(rows(0)("acmTopNo1")))
        Assert.Equal({"1", "1"}, {CStr(rows(1)("acmTopNo1")), CStr(rows(2)("acmTopNo1"))})
        ' Without a top word number the source word number is shown.
        Assert.Equal("S35002", rows(0)("acmWordNum"))
        Assert.Equal({2, 0, 1}, rows.Select(Function(r) CInt(r("PVCnt"))))

        ' Key reads: a where text narrows them; without an order text they sort on the first column.
        Dim keys As DataTable = Grp.GetPrimaryKeyDataDT(113, 35002, , , " And G.acmTopNo1 = 1 ", "M1.acmNo1 Desc")
        Assert.Equal({"acmYear", "acmNo", "acmNo1"}, keys.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"3", "2"}, keys.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("acmNo1"))))
        Assert.Equal(3, Grp.GetSelectDataForDDL(113, 35002).Rows.Count)

        Dim empty As DataTable = Grp.GetEmptyDT()
        Assert.True(empty.Rows.Count = 0 AndAlso empty.Columns.Count = 9 AndAlso empty.TableName = "actMain1Group")
        Assert.Equal({"acmYear", "acmNo", "acmNo1"}, Grp.GetPrimaryKeyEmptyDT().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Grp.DeleteData(113, 35002, 2)
        Grp.DeleteData(113, 35002, 3)
    End Sub

    <Fact>
    Public Sub ReadsTakeTheCallersParametersAndKeepItsTransaction()
        CaseWithLines(35005, 1, 2, 3)
        Grp.InsertData(113, 35005, 2, 1)
        ' The caller's parameters serve its where text.
        Dim params As New MyDBTools.DBBaseTool.ParameterCollection
        params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parTop", 1, SqlDbType.SmallInt))
        Assert.Equal("2", CStr(Grp.GetPrimaryKeyDataDT(113, 35005, , , " And G.acmTopNo1 = @parTop ", , params).Rows(0)("acmNo1")))
        params = New MyDBTools.DBBaseTool.ParameterCollection
        params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parTop", 1, SqlDbType.SmallInt))
        Assert.Equal(1, Grp.GetSelectDataForDDL(113, 35005, , , " And G.acmTopNo1 = @parTop ", , params).Rows.Count)

        ' Reads inside the caller's transaction see its row and leave the transaction to commit.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Grp.InsertData(113, 35005, 3, 2, parSqlCn:=cn, parSqlTrans:=trans)
            Assert.Equal(2, CInt(Grp.GetSelectDT(113, 35005, 3, parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("acmTopNo1")))
            Assert.Equal(2, Grp.GetPrimaryKeyDataDT(113, 35005, , , " And G.acmTopNo1 > 0 ", parSqlCn:=cn, parSqlTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        Assert.Equal(2, GroupRows(35005))
        Grp.DeleteData(113, 35005, 2)
        Grp.DeleteData(113, 35005, 3)
    End Sub

    <Fact>
    Public Sub NextKeyIsTheHighestLineOrCaseOrYearPlusOne()
        CaseWithLines(35003, 1, 4)
        ' With year and case given: the next line of the case; a case without lines starts at 1.
        Assert.Equal("5", Grp.GetMaxPKCode(113, 35003))
        Assert.Equal("1", Grp.GetMaxPKCode(113, 35998))
        ' With only the year: the next case number of the year; with nothing: the next year.
        Assert.Equal(CStr(CInt(Db.Value("SELECT MAX(acmNo) FROM actMain1 WHERE acmYear = 113")) + 1), Grp.GetMaxPKCode(113))
        Assert.Equal(CStr(CInt(Db.Value("SELECT MAX(acmYear) FROM actMain1")) + 1), Grp.GetMaxPKCode())
    End Sub

    <Fact>
    Public Sub BulkSavesATableAndADataSet()
        CaseWithLines(35004, 1, 2, 3)
        Dim dt As DataTable = Grp.GetEmptyDTByStringType()
        dt.Rows.Add("113", Nothing, "35004", Nothing, "1", Nothing, "1", "", "B35", "2024/06/01")
        dt.Rows.Add("113", Nothing, "35004", Nothing, "2", Nothing, "1", "1", "B35", "")
        Grp.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Insert)
        Dim rows As DataRow() = Grp.GetSelectDT(113, 35004, , , , "M1.acmNo1").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"1", "1", ""}, rows.Select(Function(r) CStr(If(IsDBNull(r("acmTopNo1")), "", r("acmTopNo1")))))
        Assert.True(IsDBNull(rows(0)("acmSourNo1")))
        Assert.Equal("1", CStr(rows(1)("acmSourNo1")))

        ' Through a DataSet: OldacmNo1 carries the line before the edit, so line 2's row moves to 3.
        dt.Rows.Clear()
        dt.Rows.Add("113", Nothing, "35004", Nothing, "3", "2", "2", "1", "B35b", "2024/06/02")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Grp.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Update)
        rows = Grp.GetSelectDT(113, 35004, , , , "M1.acmNo1").Rows.Cast(Of DataRow).ToArray()
        Assert.True(IsDBNull(rows(1)("acmTopNo1")))
        Assert.Equal({"2", "1"}, {CStr(rows(2)("acmTopNo1")), CStr(rows(2)("acmSourNo1"))})
        Assert.Equal("B35b", Db.Value("SELECT acmModifyUser FROM actMain1Group WHERE acmYear = 113 AND acmNo = 35004 AND acmNo1 = 3"))

        dt.Rows.Clear()
        dt.Rows.Add("113", Nothing, "35004", Nothing, "1")
        dt.Rows.Add("113", Nothing, "35004", Nothing, "3")
        Grp.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Del)
        Assert.Equal(0, GroupRows(35004))
    End Sub
End Class
