''' <summary>
''' Builds an Excel report chosen by name: each recognised name runs one ReportClass query with the
''' caller's year, number and kind filters and yields a DataTable. Some reports also set a group
''' column and an order text for the export. A non-empty table is handed to
''' ExcelHelper.ShowExcelObj.ShowExcel. An empty table shows a web message instead, while a name
''' that produces no table does nothing at all.
''' </summary>
Public Class ShowReport

    Public Shared Sub PrintExcel(ByVal parReportName As String, ByVal parAcmYear As Integer, _
               Optional ByVal parAcmNoPrv As Integer = 0, _
               Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
               Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, _
               Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmKidNum As String = Nothing, _
               Optional ByVal parAcmWordNum As String = Nothing, _
               Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parMarkUnitNo As String = Nothing, _
               Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, _
               Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
               Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "2")


        ' myDt stays Nothing when no case assigns it, as with Prod01 or an unrecognised name, and
        ' then the sub ends without output or message.
        Dim myDt As System.Data.DataTable
        ' myGroupColName and myOrderTxt stay Nothing for reports that do not set them, such as
        ' Gen07 and Prod02, and are passed to ShowExcel that way; Gen01 sets only the group
        ' column.
        Dim myGroupColName As String
        Dim myOrderTxt As String

        ' Both the incoming name and every case label are lowercased, so "GEN01", "Gen01" and
        ' "gen01" select the same report.
        Select Case LCase(parReportName)

            Case LCase("Gen01") ''收文核稿單(進度)
                ' Gen01 is the only case that forwards parWhereTxt; every case passes a literal
                ' "2" rather than parVisaStageFlag.
                myDt = ReportClass.GetGen01DT(parAcmYear, parAcmNoPrv, parAcmNo1, parAcmNo2, parAcpPayYear, parAcpPayNo, _
                                                parAcpPayNo1, parAcmKidNum, parAcmWordNum, Nothing, Nothing, Nothing, Nothing, Nothing, _
                                                parWhereTxt, Nothing, "2")
                myGroupColName = " GroupNo"

            Case LCase("Gen02") ''收文明細資料
                myDt = ReportClass.GetGen02DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, _
                                 parAcmNo1, parAcmKidNum, _
                                 parAcmWordNum, Nothing, Nothing, Nothing, _
                                 Nothing, Nothing, Nothing, Nothing, "2")
                myOrderTxt = "2"

            Case LCase("Gen03") '----核稿單
                myDt = ReportClass.GetGen03DT(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, _
                         parAcpPayNo, parAcmKidNum, parAcmWordNum, Nothing, Nothing, _
                         Nothing, Nothing, Nothing, Nothing, Nothing, "2", False)
                myGroupColName = " GroupNo "
                myOrderTxt = "2"

            Case LCase("Gen06") '--- 未來需做事項登錄檔明細表
                myDt = ReportClass.GetGen06DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, _
                                        parAcmNo1, parAcmKidNum, parAcmWordNum, -1, Nothing, Nothing, Nothing, _
                                        Nothing, Nothing, Nothing, "2")
                myGroupColName = " GroupNo "
                myOrderTxt = "2"

            Case LCase("Gen07") '--- 文件異動申請
                myDt = ReportClass.GetGen07DT(parAcmYear, parAcmKidNum, parAcmWordNum, -1, _
                                        Nothing, Nothing, Nothing, -1, Nothing, Nothing, Nothing, "2", "")

            ' Prod01 runs no query, so it falls through with myDt still Nothing.
            Case LCase("Prod01")

            Case LCase("Prod02")   '----產生該收文核定號或收文案號之晒圖單

                myDt = ReportClass.GetPord02DT(parAcmYear, parAcmKidNum, parAcmWordNum, -1, Nothing, Nothing, Nothing, -1, Nothing, Nothing, Nothing, "2", Nothing)


            Case LCase("Trl01")  '--- 本組業務稽催表
                myDt = ReportClass.GetTrl01DT(parAcmYear, parAcmNoPrv, parAcpPayYear, _
                                        parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                myGroupColName = " GroupNo "
                myOrderTxt = "2"

            Case LCase("Trl02") '-- 業務月份增辦案件數
                myDt = ReportClass.GetTrl02DT(parAcmYear, parAcmNoPrv, parAcpPayYear, _
                                        parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                myGroupColName = " GroupNo "
                myOrderTxt = "2"
        End Select

        ' A Nothing table is skipped silently; only a table with zero rows reaches the not-found
        ' message.
        If Not myDt Is Nothing Then
            If myDt.Rows.Count > 0 Then
                ' The workbook name keeps parReportName exactly as passed, with its casing, plus
                ' ".xls".
                ExcelHelper.ShowExcelObj.ShowExcel(myDt, parReportName & ".xls", myGroupColName, False, Nothing, True, Nothing, 1, 0, myOrderTxt, Nothing, Nothing, Nothing)
            Else
                ' The message tells the user that no data was found to print.
                ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
            End If
        End If

    End Sub

End Class
