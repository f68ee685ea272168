' Builds the DataTables that the cash report pages bind to, using rows fetched through
' ReportCash1. GetCash01DT, GetCash03DT and GetCash04DT hand back ReportCash1's result unchanged.
' GetCash02DT and GetTrCashDT reshape each fetched row into a fixed 18-column table. For each row
' they indent the plan name by level, pick a report title from csmKind, work out the money columns
' and stamp a page label. The two reshaping methods differ only in the title for non-"1" kinds,
' the batch-number source column and whether a report name is passed on.
Imports System.Data.SqlClient
Public Class CashRptClass
    ''' <summary>
    ''' ReportCash1.aspx>會使用
    ''' </summary>
    Public Shared Function GetCash01DT(ByVal parCsmYear As Integer, ByVal parSDate As String, ByVal parEDate As String, ByVal parCsCode As String, _
                                       Optional ByVal parBgtDepNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
                                       Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parBatNo As Integer = -1, _
                                       Optional ByVal parTableKind As String = "", Optional ByVal parCsmKind As String = "0", Optional ByVal parCreateUser As String = Nothing, _
                                       Optional ByVal parTableName As String = "", Optional ByVal parPayName As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, _
                                       Optional ByVal parStatus As String = Nothing, Optional ByVal parAcmWorkUserNo As String = Nothing) As DataTable
        ' Every filter is forwarded exactly as received, including defaults such as -1 for the
        ' batch number and Nothing for unused text filters, and the table comes back unmodified.
        Dim tmpDT As DataTable = ReportCash1.GetCash01DT(parCsmYear, parSDate, parEDate, parCsCode, parBgtDepNo, parWorkUnitNo, _
                                                         parPlanCode, parOulCode, parBatNo, parTableKind, parCsmKind, parCreateUser, _
                                                         parTableName, parPayName, parAcpSubMemo, parStatus, parAcmWorkUserNo)
        For i As Integer = 0 To tmpDT.Rows.Count - 1
        Next
        Return tmpDT
    End Function

    Public Shared Function GetCash02DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsCode As String, Optional ByVal parReportName As String = "") As DataTable

        ' The fourth argument is fixed at "0". Only the report name varies with the caller.
        Dim tmpDT As DataTable = ReportCash1.GetCash02editDT(parCsmYear, parCsmNo, parCsCode, "0", parReportName)

        ' Every column except csmBatchNo is added without a type and so holds strings. Rows below
        ' are filled by column index, so the Columns.Add order must match the drOU(0)–drOU(17)
        ' assignments.
        Dim tmpOutDT As New DataTable
        Dim tmpSpaceCnt As Integer = 0
        tmpOutDT.Columns.Add("cYear")
        tmpOutDT.Columns.Add("cMonth")
        tmpOutDT.Columns.Add("cDay")
        tmpOutDT.Columns.Add("planName")
        tmpOutDT.Columns.Add("acvMemo")
        tmpOutDT.Columns.Add("acpPayCnt")
        tmpOutDT.Columns.Add("acvMoney")
        tmpOutDT.Columns.Add("acmWordNum")
        tmpOutDT.Columns.Add("DeptTitle")
        tmpOutDT.Columns.Add("RptTitle")
        tmpOutDT.Columns.Add("CDate")
        tmpOutDT.Columns.Add("PreMoney")
        tmpOutDT.Columns.Add("InMoney")
        tmpOutDT.Columns.Add("OutMoney")
        tmpOutDT.Columns.Add("LastMoney")
        tmpOutDT.Columns.Add("PageCnt")
        tmpOutDT.Columns.Add("csmNo")
        tmpOutDT.Columns.Add(New System.Data.DataColumn("csmBatchNo", GetType(String)))

        ' With no fetched rows the method returns the empty 18-column table, so a bound report
        ' still finds its columns.
        If tmpDT.Rows.Count > 0 Then
            Dim drOU As DataRow
            Dim tmpSpaceCode As Integer = -1
            Dim tmpSpace As String = ""
            Dim tmpKind As String = ""

            ' The 34-rows-per-page figure only feeds the page label in column 15. It does not
            ' split the table.
            Dim tmpByPageCnt As Integer = 34    '每頁筆數
            Dim tmpRowCount As Integer = tmpDT.Rows.Count
            ' The total page count is the row count rounded up to whole pages. For example, 70
            ' rows give 70 \ 34 = 2, and the remainder 2 adds one more, so there are 3 pages. 68
            ' rows give exactly 2.
            Dim tmpMPage As Integer = tmpRowCount \ tmpByPageCnt + IIf((tmpRowCount Mod tmpByPageCnt) > 0, 1, 0)

            '2012/11/30 將"經費科目(planName)"顯示時，依照會計科目下幾階層，依序增加空白
            For i As Integer = 0 To tmpDT.Rows.Count - 1
                drOU = tmpOutDT.NewRow
                ' SpaceCnt and csmKind are converted directly, without the & "" guard used on the
                ' other fields, so a DBNull in either column raises a conversion error.
                tmpSpaceCode = tmpDT.Rows(i)("SpaceCnt")
                tmpKind = tmpDT.Rows(i)("csmKind")

                ' Each accounting level adds two spaces before the plan name, for levels 0 through
                ' 4. For example, level 3 gives six leading spaces.
                Select Case tmpSpaceCode
                    Case 0
                        tmpSpace = ""
                    Case 1
                        tmpSpace = "  "
                    Case 2
                        tmpSpace = "    "
                    Case 3
                        tmpSpace = "      "
                    Case 4
                        tmpSpace = "        "
                End Select
                ' Appending "" turns a DBNull field into an empty string instead of failing the
                ' assignment.
                drOU(0) = tmpDT.Rows(i)("cYear") & ""
                drOU(1) = tmpDT.Rows(i)("cMonth") & ""
                drOU(2) = tmpDT.Rows(i)("cDay") & ""
                drOU(3) = tmpSpace + tmpDT.Rows(i)("planName") & ""
                drOU(4) = tmpDT.Rows(i)("acvMemo") & ""
                drOU(5) = tmpDT.Rows(i)("acpPayCnt") & ""
                drOU(6) = tmpDT.Rows(i)("acvMoney") & ""
                drOU(7) = tmpDT.Rows(i)("acmWordNum") & ""
                drOU(8) = tmpDT.Rows(i)("DeptTitle") & ""
                ' For kind "1" the balance columns are zeroed, and only the total outflow is
                ' shown.
                If tmpKind = "1" Then
                    drOU(9) = "電子支付清單"
                    drOU(11) = 0
                    drOU(12) = 0
                    drOU(13) = Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                    drOU(14) = 0
                Else
                    drOU(9) = "零用金支用清單"
                    ' The opening balance is the prior amount minus what was already paid against
                    ' it. Val turns an empty or non-numeric field into 0.
                    drOU(11) = Val(tmpDT.Rows(i)("PreMoney") & "") - Val(tmpDT.Rows(i)("PreTotalPay") & "")
                    drOU(12) = Val(tmpDT.Rows(i)("InMoney") & "")
                    drOU(13) = Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                    ' The closing balance is the opening balance plus inflow minus outflow. With
                    ' PreMoney 1000, PreTotalPay 300, InMoney 200 and TotalOutMoney 150, it is 700
                    ' + 200 − 150 = 750.
                    drOU(14) = Val(tmpDT.Rows(i)("PreMoney") & "") - Val(tmpDT.Rows(i)("PreTotalPay") & "") + Val(tmpDT.Rows(i)("InMoney") & "") - Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                End If

                drOU(10) = tmpDT.Rows(i)("CDate") & ""
                ' Integer division gives the page of this row. Row index 34 with 70 rows gives 34
                ' \ 34 + 1 = 2, labelled as page 2 of 3, while indexes 0–33 fall on page 1.
                drOU(15) = "第" & (i \ tmpByPageCnt + 1) & "/" & tmpMPage & "頁"
                drOU(16) = tmpDT.Rows(i)("csmNo") & ""
                drOU(17) = tmpDT.Rows(i)("csmBatchNo") & ""

                tmpOutDT.Rows.Add(drOU)
            Next
        End If
        Return tmpOutDT

    End Function

    ''' <summary>
    ''' This method follows the same reshaping as GetCash02DT. It always passes an empty report
    ''' name, uses a different title for non-"1" kinds and takes the batch number from
    ''' cnOrderBatchNo.
    ''' </summary>
    Public Shared Function GetTrCashDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsCode As String) As DataTable

        Dim tmpDT As DataTable = ReportCash1.GetCash02editDT(parCsmYear, parCsmNo, parCsCode, "0", "")

        Dim tmpOutDT As New DataTable
        Dim tmpSpaceCnt As Integer = 0
        tmpOutDT.Columns.Add("cYear")
        tmpOutDT.Columns.Add("cMonth")
        tmpOutDT.Columns.Add("cDay")
        tmpOutDT.Columns.Add("planName")
        tmpOutDT.Columns.Add("acvMemo")
        tmpOutDT.Columns.Add("acpPayCnt")
        tmpOutDT.Columns.Add("acvMoney")
        tmpOutDT.Columns.Add("acmWordNum")
        tmpOutDT.Columns.Add("DeptTitle")
        tmpOutDT.Columns.Add("RptTitle")
        tmpOutDT.Columns.Add("CDate")
        tmpOutDT.Columns.Add("PreMoney")
        tmpOutDT.Columns.Add("InMoney")
        tmpOutDT.Columns.Add("OutMoney")
        tmpOutDT.Columns.Add("LastMoney")
        tmpOutDT.Columns.Add("PageCnt")
        tmpOutDT.Columns.Add("csmNo")
        tmpOutDT.Columns.Add(New System.Data.DataColumn("csmBatchNo", GetType(String)))

        If tmpDT.Rows.Count > 0 Then
            Dim drOU As DataRow
            Dim tmpSpaceCode As Integer = -1
            Dim tmpSpace As String = ""
            Dim tmpKind As String = ""

            Dim tmpByPageCnt As Integer = 34    '每頁筆數
            Dim tmpRowCount As Integer = tmpDT.Rows.Count
            Dim tmpMPage As Integer = tmpRowCount \ tmpByPageCnt + IIf((tmpRowCount Mod tmpByPageCnt) > 0, 1, 0)

            '2012/11/30 將"經費科目(planName)"顯示時，依照會計科目下幾階層，依序增加空白
            For i As Integer = 0 To tmpDT.Rows.Count - 1
                drOU = tmpOutDT.NewRow
                tmpSpaceCode = tmpDT.Rows(i)("SpaceCnt")
                tmpKind = tmpDT.Rows(i)("csmKind")

                Select Case tmpSpaceCode
                    Case 0
                        tmpSpace = ""
                    Case 1
                        tmpSpace = "  "
                    Case 2
                        tmpSpace = "    "
                    Case 3
                        tmpSpace = "      "
                    Case 4
                        tmpSpace = "        "
                End Select
                drOU(0) = tmpDT.Rows(i)("cYear") & ""
                drOU(1) = tmpDT.Rows(i)("cMonth") & ""
                drOU(2) = tmpDT.Rows(i)("cDay") & ""
                drOU(3) = tmpSpace + tmpDT.Rows(i)("planName") & ""
                drOU(4) = tmpDT.Rows(i)("acvMemo") & ""
                drOU(5) = tmpDT.Rows(i)("acpPayCnt") & ""
                drOU(6) = tmpDT.Rows(i)("acvMoney") & ""
                drOU(7) = tmpDT.Rows(i)("acmWordNum") & ""
                drOU(8) = tmpDT.Rows(i)("DeptTitle") & ""
                If tmpKind = "1" Then
                    drOU(9) = "電子支付清單"
                    drOU(11) = 0
                    drOU(12) = 0
                    drOU(13) = Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                    drOU(14) = 0
                Else
                    ' This title is the only text that differs from GetCash02DT for non-"1" kinds.
                    ' The balance formulas are identical.
                    drOU(9) = "差旅整批清單"
                    drOU(11) = Val(tmpDT.Rows(i)("PreMoney") & "") - Val(tmpDT.Rows(i)("PreTotalPay") & "")
                    drOU(12) = Val(tmpDT.Rows(i)("InMoney") & "")
                    drOU(13) = Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                    drOU(14) = Val(tmpDT.Rows(i)("PreMoney") & "") - Val(tmpDT.Rows(i)("PreTotalPay") & "") + Val(tmpDT.Rows(i)("InMoney") & "") - Val(tmpDT.Rows(i)("TotalOutMoney") & "")
                End If

                drOU(10) = tmpDT.Rows(i)("CDate") & ""
                drOU(15) = "第" & (i \ tmpByPageCnt + 1) & "/" & tmpMPage & "頁"
                drOU(16) = tmpDT.Rows(i)("csmNo") & ""
                ' Column 17 is still named csmBatchNo, but here it is filled from the
                ' cnOrderBatchNo field of the fetched row.
                drOU(17) = tmpDT.Rows(i)("cnOrderBatchNo") & ""

                tmpOutDT.Rows.Add(drOU)
            Next
        End If
        Return tmpOutDT

    End Function

    ''' <summary>
    ''' ReportCash3.aspx>會使用
    ''' </summary>
    Public Shared Function GetCash03DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parCsmKind As String = "0") As DataTable
        ' The fetched table is returned as is. The csmKind filter defaults to "0" when the caller
        ' omits it.
        Dim tmpDT As DataTable = ReportCash1.GetCash03DT(parCsmYear, parCsmNo, parCsmKind)
        Dim tmpChaCode As String = ""
        For i As Integer = 0 To tmpDT.Rows.Count - 1
        Next
        Return tmpDT

    End Function

    ''' <summary>
    ''' ReportCash4.aspx>會使用
    ''' </summary>
    Public Shared Function GetCash04DT(ByVal csmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parCsmKind As String = Nothing) As DataTable

        ' The call forwards straight to ReportCash1. Here an omitted csmKind is passed on as
        ' Nothing rather than "0".
        Return ReportCash1.GetCash04DT(csmYear, parCsmNo, parCsmKind)

    End Function

End Class
