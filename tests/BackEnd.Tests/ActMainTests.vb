Imports DB.ActMain.DAT

<Collection("Database")>
Public Class ActMainTests
    <Fact>
    Public Sub InsertReadUpdateDeleteOneCase()
        Assert.Equal("Y", DAL.ActMain.InsertData(113, 5001, parAcmKidNum:="A1", parAcmMonth:=5, parAcmWordNum:="11300001",
                                                  parAcmMarkDate:="2024/05/20", parAcmMoney:=1500.5, parAcmMemo:="出差旅費", parAcmCreateUser:="王小明"))

        Dim dt As DataTable = DAL.ActMain.GetSelectData(113, 5001)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("actMain", dt.TableName)
        Assert.Equal("出差旅費", dt.Rows(0)("acmMemo"))
        Assert.Equal(1500.5D, CDec(dt.Rows(0)("acmMoney")))
        Assert.Equal(New Date(2024, 5, 20), CDate(dt.Rows(0)("acmMarkDate")))
        Assert.Equal(5, CInt(dt.Rows(0)("acmMonth")))

        ' The Old key names the row, so the update may move it to a new number.
        Assert.Equal("Y", DAL.ActMain.UpdateData(113, 5002, parAcmMonth:=6, parAcmMemo:="改為會議費", parOldAcmYear:=113, parOldAcmNo:=5001))
        Assert.Equal(0, DAL.ActMain.GetPrimaryKeyDataDT(113, 5001).Rows.Count)
        Dim moved As DataTable = DAL.ActMain.GetSelectData(113, 5002)
        Assert.Equal("改為會議費", moved.Rows(0)("acmMemo"))
        Assert.Equal(6, CInt(moved.Rows(0)("acmMonth")))

        Assert.Equal("Y", DAL.ActMain.DeleteData(113, 5002, parAcmModifyUser:="王小明"))
        Assert.Equal(0, DAL.ActMain.GetSelectData(113, 5002).Rows.Count)
    End Sub

    <Fact>
    Public Sub AKeyThatDoesNotExistGivesAnEmptyTable()
        Dim dt As DataTable = DAL.ActMain.GetPrimaryKeyDataDT(113, 999999)
        Assert.Equal(0, dt.Rows.Count)
        Assert.Equal({"acmYear", "acmNo"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
    End Sub

    <Fact>
    Public Sub TheSameKeyTwiceIsRefused()
        DAL.ActMain.InsertData(113, 5010)
        Dim ex = Assert.Throws(Of SqlException)(Sub() DAL.ActMain.InsertData(113, 5010))
        Assert.Equal(2627, ex.Number)
    End Sub

    <Fact>
    Public Sub DefaultMemoComesFromTheNearestLevelThatHasOne()
        ' Case 5020 has only actMain; case 5021 adds actMain1; case 5022 adds actMain2 as well.
        For Each no In {5020, 5021, 5022}
            DAL.ActMain.InsertData(113, no, parAcmMemo:="總案摘要", parAcmSubMemo:="總案子摘要", parAcmPayName:="總案受款人")
        Next
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMemo, acmSubMemo, acmPayName) VALUES (113, 5021, 1, N'分案摘要', NULL, N'分案受款人')")
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMemo, acmSubMemo, acmPayName) VALUES (113, 5022, 1, N'分案摘要', NULL, NULL)")
        Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMemo, acmSubMemo, acmPayName) VALUES (113, 5022, 1, 1, N'追加摘要', NULL, NULL)")

        Dim onlyMain As DataRow = ActApplyData.GetAddDefAcmMemo(113, 5020, 0).Rows(0)
        Assert.Equal({"總案摘要", "總案子摘要", "總案受款人"}, {onlyMain("acmMemo"), onlyMain("acmSubMemo"), onlyMain("acmPayName")})
        Dim withSub As DataRow = ActApplyData.GetAddDefAcmMemo(113, 5021, 1).Rows(0)
        Assert.Equal({"分案摘要", "總案子摘要", "分案受款人"}, {withSub("acmMemo"), withSub("acmSubMemo"), withSub("acmPayName")})
        Dim withAdd As DataRow = ActApplyData.GetAddDefAcmMemo(113, 5022, 1).Rows(0)
        Assert.Equal({"追加摘要", "總案子摘要", "總案受款人"}, {withAdd("acmMemo"), withAdd("acmSubMemo"), withAdd("acmPayName")})
    End Sub
End Class
