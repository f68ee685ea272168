' Builds the text of a SpreadsheetML e-mail attachment by loading the EMail01.xml template from
' the folder named by the ExcelRptPath app setting and replacing its {@...} placeholders. Header
' placeholders take values from the first table row, or from the single row passed in. Detail rows
' come from two string templates: filled rows put expense sub-type names and amounts in two
' side-by-side column pairs, and blank rows pad the block before it and a row count are
' substituted.
#Region "名稱空間與引用"
Imports MyEnumTools
Imports MyWebTools
Imports MyFileTools
Imports System.Web
#End Region

''' <summary>
''' EMail 附件檔異動時間建立
''' </summary>
Public Class AttachTrlCreate

    ''' <summary>
    ''' Table-only overload: passing Nothing as the group row makes the header amount come from the
    ''' first table row's 應付金額.
    ''' </summary>
    Shared Function GetMailAttachmentFile(ByVal parDT As DataTable) As String
        Return GetMailAttachmentFile(parDT, Nothing)
    End Function


    ''' <summary>
    ''' Fills the template from a table of expense rows; when parRowGroup is given, its 匯款金額
    ''' replaces the header amount.
    ''' </summary>
    Shared Function GetMailAttachmentFile(ByVal parDT As DataTable, ByVal parRowGroup As DataRow) As String
        Dim MailContent As String = ""
        Dim tpfile As String = ConfigTool.GetAppSettingVal("ExcelRptPath")
        Dim MailFileName As String = "EMail01.xml"
        ' Server.MapPath needs HttpContext.Current, so this only works during a web request.
        Dim ReadFname As String = HttpContext.Current.Server.MapPath(tpfile) & "\" & MailFileName
        MailContent = FileTool.ReadFileToString(ReadFname)
        Dim strDetailContent As String = ""
        Dim DetailRowData As String
        Dim EmptyDetailRowData As String
        Dim intSingleRowDataQty As Integer
        DetailRowData = "    <Row>
      <Cell ss:MergeAcross=""1"" ss:StyleID=""m64439114""><Data ss:Type=""String""> {@費用子類名稱1}</Data></Cell>
      <Cell ss:StyleID=""s53""><Data ss:Type=""Number"">{@應付金額1}</Data></Cell>
      <Cell ss:StyleID=""s54""><Data ss:Type=""String"">{@費用子類名稱2}</Data></Cell>
      <Cell ss:StyleID=""s55""><Data ss:Type=""Number"">{@應付金額2}</Data></Cell>
      <Cell ss:StyleID=""s56""/>
      <Cell ss:StyleID=""s57""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s58""/>
      </Row>
"
        EmptyDetailRowData = "    <Row>
      <Cell ss:MergeAcross=""1"" ss:StyleID=""m64439114""/>
      <Cell ss:StyleID=""s53""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s55""/>
      <Cell ss:StyleID=""s56""/>
      <Cell ss:StyleID=""s57""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s58""/>
      </Row>
"
        intSingleRowDataQty = Val(ConfigTool.GetAppSettingVal("SingleColDataQty") & "")
        If intSingleRowDataQty = 0 Then intSingleRowDataQty = 7
        With parDT
            ' An empty table gets one blank row so the Rows(0) lookups succeed; its fields then
            ' render as empty text or 0, and one empty detail row is produced.
            If .Rows.Count = 0 Then parDT.Rows.Add(parDT.NewRow)
            MailContent = MailContent.Replace("{@AgentName}", .Rows(0)("AgentName") & "")
            MailContent = MailContent.Replace("{@年度月份}", Val(.Rows(0)("年度") & "") & "年" & Val(.Rows(0)("月份") & "") & "月")
            MailContent = MailContent.Replace("{@員工代碼}", .Rows(0)("員工代碼") & "")
            MailContent = MailContent.Replace("{@員工姓名}", .Rows(0)("員工姓名") & "")
            MailContent = MailContent.Replace("{@部門名稱}", .Rows(0)("部門名稱") & "")
            ' Appending "" turns DBNull into a string before trimming and formatting the date.
            MailContent = MailContent.Replace("{@匯款日期}", MyExtensionsTools.ExtenDate.ToMyChineseDate(Trim(.Rows(0)("匯款日期") & ""), MyEnumTools.EnumDate.DateSplitSymbol.未宣告))

            If parRowGroup Is Nothing Then
                MailContent = MailContent.Replace("{@應付金額}", Val(.Rows(0)("應付金額") & ""))
            Else
                MailContent = MailContent.Replace("{@應付金額}", parRowGroup("匯款金額"))
            End If
            MailContent = MailContent.Replace("{@出差日期備註}", .Rows(0)("出差日期備註") & "")


            Dim i As Integer = 0,
                    j As Integer = 0
            strDetailContent = ""
            ' Rows are split into two columns: the left holds rows 0 to dataDisplayMaxRow-1, and
            ' the right holds the ones after them. dataDisplayMaxRow is half the row count rounded
            ' up, but at least 7; for example, 20 rows give 10 and 5 rows give 7.
            Dim dataDisplayMaxRow As Integer = parDT.Rows.Count \ 2
            If parDT.Rows.Count Mod 2 > 0 Then dataDisplayMaxRow += 1
            If dataDisplayMaxRow < 7 Then dataDisplayMaxRow = 7

            ' j ends equal to the table row count; only the first dataDisplayMaxRow indexes emit a
            ' detail row.
            For i = 0 To .Rows.Count - 1
                j += 1
                If i <= dataDisplayMaxRow - 1 Then
                    strDetailContent &= DetailRowData
                    ' Placeholders are replaced right after appending, so earlier rows are already
                    ' filled and only the new row still contains them.
                    strDetailContent = strDetailContent.Replace("{@費用子類名稱1}", .Rows(i)("費用子類名稱").ToString).Replace("{@應付金額1}", .Rows(i)("應付金額").ToString)
                    If i + dataDisplayMaxRow <= .Rows.Count - 1 Then
                        strDetailContent = strDetailContent.Replace("{@費用子類名稱2}", .Rows(i + dataDisplayMaxRow)("費用子類名稱").ToString).Replace("{@應付金額2}", .Rows(i + dataDisplayMaxRow)("應付金額").ToString)
                    Else
                        strDetailContent = strDetailContent.Replace("{@費用子類名稱2}", "").Replace("{@應付金額2}", "")
                    End If
                End If
            Next
            ' Pads with blank rows while j is at most 7, running 8 - j times: 3 data rows add 5
            ' blank rows, giving 8 in total; for j above 7 nothing is added.
            For i = 7 To j Step -1
                strDetailContent &= EmptyDetailRowData
            Next
            If j <= 7 Then j = 7
            ' The row count value is 8 + j + 1 with j raised to at least 7, so it is never below
            ' 16.
            MailContent = MailContent.Replace("{@DataRowQty}", 8 + (j + 1))
            MailContent = MailContent.Replace("{@DetailContent}", strDetailContent)
            Return MailContent
        End With
    End Function

    ''' <summary>
    ''' Single-record variant: the header fields come from parRow, and exactly one detail row is
    ''' produced with the amount in the left pair and the right pair empty.
    ''' </summary>
    Shared Function GetMailAttachmentFile(ByVal parRow As DataRow) As String
        Dim MailContent As String = ""
        Dim tpfile As String = ConfigTool.GetAppSettingVal("ExcelRptPath")
        Dim MailFileName As String = "EMail01.xml"
        Dim ReadFname As String = HttpContext.Current.Server.MapPath(tpfile) & "\" & MailFileName
        MailContent = FileTool.ReadFileToString(ReadFname)
        Dim strDetailContent As String = ""
        Dim DetailRowData As String
        Dim EmptyDetailRowData As String
        Dim intSingleRowDataQty As Integer
        DetailRowData = "    <Row>
      <Cell ss:MergeAcross=""1"" ss:StyleID=""m64439114""><Data ss:Type=""String""> {@費用子類名稱1}</Data></Cell>
      <Cell ss:StyleID=""s53""><Data ss:Type=""Number"">{@應付金額1}</Data></Cell>
      <Cell ss:StyleID=""s54""><Data ss:Type=""String"">{@費用子類名稱2}</Data></Cell>
      <Cell ss:StyleID=""s55""><Data ss:Type=""Number"">{@應付金額2}</Data></Cell>
      <Cell ss:StyleID=""s56""/>
      <Cell ss:StyleID=""s57""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s58""/>
      </Row>
"
        EmptyDetailRowData = "    <Row>
      <Cell ss:MergeAcross=""1"" ss:StyleID=""m64439114""/>
      <Cell ss:StyleID=""s53""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s55""/>
      <Cell ss:StyleID=""s56""/>
      <Cell ss:StyleID=""s57""/>
      <Cell ss:StyleID=""s54""/>
      <Cell ss:StyleID=""s58""/>
      </Row>
"
        intSingleRowDataQty = Val(ConfigTool.GetAppSettingVal("SingleColDataQty") & "")
        If intSingleRowDataQty = 0 Then intSingleRowDataQty = 7
        MailContent = MailContent.Replace("{@AgentName}", parRow("AgentName") & "")
        MailContent = MailContent.Replace("{@年度月份}", Val(parRow("年度") & "") & "年" & Val(parRow("月份") & "") & "月")
        MailContent = MailContent.Replace("{@員工代碼}", parRow("員工代碼") & "")
        MailContent = MailContent.Replace("{@員工姓名}", parRow("員工姓名") & "")
        MailContent = MailContent.Replace("{@部門名稱}", parRow("部門名稱") & "")
        MailContent = MailContent.Replace("{@匯款日期}", MyExtensionsTools.ExtenDate.ToMyChineseDate(Trim(parRow("匯款日期") & ""), MyEnumTools.EnumDate.DateSplitSymbol.未宣告))
        MailContent = MailContent.Replace("{@應付金額}", Val(parRow("應付金額") & ""))
        MailContent = MailContent.Replace("{@出差日期備註}", parRow("出差日期備註") & "")
        Dim i As Integer = 0,
                j As Integer = 0
        strDetailContent = ""
        j += 1
        strDetailContent &= DetailRowData
        ' Here the detail amount goes through Val, so an empty or DBNull value becomes 0 rather
        ' than empty text.
        strDetailContent = strDetailContent.Replace("{@費用子類名稱1}", parRow("費用子類名稱").ToString).Replace("{@應付金額1}", Val(parRow("應付金額") & ""))
        strDetailContent = strDetailContent.Replace("{@費用子類名稱2}", "").Replace("{@應付金額2}", "")

        ' j is 1, so seven blank rows follow, making eight detail rows and a row count of 16.
        For i = 7 To j Step -1
            strDetailContent &= EmptyDetailRowData
        Next
        If j <= 7 Then j = 7

        MailContent = MailContent.Replace("{@DataRowQty}", 8 + (j + 1))
        MailContent = MailContent.Replace("{@DetailContent}", strDetailContent)
        Return MailContent
    End Function

End Class
