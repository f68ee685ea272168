Imports DB.AttItems.DAT

<Collection("Database")>
Public Class attGroupItemTests
    ''' <summary>The template of attachment kinds, items and their lines, put in once: kinds K3301 and K3302 belong to
    ''' the module "付款作業", K3303 to "收款登錄". M3302 is stopped on 2024/03/15; M3303 is created on 2024/06/10.</summary>
    Private Shared Sub PutTemplate()
        If CInt(Db.Value("SELECT COUNT(*) FROM attKind WHERE atkCode = 'K3301'")) > 0 Then Return
        Db.Exec("INSERT INTO attInheritModule (atiCode, atiName) VALUES ('I3301', N'付款作業'), ('I3302', N'收款登錄')")
        Db.Exec("INSERT INTO attKind (atkCode, atkName, atkOrderNo, atkAtiCode) VALUES ('K3301', N'原始憑證', 1, 'I3301'), ('K3302', N'合約', 2, 'I3301'), ('K3303', N'收據', 3, 'I3302')")
        Db.Exec("INSERT INTO AttMain (atmCode, atmName, atkCode, atmCreateDate, atmStopFlag, atmStopDate, atmOrderNo) VALUES " &
                "('M3301', N'發票', 'K3301', '2024-01-01', NULL, NULL, 1), ('M3302', N'收據', 'K3301', '2024-01-01', '1', '2024-03-15', 2), " &
                "('M3303', N'合約書', 'K3302', '2024-06-10', NULL, NULL, 1), ('M3304', N'繳款書', 'K3303', '2024-01-01', NULL, NULL, 1)")
        Db.Exec("INSERT INTO AttDtlData (atmCode, atdNo, atdName, atdNameHtml, atdOrderNo) VALUES " &
                "('M3301', 1, N'統一發票', N'<b>統一發票</b>', 1), ('M3301', 2, N'收銀機發票', N'<b>收銀機發票</b>', 2), " &
                "('M3302', 1, N'免用發票收據', N'<b>收據</b>', 1), ('M3303', 1, N'合約正本', N'<b>合約正本</b>', 1), ('M3304', 1, N'繳款書', N'<b>繳款書</b>', 1)")
    End Sub

    ''' <summary>The rows as "atkCode|atmCode|atdNo|name" lines, sorted.</summary>
    Private Shared Function Lines(ByVal dt As DataTable, ByVal nameCol As String) As String()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("atkCode") & "|" & r("atmCode") & "|" & r("atdNo") & "|" & r(nameCol))).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    ' The checklist of the kinds given, valid in the month of the cut-off date.
    <Fact>
    Public Sub ChecklistByKindHoldsTheItemsValidInTheCutOffMonth()
        PutTemplate()
        Dim dt As DataTable = attGroupItem.GetAttTable("K3301,K3302", parStopDate:="113/05/20")
        Assert.Equal({"K3301|M3301|1|統一發票", "K3301|M3301|2|收銀機發票"}, Lines(dt, "atdName"))
        Assert.Equal("原始憑證", dt.Rows(0)("atkName"))
        Assert.Equal("發票", dt.Rows(0)("atmName"))
    End Sub

    ' A stopped item counts until the month it stops in; a new item from the month it is created in;
    ' no cut-off date takes every item; one kind, or one item, narrows the list.
    <Fact>
    Public Sub ChecklistValidityFollowsTheStopAndCreateMonths()
        PutTemplate()
        Assert.Equal({"K3301|M3301|1|統一發票", "K3301|M3301|2|收銀機發票", "K3301|M3302|1|免用發票收據"},
                     Lines(attGroupItem.GetAttTable("K3301", parStopDate:="2024/03/31"), "atdName"))
        Assert.Equal({"K3301|M3301|1|統一發票", "K3301|M3301|2|收銀機發票", "K3302|M3303|1|合約正本"},
                     Lines(attGroupItem.GetAttTable("K3301,K3302", parStopDate:="113/06/01"), "atdName"))
        Assert.Equal(4, attGroupItem.GetAttTable("K3301,K3302").Rows.Count)
        Assert.Equal({"K3301|M3302|1|免用發票收據"}, Lines(attGroupItem.GetAttTable("K3301", "M3302"), "atdName"))
    End Sub

    ' The checklist saved with a case (sub-number 0 only).
    <Fact>
    Public Sub SavedChecklistOfACaseListsItsSavedItems()
        ActMainAtt.InsertData(113, 33010, 0, 1, "K3301", "M3301", 1, "原始憑證", "發票", "<b>統一發票</b>")
        ActMainAtt.InsertData(113, 33010, 0, 2, "K3302", "M3303", 1, "合約", "合約書", "<b>合約正本</b>")
        ActMainAtt.InsertData(113, 33010, 1, 1, "K3301", "M3301", 2, "原始憑證", "發票", "<b>收銀機發票</b>")

        Dim dt As DataTable = attGroupItem.GetAttSaveTable(113, 33010)
        Assert.Equal({"K3301|M3301|1|<b>統一發票</b>", "K3302|M3303|1|<b>合約正本</b>"}, Lines(dt, "atdNameHtml"))
        Assert.Equal({"K3301|M3301|2|<b>收銀機發票</b>"}, Lines(attGroupItem.GetAttSaveTable(113, 33010, 1), "atdNameHtml"))
    End Sub

    ' Editing a case offers the template items not saved yet, with the saved ones.
    <Fact>
    Public Sub EditChecklistJoinsUnsavedTemplateItemsAndSavedItems()
        PutTemplate()
        ActMainAtt.InsertData(113, 33020, 0, 1, "K3301", "M3301", 1, "原始憑證", "發票", "<b>統一發票(已存)</b>")

        Dim dt As DataTable = attGroupItem.GetEditTable(113, 33020, 0, "K3301", parStopDate:="113/05/20")
        Assert.Equal({"K3301|M3301|1|<b>統一發票(已存)</b>", "K3301|M3301|2|收銀機發票"}, Lines(dt, "atdName"))
    End Sub

    ' A payment's checklist, when adding, is its saved items and the template items not saved yet.
    <Fact>
    Public Sub PaymentChecklistJoinsUnsavedTemplateItemsAndSavedItems()
        PutTemplate()
        ActPayAtt.InsertData(113, 33030, 113, 1, 0, "K3301", 1, "M3301", 1, "原始憑證", "發票", "<b>統一發票(已存)</b>")

        Dim dt As DataTable = attGroupItem.GetActPayAttTable(113, 33030, 0, 113, 1, 0, "K3301", parStopDate:="113/05/20", parStage:="add")
        Assert.Equal({"K3301|M3301|1|<b>統一發票(已存)</b>", "K3301|M3301|2|<b>收銀機發票</b>"}, Lines(dt, "atdNameHtml"))
    End Sub

    ' Outside "add" and "edit" the template is left out and only the saved items come back.
    <Fact>
    Public Sub PaymentChecklistOffersTemplateItemsOnlyWhenAddingOrEditing()
        PutTemplate()
        ActPayAtt.InsertData(113, 33031, 113, 1, 0, "K3301", 1, "M3301", 1, "原始憑證", "發票", "<b>統一發票(已存)</b>")

        ' "edit" without a cut-off date: the saved item, the unsaved M3301 line 2 and the stopped M3302.
        Assert.Equal(3, attGroupItem.GetActPayAttTable(113, 33031, 0, 113, 1, 0, "K3301", parStage:="edit").Rows.Count)
        Assert.Equal({"K3301|M3301|1|<b>統一發票(已存)</b>"}, Lines(attGroupItem.GetActPayAttTable(113, 33031, 0, 113, 1, 0, "K3301", parStage:="view"), "atdNameHtml"))
        Assert.Equal({"K3301|M3301|1|<b>統一發票(已存)</b>"}, Lines(attGroupItem.GetActPayAttTable(113, 33031, 0, 113, 1, 0, "K3301"), "atdNameHtml"))
    End Sub

    ' The attachment kinds of the module whose name the menu name holds.
    <Fact>
    Public Sub MenuNameGivesTheKindsOfItsModule()
        PutTemplate()
        Dim dt As DataTable = attGroupItem.GetAttItemForMenuDT("付款作業－新增")
        Assert.Equal({"K3301", "K3302"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("atkCode"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("付款作業", dt.Rows(0)("atiName"))
        Assert.Equal({"K3301", "K3302"}, attGroupItem.GetAttItemForMenuVal("付款作業－新增").Split(","c).OrderBy(Function(s) s).ToArray())
    End Sub

    ' A menu of no module gives no kinds, and a case with nothing saved an empty checklist.
    <Fact>
    Public Sub AnUnknownMenuOrCaseGivesNothing()
        PutTemplate()
        Assert.Equal("", attGroupItem.GetAttItemForMenuVal("系統管理"))
        Assert.Equal(0, attGroupItem.GetAttSaveTable(113, 33999).Rows.Count)
    End Sub

    ' A payment's saved attachment items.
    <Fact>
    Public Sub PayAttachmentInsertReadUpdateDelete()
        Assert.Equal("Y", ActPayAtt.InsertData(113, 33040, 113, 2, 0, "K3301", 1, "M3301", 1, "原始憑證", "發票", "<b>統一發票</b>",
                                               parAcmNo1:=0, parAcpAttContent:="AB12345678", parAcpAttMemo:="正本", parAcpAttOrderNo:=1))
        ActPayAtt.InsertData(113, 33040, 113, 2, 0, "K3301", 2, "M3301", 2, "原始憑證", "發票", "<b>收銀機發票</b>")

        Dim row As DataRow = ActPayAtt.GetSelectData(113, 33040, 113, 2, 0, "K3301", 1).Rows(0)
        Assert.Equal({"M3301", "<b>統一發票</b>", "AB12345678", "正本"}, {row("atmCode"), row("atdNameHtml"), row("acpAttContent"), row("acpAttMemo")})
        Assert.Equal({0, 1, 1}, {CInt(row("acmNo1")), CInt(row("atdNo")), CInt(row("acpAttOrderNo"))})

        Assert.Equal("Y", ActPayAtt.UpdateData(113, 33040, 113, 2, 0, "K3301", 1, "M3302", 1, "原始憑證", "收據", "<b>免用發票收據</b>",
                                               parAcpAttMemo:="影本"))
        Dim items As DataTable = ActPayAtt.GetSelectData(113, 33040, 113, 2, 0, parOrderTxt:="attNo")
        Assert.Equal({"收據|影本", "發票|"}, items.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("atmName") & "|" & r("acpAttMemo"))).ToArray())

        Assert.Equal("Y", ActPayAtt.DeleteData(113, 33040, 113, 2, 0, "K3301", 1))
        Assert.Equal({2}, ActPayAtt.GetSelectData(113, 33040, 113, 2, 0).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("attNo"))).ToArray())
        ActPayAtt.DeleteData(113, 33040, 113, 2, 0)
        Assert.Equal(0, ActPayAtt.GetSelectData(113, 33040).Rows.Count)

        ' Read inside the caller's transaction, the item is seen and the transaction stays for the caller to commit.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ActPayAtt.InsertData(113, 33040, 113, 2, 0, "K3301", 3, "M3301", 3, "原始憑證", "發票", "<b>統一發票</b>", parSqlCn:=cn, parSqlTrans:=trans)
            Assert.Equal(1, ActPayAtt.GetSelectData(113, 33040, parCn:=cn, parTrans:=trans).Rows.Count)
            trans.Commit()
        End Using
        Assert.Equal(1, ActPayAtt.GetSelectData(113, 33040).Rows.Count)
        ActPayAtt.DeleteData(113, 33040, 113, 2, 0)
    End Sub

    <Fact>
    Public Sub PartPayAttachmentIsEditedWithoutItsOldPartNumber()
        ' Without an old part pay number the row is found by the part pay number it keeps.
        ActPayAtt.InsertData(113, 33060, 113, 1, 1, "K3301", 1, "M3301", 1, "原始憑證", "發票", "<b>統一發票</b>")
        Assert.Equal("Y", ActPayAtt.UpdateData(113, 33060, 113, 1, 1, "K3301", 1, "M3301", 1, parAcpAttMemo:="影本"))
        Assert.Equal("影本", ActPayAtt.GetSelectData(113, 33060, 113, 1, 1).Rows.Cast(Of DataRow)().Single()("acpAttMemo"))
        ActPayAtt.DeleteData(113, 33060, 113, 1, 1)
    End Sub

    ' A case's saved attachment items.
    <Fact>
    Public Sub CaseAttachmentInsertReadUpdateDelete()
        Assert.Equal("Y", ActMainAtt.InsertData(113, 33050, 0, 1, "K3301", "M3301", 1, "原始憑證", "發票", "<b>統一發票</b>",
                                                "AB12345678", "正本", 1, 2, 3))
        ActMainAtt.InsertData(113, 33050, 0, 2, "K3301", "M3301", 2, "原始憑證", "發票", "<b>收銀機發票</b>")

        Dim row As DataRow = ActMainAtt.GetSelectData(113, 33050, 0, 1, "K3301").Rows(0)
        Assert.Equal({"M3301", "<b>統一發票</b>", "AB12345678", "正本"}, {row("atmCode"), row("atdNameHtml"), row("acmAttContent"), row("acmAttMemo")})
        Assert.Equal({0, 1, 1, 2, 3}, {CInt(row("acmNo1")), CInt(row("atdNo")), CInt(row("acmAttOrderNo")), CInt(row("acmAtkOrderNo")), CInt(row("acmAtmOrderNo"))})

        Assert.Equal("Y", ActMainAtt.UpdateData(113, 33050, 0, 1, "K3301", "M3302", 1, "原始憑證", "收據", "<b>免用發票收據</b>", parAcmAttMemo:="影本"))
        Dim items As DataTable = ActMainAtt.GetSelectData(113, 33050, 0, parOrderTxt:="attNo")
        Assert.Equal({"0|收據|影本", "0|發票|"}, items.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("acmNo1") & "|" & r("atmName") & "|" & r("acmAttMemo"))).ToArray())

        Assert.Equal("Y", ActMainAtt.DeleteData(113, 33050, 0, 1, "K3301"))
        Assert.Equal({2}, ActMainAtt.GetSelectData(113, 33050).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("attNo"))).ToArray())
        ActMainAtt.DeleteData(113, 33050, 0)
        Assert.Equal(0, ActMainAtt.GetSelectData(113, 33050).Rows.Count)
    End Sub
End Class
