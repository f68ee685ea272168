Imports System.IO
Imports DB.SelraDex.DAT

<Collection("Database")>
Public Class MailAttachmentTests
    ''' <summary>
    ''' Runs once, before the tests first use the class. It creates the site's Report folder and
    ''' writes the notice template there. Every {@...} placeholder in the template has to be filled,
    ''' and the tests check this by finding no "{@" left in the output.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Path.Combine(WebContext.Site, "Report"))
        File.WriteAllText(Path.Combine(WebContext.Site, "Report", "EMail01.xml"),
            "<Table ss:ExpandedRowCount=""{@DataRowQty}""><Agent>{@AgentName}</Agent><When>{@年度月份}</When><Emp>{@員工代碼} {@員工姓名} {@部門名稱}</Emp>" &
            "<Paid>{@匯款日期}</Paid><Total>{@應付金額}</Total><Memo>{@出差日期備註}</Memo>{@DetailContent}</Table>")
    End Sub

    ''' <summary>
    ''' Builds a table with the ten text columns the notice reads. Every row has the same header
    ''' values, but row i has amount 100*i and item name 項目i, so a check can find an item by its
    ''' number or its amount. A count of 0 gives the columns with no rows.
    ''' </summary>
    Private Shared Function Items(ByVal count As Integer) As DataTable
        Dim dt As New DataTable
        For Each c In {"AgentName", "年度", "月份", "員工代碼", "員工姓名", "部門名稱", "匯款日期", "應付金額", "出差日期備註", "費用子類名稱"}
            dt.Columns.Add(c)
        Next
        For i As Integer = 1 To count
            dt.Rows.Add("王代理", "113", "05", "E001", "陳小明", "會計室", "2024/06/03", CStr(100 * i), "差旅", "項目" & i)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub FillsTheTemplateFromTheFirstRowAndSplitsItemsIntoTwoColumns()
        WebContext.Open()
        Dim xml As String = AttachTrlCreate.GetMailAttachmentFile(Items(10))

        ' The header placeholders come from the first row: year "113" and month "05" become
        ' 113年5月, with the leading zero of the month dropped.
        Assert.Contains("<Agent>王代理</Agent><When>113年5月</When><Emp>E001 陳小明 會計室</Emp>", xml)
        ' The date 2024/06/03 is expected as 113/06/03, with 1911 taken off the year. With no
        ' group row, the total is the first row's amount, 100.
        Assert.Contains("<Paid>113/06/03</Paid><Total>100</Total>", xml)
        ' Ten items: seven rows in the left column, items 8 to 10 beside the first three.
        Assert.Contains("> 項目1</Data></Cell>", xml)
        ' Line feeds are replaced so that .*? can match across row breaks. Item 8 and its amount
        ' 800 must then follow item 1 and its amount 100 in the same row.
        Assert.Matches("項目1</Data>.*?100</Data>.*?項目8</Data>.*?800</Data>", xml.Replace(vbLf, " "))
        Assert.DoesNotContain("{@", xml)
        Assert.Contains("ss:ExpandedRowCount=""19""", xml)
    End Sub

    <Fact>
    Public Sub PadsShortListsToEightRows()
        WebContext.Open()
        Dim xml As String = AttachTrlCreate.GetMailAttachmentFile(Items(3))

        ' Three items are padded with blank rows up to eight <Row> elements.
        Assert.Equal(8, System.Text.RegularExpressions.Regex.Matches(xml, "<Row>").Count)
        Assert.Contains("ss:ExpandedRowCount=""16""", xml)
    End Sub

    <Fact>
    Public Sub MoreThanFourteenItemsSplitHalfAndHalf()
        WebContext.Open()
        Dim xml As String = AttachTrlCreate.GetMailAttachmentFile(Items(15)).Replace(vbLf, " ")

        ' Fifteen items: eight rows, item 9 beside item 1 and nothing beside item 8.
        Assert.Equal(8, System.Text.RegularExpressions.Regex.Matches(xml, "<Row>").Count)
        Assert.Matches("項目1</Data>.*?100</Data>.*?項目9</Data>.*?900</Data>", xml)
        ' The cell after item 8's amount is the empty string cell with style s54, so the right
        ' column of the last row is blank.
        Assert.Matches("項目8</Data>.*?800</Data></Cell>\s*<Cell ss:StyleID=""s54""><Data ss:Type=""String""></Data>", xml)
        Assert.Contains("ss:ExpandedRowCount=""24""", xml)
    End Sub

    <Fact>
    Public Sub GroupRowGivesTheTotalAndASingleRowMakesAOneItemNotice()
        WebContext.Open()
        Dim dt As DataTable = Items(2)
        Dim groupTable As New DataTable
        groupTable.Columns.Add("匯款金額")
        ' Rows.Add returns the new row, and that row is passed as the group row. Its amount 1500
        ' replaces the first row's 100 as the total.
        Dim xml As String = AttachTrlCreate.GetMailAttachmentFile(dt, groupTable.Rows.Add("1500"))
        Assert.Contains("<Total>1500</Total>", xml)
        Assert.Contains("項目2</Data>", xml)

        ' Passing one DataRow instead of a table gives a notice holding only that item, with its
        ' own amount 200 as the total, padded to eight rows.
        xml = AttachTrlCreate.GetMailAttachmentFile(dt.Rows(1))
        Assert.Contains("<Emp>E001 陳小明 會計室</Emp><Paid>113/06/03</Paid><Total>200</Total>", xml)
        Assert.Contains("> 項目2</Data></Cell>", xml)
        Assert.DoesNotContain("項目1", xml)
        Assert.Equal(8, System.Text.RegularExpressions.Regex.Matches(xml, "<Row>").Count)
        Assert.Contains("ss:ExpandedRowCount=""16""", xml)
    End Sub

    <Fact>
    Public Sub AnEmptyTableGivesABlankNotice()
        WebContext.Open()
        Dim dt As DataTable = Items(0)
        Dim xml As String = AttachTrlCreate.GetMailAttachmentFile(dt)

        ' The code adds a blank row to the caller's table and fills the notice from it.
        Assert.Equal(1, dt.Rows.Count)
        ' With a blank year and month, the date comes out as 0年0月 and the total as 0.
        Assert.Contains("<Agent></Agent><When>0年0月</When><Emp>  </Emp><Paid></Paid><Total>0</Total><Memo></Memo>", xml)
        Assert.Contains("ss:ExpandedRowCount=""16""", xml)
    End Sub
End Class
