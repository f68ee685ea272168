Imports DB.ActMixPay.DAT
Imports MixDAL = DB.ActMixPay.DAT.DAL

''' <summary>Part 054 (mixed payments: pays and part pays of a case, their lines, flags): acmNo 54001 to 54999 in year 113.</summary>
<Collection("Database")>
Public Class ActMixPayFunTests
    Private Shared Function Ints(ByVal dt As DataTable, ByVal column As String) As Integer()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(column))).ToArray()
    End Function

    <Fact>
    Public Sub PayAndPartPayInsertReadUpdateDelete()
        Assert.Equal("Y", MixDAL.ActPay.InsertData(113, 54001, 113, 1, parAcpPayMonth:=5, parAcpMarkDate:="2024/05/20", parAcpMoney:=700.5,
                                                   parAcpMemo:="混合付款", parAcpPayName:="廠商乙", parAcpPayNoPrv:=1))
        Dim row As DataRow = MixDAL.ActPay.GetSelectDT(113, 54001, 113, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"混合付款", "廠商乙"}, {row("acpMemo"), row("acpPayName")})
        Assert.Equal(700.5D, CDec(row("acpMoney")))
        Assert.Equal(New Date(2024, 5, 20), CDate(row("acpMarkDate")))
        Assert.Equal({5, 1}, {CInt(row("acpPayMonth")), CInt(row("acpPayNoPrv"))})
        Assert.True(IsDBNull(row("acmNo1")))
        Assert.Equal("2", MixDAL.ActPay.GetMaxPKCode(113, 54001, 113))

        ' The old pay number finds the row and the new one moves it; every column is written again.
        Assert.Equal("Y", MixDAL.ActPay.UpdateData(113, 54001, 113, 3, parAcpMoney:=650, parAcpMemo:="改列", parAcpPayNoPrv:=1, parOldAcpPayNo:=1))
        Assert.Equal({3}, Ints(MixDAL.ActPay.GetPrimaryKeyDataDT(113, 54001), "acpPayNo"))
        row = MixDAL.ActPay.GetSelectDT(113, 54001, 113, 3).Rows(0)
        Assert.Equal("改列", row("acpMemo"))
        Assert.Equal(650D, CDec(row("acpMoney")))
        Assert.True(IsDBNull(row("acpPayName")))

        ' The part pays of pay 3, under the same prior pay number.
        Assert.Equal("Y", MixDAL.ActPay1.InsertData(113, 54001, 113, 3, 1, parAcpPayYear1:=114, parAcpMoney:=200.25, parAcpMemo:="第一批", parAcpPayNoPrv:=1))
        Assert.Equal("Y", MixDAL.ActPay1.InsertData(113, 54001, 113, 3, 2, parAcpMoney:=100, parAcpPayNoPrv:=1))
        row = MixDAL.ActPay1.GetSelectDT(113, 54001, 113, 3, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal("第一批", row("acpMemo"))
        Assert.Equal(200.25D, CDec(row("acpMoney")))
        Assert.Equal(114, CInt(row("acpPayYear1")))
        Assert.Equal("3", MixDAL.ActPay1.GetMaxPKCode(113, 54001, 113, 3))
        Assert.Equal("Y", MixDAL.ActPay1.UpdateData(113, 54001, 113, 3, 5, parAcpMoney:=180, parAcpMemo:="改第一批", parAcpPayNoPrv:=1, parOldAcpPayNo1:=1))
        Assert.Equal({2, 5}, Ints(MixDAL.ActPay1.GetPrimaryKeyDataDT(113, 54001, parOrderTxt:="acpPayNo1"), "acpPayNo1"))
        row = MixDAL.ActPay1.GetSelectDT(113, 54001, 113, 3, 5).Rows(0)
        Assert.Equal("改第一批", row("acpMemo"))
        Assert.True(IsDBNull(row("acpPayYear1")))

        ' Delete takes the prior pay number: every row of that payment goes.
        Assert.Equal("Y", MixDAL.ActPay1.DeleteData(113, 54001, 113, 1, parAcpModifyUser:="王小明"))
        Assert.Equal(0, MixDAL.ActPay1.GetSelectDT(113, 54001).Rows.Count)
        Assert.Equal("Y", MixDAL.ActPay.DeleteData(113, 54001, 113, 1))
        Assert.Equal(0, MixDAL.ActPay.GetSelectDT(113, 54001).Rows.Count)
    End Sub

    <Fact>
    Public Sub PayLineAndPartPayLineInsertReadUpdateDelete()
        Assert.Equal("Y", MixDAL.ActPayVisa.InsertData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, parAcmNoPrv:=54002, parAcvPlanCode:="P054",
                                                       parAcvMoney:=800.75, parAcvAdjustMoney:=-20, parAcvMemo:="文具", parAcpPayNoPrv:=1))
        Assert.Equal("Y", MixDAL.ActPayVisa.InsertData(113, 54002, 113, 1, 2, 0, 0, 0, 0, 1, parAcvMoney:=100, parAcpPayNoPrv:=1))
        Dim row As DataRow = MixDAL.ActPayVisa.GetSelectData(113, 54002, parAcvNo:=1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P054", "文具"}, {row("acvPlanCode"), row("acvMemo")})
        Assert.Equal({800.75D, -20D}, {CDec(row("acvMoney")), CDec(row("acvAdjustMoney"))})
        Assert.Equal(54002, CInt(row("acmNoPrv")))

        Assert.Equal("Y", MixDAL.ActPayVisa.UpdateData(113, 54002, 113, 1, 2, 0, 0, 0, 0, 2, parAcvMoney:=120, parAcvMemo:="改列", parAcpPayNoPrv:=1, parOldAcvSubNo:=1))
        row = MixDAL.ActPayVisa.GetSelectDT(113, 54002, parAcvNo:=2).Rows.Cast(Of DataRow).Single()
        Assert.Equal({2, 1}, {CInt(row("acvSubNo")), CInt(row("acpPayNoPrv"))})
        Assert.Equal("改列", row("acvMemo"))

        Assert.Equal("Y", MixDAL.ActPayVisa1.InsertData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, parAcvMoney:=300.5, parAcvRePayNo:="R54",
                                                        parAcmNoPrv:=54002, parAcpPayNoPrv:=2, parAcvMemo1:="沖銷"))
        row = MixDAL.ActPayVisa1.GetSelectDT(113, 54002, parAcpPayNo1:=1).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"R54", "沖銷"}, {row("acvRePayNo"), row("acvMemo1")})
        Assert.Equal(300.5D, CDec(row("acvMoney")))
        Assert.Equal("Y", MixDAL.ActPayVisa1.UpdateData(113, 54002, 113, 1, 1, 0, 0, 0, 0, 1, 2, 1, parAcvMoney:=250, parAcmNoPrv:=54002,
                                                        parAcpPayNoPrv:=2, parOldAcpPayNo1:=1))
        Assert.Equal({2}, Ints(MixDAL.ActPayVisa1.GetSelectDT(113, 54002), "acpPayNo1"))

        ' Delete takes the prior pay number and finds the lines by their prior case number.
        Assert.Equal("Y", MixDAL.ActPayVisa1.DeleteData(113, 54002, 113, 2))
        Assert.Equal(0, MixDAL.ActPayVisa1.GetSelectDT(113, 54002).Rows.Count)
        Assert.Equal("Y", MixDAL.ActPayVisa.DeleteData(113, 54002, 113, 1))
        Assert.Equal(0, MixDAL.ActPayVisa.GetSelectDT(113, 54002).Rows.Count)
    End Sub

    <Fact>
    Public Sub MixedPayListSumsPaysAndPartPaysOfEachPriorPay()
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney, acpPayName, acpPassFlag) VALUES (113, 54003, 113, 1, 1, 500, N'廠商甲', '1')")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 2, 2, 80)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 3, NULL, 999)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 1, 1, 1, 120)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayNoPrv, acpMoney) VALUES (113, 54003, 113, 1, 2, 114, 1, 30)")

        Dim dt As DataTable = MixDAL.actPayMix.GetSelectDT(113, 54003)
        Assert.Equal("actPay", dt.TableName)
        ' Prior pay 1 of year 113 sums its pay and first part pay; the part pay of year 114 stands apart.
        Dim rows = dt.Rows.Cast(Of DataRow).OrderBy(Function(r) CInt(r("acpPayYear1"))).ThenBy(Function(r) CInt(r("acpPayNoPrv"))).ToArray()
        Assert.Equal({113, 113, 114}, rows.Select(Function(r) CInt(r("acpPayYear1"))))
        Assert.Equal({1, 2, 1}, rows.Select(Function(r) CInt(r("acpPayNoPrv"))))
        Assert.Equal({620D, 80D, 30D}, rows.Select(Function(r) CDec(r("acpMoney"))))
        Assert.Equal({"廠商甲", "1"}, {rows(0)("acpPayName"), rows(0)("acpPassFlag")})
        Assert.Equal(1, CInt(rows(0)("acpPayNo1")))

        Dim one As DataRow = MixDAL.actPayMix.GetSelectDT(113, 54003, parAcpPayYear:=113, parAcpPayNoPrv:=2).Rows.Cast(Of DataRow).Single()
        Assert.Equal(80D, CDec(one("acpMoney")))
    End Sub

    <Fact>
    Public Sub NextPriorPayNumberAndNextMixedPayNumber()
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNoPrv) VALUES (113, 54004, 113, 4, 2)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 54004, 113, 4, 6, 3)")
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayNoPrv) VALUES (113, 54004, 113, 4, 7, NULL)")

        Assert.Equal(4, MixDAL.actPayMix.GetNewAcpPayNoPrv(113, 54004))
        Assert.Equal(8, MixDAL.actPayMix.GetNewAcpPayNoMix(113, 54004))
        ' A case without pays starts both at 1.
        Assert.Equal(1, MixDAL.actPayMix.GetNewAcpPayNoPrv(113, 54099))
        Assert.Equal(1, MixDAL.actPayMix.GetNewAcpPayNoMix(113, 54099))
    End Sub
End Class
