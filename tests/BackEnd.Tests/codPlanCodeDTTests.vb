Imports DB.PlanCode.DAT

<Collection("Database")>
Public Class codPlanCodeDTTests
    ''' <summary>The rows of a pick-list as "Code|Name" lines, in the order given.</summary>
    Private Shared Function Lines(ByVal dt As DataTable) As String()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0) & "|" & r(1))).ToArray()
    End Function

    <Fact>
    Public Sub OutlayPickListHoldsTheLeafCodesTheDepartmentIsAuthorisedFor()
        WebContext.Open()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (12001, '1201', N'業務費', 1), (12001, '120101', N'旅費', 2), (12001, '120102', N'郵電費', 2)")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode, accChildCnt) VALUES (12001, 'D12001', 'P1', '120101', 0), (12001, 'D12099', '', '120102', 0)")

        Dim dt As DataTable = codOutlayCode.GetDepPlanOutlayDT(12001, "D12001", "P1", parJoinFlag:=":", parGetFlag:="1")

        Assert.Equal({"12001:120101|業務費－旅費"}, Lines(dt))
        ' A where text without a leading And is joined with one.
        Assert.Empty(Lines(codOutlayCode.GetDepPlanOutlayDT(12001, "D12001", "P1", parJoinFlag:=":", parGetFlag:="1", parWhereTxt:="A.oulLevel = 1")))
    End Sub

    <Fact>
    Public Sub OutlayPickListFallsBackToAllCodesAndSnapsAWildcardCodeToItsParent()
        ' No authorisation rows for the year: every leaf code of the year.
        WebContext.Open()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (12002, '1201', N'業務費', 1), (12002, '120101', N'旅費', 2), (12002, '120102', N'郵電費', 2)")
        Assert.Equal({"12002:120101|業務費－旅費", "12002:120102|業務費－郵電費"},
                     Lines(codOutlayCode.GetDepPlanOutlayDT(12002, "D12001", parJoinFlag:=":", parGetFlag:="1")))

        ' OulStype 1: "120199%" becomes the existing code it starts with, "1201%", within what is authorised.
        WebContext.Open()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES (12003, '1201', N'業務費', 1), (12003, '120101', N'旅費', 2), (12003, '120102', N'郵電費', 2)")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode, accChildCnt) VALUES (12003, 'D12001', '', '120101', 0)")
        Assert.Equal({"1201|業務費", "120101|旅費"},
                     Lines(codOutlayCode.GetDepPlanOutlayDT(12003, "D12001", parOulCode:="120199%", parFullName:=False)))

        ' A department with an apostrophe in its code is quoted and, having no authorisation, gets nothing.
        Assert.Empty(Lines(codOutlayCode.GetDepPlanOutlayDT(12003, "D12'001")))
    End Sub

    <Fact>
    Public Sub PlanPickListHoldsTheLeafPlansTheDepartmentIsAuthorisedFor()
        WebContext.Open()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (12011, '1201', N'一般行政', 1), (12011, '120101', N'國際交流', 2), (12011, '120102', N'資訊管理', 2)")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode, accChildCnt, polTeamKind) VALUES (12011, 'D12011', '120101', '', 0, ''), (12011, 'D12099', '120102', '', 0, '')")

        Assert.Equal({"12011:120101|120101 一般行政－國際交流"}, Lines(codPlanCodeDT.GetDepPlanDT(12011, "D12011", parJoinFlag:=":", parGetFlag:="1")))
        Assert.Equal({"12011:120101|120101 國際交流"}, Lines(codPlanCodeDT.GetAccPlanCodeDT("D12011", "1", oulYear:=12011)))
        ' A level the authorised plan is not on leaves nothing.
        Assert.Empty(Lines(codPlanCodeDT.GetDepPlanDT(12011, "D12011", parLevel:="=1", parJoinFlag:=":", parGetFlag:="1")))
    End Sub

    <Fact>
    Public Sub PlanPickListShowsParentLevelsOrFallsBackToTheOpenPlansOfTheYear()
        ' All levels: the authorised plan and its parent, marked with "*".
        WebContext.Open()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (12012, '1201', N'一般行政', 1), (12012, '120101', N'國際交流', 2), (12012, '120102', N'資訊管理', 2)")
        Db.Exec("INSERT INTO actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode, accChildCnt) VALUES (12012, 'D12011', '120101', '', 0)")
        Assert.Equal({"12012:1201*|1201 一般行政", "12012:120101|120101 國際交流"},
                     Lines(codPlanCodeDT.GetDepPlanDT(12012, "D12011", parJoinFlag:=":", parGetFlag:="1", parShowAllLevel:=True)))
        Assert.Equal({"12012:120101|120101 國際交流", "12012:1201*|1201 一般行政"},
                     Lines(codPlanCodeDT.GetDepPlanDT(12012, "D12011", parJoinFlag:=":", parGetFlag:="1", parOrderTxt:="1 Desc", parShowAllLevel:=True)))

        ' No authorisation rows for the year: the leaf plans still open in the month (120102 stopped in January).
        WebContext.Open()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnStopFlag, plnStopDate) VALUES (12013, '1201', N'一般行政', 1, NULL, NULL), (12013, '120101', N'國際交流', 2, NULL, NULL), (12013, '120102', N'資訊管理', 2, '1', '2024-01-31')")
        Assert.Equal({"12013:120101|120101 一般行政－國際交流"},
                     Lines(codPlanCodeDT.GetDepPlanDT(12013, "D12011", parDate:="113/05", parJoinFlag:=":", parGetFlag:="1")))
        ' Only authorised plans asked for: nothing.
        WebContext.Open()
        Assert.Empty(Lines(codPlanCodeDT.GetDepPlanDT(12013, "D12011", parJoinFlag:=":", parGetFlag:="1", OnlyAccPlanFlag:=True)))
    End Sub

    <Fact>
    Public Sub PreviousPlansAreTheLeafPlansOfLastYearsVisasOfTheDepartment()
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (113, '1201', N'一般行政', 1), (113, '120101', N'國際交流', 2), (113, '120102', N'資訊管理', 2), (113, '120103', N'研究發展', 2), (114, '120104', N'本年計畫', 2)")
        ' 12002 is the department's through its work unit; 12003 is another department's.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmBgtUnitNo, acmWorkUnitNo) VALUES (114, 12001, 'D12021', 'W1'), (114, 12002, '', 'D12021'), (114, 12003, 'D12099', 'D12021')")
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode) VALUES " &
                "(114, 12001, 1, 113, '120101', '02'), (114, 12001, 2, 114, '120104', '02'), (114, 12002, 1, 113, '120102', '02'), (114, 12003, 1, 113, '120103', '02')")

        Dim dt As DataTable = codPlanCodeDT.GetPreviousPlanDT(114, "D12021")

        Assert.Equal({"113:120101|120101 (113年度)國際交流", "113:120102|120102 (113年度)資訊管理"}, Lines(dt).OrderBy(Function(s) s).ToArray())
        ' A code asked for keeps only that plan.
        Assert.Equal({"113:120102|120102 (113年度)資訊管理"}, Lines(codPlanCodeDT.GetPreviousPlanDT(114, "D12021", Code:="120102")))
    End Sub
End Class
