Imports Rank = DB.CodeMainten.DAT.DAL.CodRankLevelName
Imports MyAutoUpdateDBData

''' <summary>Part 029 (rank-level code table): codes 29001 to 29999.</summary>
<Collection("Database")>
Public Class CodRankLevelNameTests
    Private Shared Function Codes(ByVal dt As DataTable) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ralCode"))).ToArray()
    End Function

    <Fact>
    Public Sub InsertReadEditDeleteARankLevel()
        Assert.Equal("Y", Rank.InsertData("29001", "科員", "A1", "委任科員", 5, "2024/01/02", "N", Nothing, 3))
        Dim dt As DataTable = Rank.GetSelectDT("29001")
        Assert.Equal("codRankLevelName", dt.TableName)
        Dim row As DataRow = dt.Rows.Cast(Of DataRow).Single()
        Assert.Equal({"科員", "A1", "委任科員", "N"}, {row("ralName"), row("ralAliasNo"), row("ralAliasName"), row("ralStopFlag")})
        Assert.Equal({5, 3}, {CInt(row("ralLevel")), CInt(row("ralOrderNo"))})
        Assert.Equal(#2024-01-02#, CDate(row("ralCreateDate")))
        Assert.True(IsDBNull(row("ralStopDate")))

        ' A second row with the same code is refused by the key and leaves the first as it was.
        Assert.Throws(Of SqlException)(Function() Rank.InsertData("29001", "技士"))
        Assert.Equal("科員", Rank.GetSelectDT("29001").Rows(0)("ralName"))

        ' The old code moves the row to 29002; a level and order number of 0 are stored as NULL.
        Assert.Equal("Y", Rank.UpdateData("29002", "科長", "A2", "薦任科長", 0, "2024/01/02", "Y", "2024/06/30", 0, "29001"))
        Assert.Equal(0, Rank.GetSelectDT("29001").Rows.Count)
        row = Rank.GetSelectDT("29002").Rows(0)
        Assert.Equal({"科長", "A2", "Y"}, {row("ralName"), row("ralAliasNo"), row("ralStopFlag")})
        Assert.Equal(#2024-06-30#, CDate(row("ralStopDate")))
        Assert.True(IsDBNull(row("ralLevel")) AndAlso IsDBNull(row("ralOrderNo")))
        ' Without an old code the row of the given code is edited in place, every column written.
        Assert.Equal("Y", Rank.UpdateData("29002", "科長二", parRalLevel:=7))
        row = Rank.GetSelectDT("29002").Rows(0)
        Assert.Equal({"科長二", "7"}, {CStr(row("ralName")), CStr(row("ralLevel"))})
        Assert.True(IsDBNull(row("ralAliasNo")) AndAlso IsDBNull(row("ralStopFlag")))

        ' Inside the caller's transaction the insert is left for the caller to commit or roll back.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("Y", Rank.InsertData("29003", "書記", parSqlCn:=cn, parSqlTrans:=trans))
            ' The reads see the uncommitted row through the caller's connection and leave it open.
            Assert.Equal({"29003"}, Codes(Rank.GetSelectDT("29003", parSqlCn:=cn, parSqlTrans:=trans)))
            Assert.Equal({"29003"}, Codes(Rank.GetSelectData("29003", parSqlCn:=cn, parSqlTrans:=trans)))
            Assert.Equal({"29003"}, Codes(Rank.GetPrimaryKeyDataDT("29003", parSqlCn:=cn, parSqlTrans:=trans)))
            trans.Rollback()
        End Using
        Assert.Equal(0, Rank.GetSelectDT("29003").Rows.Count)

        Assert.Equal("Y", Rank.DeleteData("29002"))
        Assert.Equal(0, Rank.GetSelectDT("29002").Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadsFilterSortAndGiveTemplates()
        Rank.InsertData("29011", "乙", parRalLevel:=2, parRalOrderNo:=2)
        Rank.InsertData("29012", "甲", parRalLevel:=7, parRalOrderNo:=1)
        Rank.InsertData("29013", "丙", parRalLevel:=4, parRalOrderNo:=3)
        Const mine As String = " And ralCode Between '29011' And '29013' "

        Assert.Equal({"29012", "29011", "29013"}, Codes(Rank.GetSelectData(, , mine, "ralOrderNo")))
        Assert.Equal({"乙"}, Rank.GetSelectData("29011").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ralName"))))
        ' Without an order text the rows come sorted by the first selected column.
        Dim ddl As DataTable = Rank.GetSelectDataForDDL(, , mine)
        Assert.Equal({"ralCode", "ralName"}, ddl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"29011", "29012", "29013"}, Codes(ddl))
        Assert.Equal({"甲", "丙"}, Rank.GetSelectDT(, " Select ralName, ralLevel ", mine & " And ralLevel > 3 ", "ralLevel Desc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ralName"))))
        Dim keys As DataTable = Rank.GetPrimaryKeyDataDT(, , mine & " And ralLevel < 5 ")
        Assert.Equal(1, keys.Columns.Count)
        Assert.Equal({"29011", "29013"}, Codes(keys))

        Dim empty As DataTable = Rank.GetEmptyDT()
        Assert.True(empty.Rows.Count = 0 AndAlso empty.Columns.Count = 9 AndAlso empty.TableName = "codRankLevelName")
        Assert.Equal({"ralCode"}, Rank.GetPrimaryKeyEmptyDT().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))

        For Each code As String In {"29011", "29012", "29013"}
            Rank.DeleteData(code)
        Next
    End Sub

    <Fact>
    Public Sub NextCodeIsTheMaximumPlusOne()
        Rank.InsertData("29021", "甲")
        Rank.InsertData("29022", "乙")
        Rank.InsertData("2909", "丙")
        ' Only this part writes the table, so the highest code is one of these: codes are compared
        ' as numbers, so the shorter 2909 is not the highest.
        Assert.Equal("29023", Rank.GetMaxPKCode())
        ' With a code given, only that code's row counts; an unknown code gives "1".
        Assert.Equal("29022", Rank.GetMaxPKCode("29021"))
        Assert.Equal("1", Rank.GetMaxPKCode("29999"))
        Rank.DeleteData("29021")
        Rank.DeleteData("29022")
        Rank.DeleteData("2909")
    End Sub

    <Fact>
    Public Sub BulkSavesATableAndADataSet()
        Dim dt As DataTable = Rank.GetEmptyDTByStringType()
        dt.Rows.Add("29031", Nothing, "技正", "B1", "", "6", "2024/03/01", "N", "", "1")
        dt.Rows.Add("29032", Nothing, "技士", "B2", "薦任技士", "5", "", "N", "", "2")
        Rank.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Insert)
        Dim rows As DataRow() = Rank.GetSelectDT(, , " And ralCode In ('29031', '29032') ", "ralCode").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"技正", "技士"}, rows.Select(Function(r) CStr(r("ralName"))))
        Assert.Equal({6, 5}, rows.Select(Function(r) CInt(r("ralLevel"))))
        Assert.Equal(#2024-03-01#, CDate(rows(0)("ralCreateDate")))
        Assert.True(IsDBNull(rows(0)("ralAliasName")) AndAlso IsDBNull(rows(1)("ralCreateDate")))

        ' Through a DataSet: OldralCode carries the code before the edit, so 29032 becomes 29035.
        dt.Rows.Clear()
        dt.Rows.Add("29035", "29032", "技佐", "B3", "委任技佐", "3", "", "Y", "2024/12/31", "4")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Rank.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Update)
        Assert.Equal(0, Rank.GetSelectDT("29032").Rows.Count)
        Dim row As DataRow = Rank.GetSelectDT("29035").Rows(0)
        Assert.Equal({"技佐", "Y", "4"}, {CStr(row("ralName")), CStr(row("ralStopFlag")), CStr(row("ralOrderNo"))})
        Assert.Equal(#2024-12-31#, CDate(row("ralStopDate")))

        dt.Rows.Clear()
        dt.Rows.Add("29031")
        dt.Rows.Add("29035")
        Rank.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Del)
        Assert.Equal(0, Rank.GetSelectDT(, , " And ralCode In ('29031', '29035') ").Rows.Count)
    End Sub
End Class
