Imports DB.SelteZa.DAT

''' <summary>Part 013 (DBSelteZaDAT): final review of entrusted and subsidy cases, their memo links, reports 06 and 07. Keys 13001..13999.</summary>
<Collection("Database")>
Public Class FicEntrustDataFinalTests
    <Fact>
    Public Sub EntrustFinalCaseIsInsertedReadUpdatedAndDeleted()
        Assert.Equal("Y", DAL.FicEntrustDataFinal.InsertData(113, 13001, parPrjCaseNum:="委13001", parPayName:="甲顧問公司", parAcmMemo:="委辦研究",
                                                             parV2Money:=1200000, parContractDate:="2024/03/01", parAcpPayMoney:=300000,
                                                             parAcvOutlayYear:=113, parAcvPlanCode:="13A0101", parAcmBgtYear:=113, parCreateUser:="u13"))
        Dim dt As DataTable = DAL.FicEntrustDataFinal.GetSelectDT(113, 13001)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("甲顧問公司", dt.Rows(0)("PayName"))
        Assert.Equal(1200000D, CDec(dt.Rows(0)("V2Money")))
        Assert.Equal(#3/1/2024#, dt.Rows(0)("ContractDate"))
        Assert.True(IsDBNull(dt.Rows(0)("ReserveMoney")))

        ' The update moves the case to number 13002 and rewrites every column.
        Assert.Equal("Y", DAL.FicEntrustDataFinal.UpdateData(113, 13002, parPrjCaseNum:="委13001", parPayName:="乙顧問公司",
                                                             parV2Money:=1250000, parReserveMoney:=50000, parAcvOutlayYear:=113,
                                                             parOldPrjYear:=113, parOldPrjCaseNo:=13001))
        Assert.Equal(0, DAL.FicEntrustDataFinal.GetSelectDT(113, 13001).Rows.Count)
        dt = DAL.FicEntrustDataFinal.GetSelectDT(113, 13002)
        Assert.Equal("乙顧問公司", dt.Rows(0)("PayName"))
        Assert.Equal(50000D, CDec(dt.Rows(0)("ReserveMoney")))
        Assert.True(IsDBNull(dt.Rows(0)("ContractDate")))
        Assert.Equal("113:13002", DAL.FicEntrustDataFinal.GetSelectDTForDDL(113, 13002).Rows(0)(0))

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
        Assert.Equal(2, CInt(dt.Rows(0)("acpPayNo1")))

        Assert.Equal("Y", DAL.FicSubsidyDataFinal.UpdateData(113, 13011, parPrjCaseNum:="補13011", parPayName:="丙協會",
                                                             parPayMoney:=90000, parReturnMoney:=1500, parFinish_y:="V"))
        dt = DAL.FicSubsidyDataFinal.GetSelectDT(113, 13011)
        Assert.Equal(90000D, CDec(dt.Rows(0)("PayMoney")))
        Assert.Equal(1500D, CDec(dt.Rows(0)("ReturnMoney")))
        Assert.True(IsDBNull(dt.Rows(0)("KeepMoney")))
        Assert.Equal("V", dt.Rows(0)("finish_y"))

        Assert.Equal("Y", DAL.FicSubsidyDataFinal.DeleteData(113, 13011, "2024/07/01 09:00:00", "u13"))
        Assert.Equal(0, DAL.FicSubsidyDataFinal.GetSelectDT(113, 13011).Rows.Count)
    End Sub

    <Fact>
    Public Sub EntrustCaseMemoLinkIsInsertedReadMovedAndDeleted()
        Db.Exec("INSERT INTO ficEntrustMemo (memoYear, memoNo, Memo, memoAliasNo) VALUES (113, 13021, N'契約未完成', 1), (113, 13022, N'展延履約', 2)")
        Assert.Equal("Y", DAL.RelEntrustMemoFinal.InsertData("113:13021", "113:13021"))
        Dim dt As DataTable = DAL.RelEntrustMemoFinal.GetSelectDT("113:13021")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("契約未完成", dt.Rows(0)("Memo"))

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
        Dim dt As DataTable = DAL.RelSubSidyMemoFinal.GetSelectDT("113:13031", parOrderTxt:="MemoKeys")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("113:13032", dt.Rows(1)("MemoKeys"))

        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.UpdateData("113:13033", "113:13032", "113:13031", "113:13032"))
        Assert.Equal("113:13033:113:13032", DAL.RelSubSidyMemoFinal.GetSelectDTForDDL("113:13033").Rows(0)(0))

        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.DeleteData("113:13031", "113:13031"))
        Assert.Equal("Y", DAL.RelSubSidyMemoFinal.DeleteData("113:13033", "113:13032"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM RelSubSidyMemoFinal WHERE PrjCaseKeys LIKE '113:1303%'")))
    End Sub
End Class
