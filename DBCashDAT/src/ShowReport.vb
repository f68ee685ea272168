' Builds the cash report Excel downloads. PrintExcel matches the first eight characters of the
' report name, then the first six, ignoring case. It loads a DataTable from CashRptClass or
' ReportCashPay. For the Cash01 and Cash02 families it reshapes that table through RptCash01PayDT
' or RptCash02PayDT before handing it to ExcelHelper.ShowExcelObj.ShowExcel. Cash05 goes through
' RptCash05PayDT instead, which exports two merged tables itself and returns the DataSet that
' PrintExcel passes back. Every other path returns an empty DataSet, and an empty query result
' shows a message through ToolsFun.WebMsgFun instead of exporting.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Public Class ShowReport
    ''' <summary>
    ''' Each branch reads only the arguments it needs, and the rest keep their defaults. A name
    ''' shorter than six characters matches no branch, exports nothing and returns an empty DataSet.
    ''' </summary>
    Public Shared Function PrintExcel(ByVal parReportName As String, ByVal parCsmYear As Integer, _
      Optional ByVal parCsmNo As Integer = -1, _
      Optional ByVal parCashInFlag As String = Nothing, _
      Optional ByVal parSDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
      Optional ByVal parBgtDepNo As String = Nothing, _
      Optional ByVal parWorkUnitNo As String = Nothing, _
      Optional ByVal parPlanCode As String = Nothing, _
      Optional ByVal parOulCode As String = Nothing, _
      Optional ByVal parTableKind As String = "", _
      Optional ByVal parSelectTxt As String = Nothing, _
      Optional ByVal parWhereTxt As String = Nothing, _
      Optional ByVal parOrderTxt As String = Nothing, _
      Optional ByVal parCsmKind As String = "0", _
      Optional ByVal parCreateUser As String = Nothing, _
      Optional ByVal parTableName As String = "", _
      Optional ByVal parCsCode As String = Nothing, _
      Optional ByVal parPayName As String = Nothing, _
      Optional ByVal parAcpSubMemo As String = Nothing, _
      Optional ByVal parStatus As String = Nothing, _
      Optional ByVal parAcmWorkUserNo As String = Nothing, _
      Optional ByVal parAccNo As String = Nothing, _
      Optional ByVal parAcmWordNum As String = Nothing) As Data.DataSet
        Dim dt As New DataTable
        Dim stylePage As String
        ' Stays empty unless an eight-character branch sets it to "1". The six-character branches
        ' reuse whatever value is left, so Cash01-1 reaches the Cash01 branch with "1" while other
        ' Cash01 names carry an empty value.
        Dim dataClass As String = ""
        Dim ds As New Data.DataSet
        ' Without this flag, Cash02-1 and Cash02-2 would also match the generic Cash02 branch
        ' below, which would reload, reshape and export the data a second time.
        Dim exported As Boolean = False

        ' Names matched here also start with Cash01 or Cash02. The six-character Select below
        ' runs for Cash01-1 as well and replaces dt; Cash02-1 and Cash02-2 export here and skip it.
        If parReportName.Length >= 8 Then
            ' Both sides are lower-cased, so "CASH02-1x" is handled exactly like "Cash02-1". The
            ' length check above keeps Substring(0, 8) from throwing.
            Select Case LCase(parReportName.Substring(0, 8))
                Case LCase("Cash01-1")
                    ' Only dataClass = "1" survives from this branch into the Cash01 branch below;
                    ' the table loaded here is not used.
                    dt = CashRptClass.GetCash01DT(parCsmYear, parSDate, parEDate, parCsCode, parBgtDepNo, parWorkUnitNo, parPlanCode, parOulCode, -1, parTableKind, parCsmKind, parCreateUser, parTableName, parPayName, parAcpSubMemo, parStatus, parAcmWorkUserNo)
                    dataClass = "1"
                Case LCase("Cash02-1")
                    dt = CashRptClass.GetCash02DT(parCsmYear, parCsmNo, parCsCode, parReportName)
                    dataClass = "1"
                    exported = True
                    If dt.Rows.Count > 0 Then
                        ' stylePage is never assigned in this method, so every call that passes it
                        ' hands ShowExcel Nothing.
                        ExcelHelper.ShowExcelObj.ShowExcel(dt, parReportName & ".xls", stylePage, True, , True, , , , dataClass)
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If
                Case LCase("Cash02-2")
                    dt = CashRptClass.GetCash02DT(parCsmYear, parCsmNo, parCsCode, parReportName)
                    dataClass = "1"
                    exported = True
                    If dt.Rows.Count > 0 Then
                        ExcelHelper.ShowExcelObj.ShowExcel(dt, parReportName & ".xls", stylePage, True, , True, , , , dataClass)
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If
            End Select
        End If

        If parReportName.Length >= 6 AndAlso Not exported Then
            Select Case LCase(parReportName.Substring(0, 6))
                Case LCase("Cash03")
                    dt = CashRptClass.GetCash03DT(parCsmYear, parCsmNo, parCsmKind)
                Case LCase("Cash04")
                    dt = CashRptClass.GetCash04DT(parCsmYear, parCsmNo, parCsmKind)
                Case LCase("Cash01")
                    ' The raw rows must carry the MyNo, acvMoney, cinMoney, DataKind, csmPayDate
                    ' and other columns that RptCash01PayDT reads and writes.
                    dt = ReportCashPay.GetCash01PayDT(parCsmYear, parCsmKind, parCsCode, _
                    parSDate, parEDate, parTableKind, parBgtDepNo, parWorkUnitNo, _
                    parPlanCode, parOulCode, parPayName, parAcmWorkUserNo, parAcpSubMemo, parStatus, parAcmWordNum)

                    dt = RptCash01PayDT(dt, parSDate, parEDate, parCsmKind, parTableKind)
                    Dim ReportName As String = parReportName
                    ' A table kind of "1" appends "Return" to the file name, so "cash01-02" is
                    ' exported as "cash01-02Return.xls".
                    ReportName += If(parTableKind = "1", "Return", String.Empty)

                    If dt.Rows.Count > 0 Then
                        ' This is an exact, case-sensitive comparison. Only the lower-case name
                        ' "cash01-02" with table kind "1" takes this branch, which passes
                        ' stylePage and the current dataClass. Every other Cash01 name is exported
                        ' with no style page and data class "1".
                        If ReportName = "cash01-02Return" Then
                            ExcelHelper.ShowExcelObj.ShowExcel(dt, ReportName & ".xls", stylePage, True, , True, , , , dataClass)
                        Else
                            ' When the SysKind app setting equals the tested value, only the first
                            ' row's sysOrgName is overwritten before export.
                            Dim SysKind As String = System.Configuration.ConfigurationSettings.AppSettings("SysKind")
                            If SysKind = "RALRITOR" Then
                                dt.Rows(0)("sysOrgName") = "示範公益基金"
                                ExcelHelper.ShowExcelObj.ShowExcel(dt, ReportName & ".xls", , True, , True, , , , "1")
                            Else
                                ExcelHelper.ShowExcelObj.ShowExcel(dt, ReportName & ".xls", , True, , True, , , , "1")
                            End If
                        End If
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If
                Case LCase("Cash02")
                    dt = ReportCashPay.GetCash02PayDT(parCsmYear, parCsmNo, parCsmKind, parCsCode, parOrderTxt)
                    dt = RptCash02PayDT(dt, parCsmKind)

                    '201504修正為整批支付
                    If dt.Rows.Count > 0 Then
                        ' Only the exact name "Cash02" gets an extra header argument built from
                        ' the first reshaped row. It holds the organisation, report title, account
                        ' kind with list number, and period text, one per line, all from columns
                        ' filled by RptCash02PayDT.
                        If parReportName = "Cash02" Then
                            ExcelHelper.ShowExcelObj.ShowExcel(dt, parReportName & ".xls", stylePage, True, , True, , , , dataClass, , , dt.Rows(0)("sysOrgName").ToString + vbCrLf + dt.Rows(0)("RptName").ToString + vbCrLf + "帳戶：" + dt.Rows(0)("csmKind").ToString + "　　　支用清單編號:" + dt.Rows(0)("清單編號").ToString + vbCrLf + dt.Rows(0)("列印區間").ToString)
                        Else
                            ExcelHelper.ShowExcelObj.ShowExcel(dt, parReportName & ".xls", stylePage, True, , True, , , , dataClass)
                        End If
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If
                Case LCase("Cash05")
                    ' Cash05 reuses the Cash02 list query with no ordering text. RptCash05PayDT
                    ' both exports and returns the DataSet, and that DataSet becomes this method's
                    ' result.
                    dt = ReportCashPay.GetCash02PayDT(parCsmYear, parCsmNo, parCsmKind, parCsCode, Nothing)
                    If dt.Rows.Count > 0 Then
                        ds = RptCash05PayDT(parReportName, dt, parAccNo)
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If
                Case LCase("TrCash")
                    dt = CashRptClass.GetTrCashDT(parCsmYear, parCsmNo, parCsCode)
                    dataClass = "1"
                    If dt.Rows.Count > 0 Then
                        ExcelHelper.ShowExcelObj.ShowExcel(dt, parReportName & ".xls", stylePage, True, , True, , , , dataClass)
                    Else
                        ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                    End If

            End Select
        End If


        ' Only the Cash05 path fills ds. Other branches return the empty DataSet created above, so
        ' the result does not tell a caller whether a file was produced.
        Return ds
    End Function

    ''' <summary>
    ''' Reshapes raw Cash01 rows into display columns, one output row per input row in input order.
    ''' It writes a position number into the input's MyNo column, so dt is modified in place and
    ''' must have that column writable. The running expense and income totals come from dt.Compute
    ''' over the rows numbered so far.
    ''' </summary>
    Public Shared Function RptCash01PayDT(ByVal dt As DataTable, ByVal parSDate As String, ByVal parEDate As String, ByVal cskKind As String, ByVal parTableKind As String) As DataTable
        Dim dtNew As New DataTable

        dtNew.Columns.Add("sysOrgName")
        dtNew.Columns.Add("列印區間")
        dtNew.Columns.Add("年度")
        dtNew.Columns.Add("月")
        dtNew.Columns.Add("日")
        dtNew.Columns.Add("憑證編號")
        dtNew.Columns.Add("科目")
        dtNew.Columns.Add("受款人")
        dtNew.Columns.Add("摘要")
        dtNew.Columns.Add("支出")
        dtNew.Columns.Add("收入")
        dtNew.Columns.Add("餘額")
        dtNew.Columns.Add("DataKind")
        dtNew.Columns.Add("DataKindName")
        dtNew.Columns.Add("RptName")
        dtNew.Columns.Add("動支編號")
        '20170519 增加 付款日期月日
        dtNew.Columns.Add("付款日期-月")
        dtNew.Columns.Add("付款日期-日")
        Dim row As DataRow
        Dim Total2 As Decimal = 0, Total3 As Decimal = 0, pages As Decimal = 0
        Dim acvMoney1 As Decimal = 0, cinMoney1 As Decimal = 0
        Dim nowpages As Integer = 0
        Dim DateStr As String = ""
        Dim sDate As Date, eDate As Date
        Dim fundsOutlayYear As Integer = 0
        Dim BigNO As Boolean = False
        ' If the text does not parse, the date stays at Date's default of year 1, which the text
        ' below would print as year -1910.
        If Not String.IsNullOrEmpty(parSDate) Then Date.TryParse(parSDate, sDate)
        If Not String.IsNullOrEmpty(parEDate) Then Date.TryParse(parEDate, eDate)
        ' The year is shifted by subtracting 1911, so 2015-03-07 prints as "104 年 03 月 07 日 起".
        ' With only an end date given, the text starts at "至".
        If Not String.IsNullOrEmpty(parSDate) Then DateStr = (Year(sDate) - 1911).ToString + " 年 " + Month(sDate).ToString("00") + " 月 " + Microsoft.VisualBasic.Day(sDate).ToString("00") + " 日 起"
        If Not String.IsNullOrEmpty(parEDate) Then DateStr += "至 " + (Year(eDate) - 1911).ToString + " 年 " + Month(eDate).ToString("00") + " 月 " + Microsoft.VisualBasic.Day(eDate).ToString("00") + " 日"
        For Each x As DataRow In dt.Rows '從資料集取值                

            ' MyNo is set from the row's position, index plus one, whatever value the query
            ' returned.
            nowpages = dt.Rows.IndexOf(x) + 1 '目前筆數
            x("MyNo") = nowpages


            ' A value that fails to parse, such as DBNull with its empty text, leaves the amount
            ' at 0 for the 支出 and 收入 columns only. The running sums below come from Compute.
            Decimal.TryParse(x("acvMoney").ToString(), acvMoney1)
            Decimal.TryParse(x("cinMoney").ToString(), cinMoney1)
            ' Because MyNo is assigned in order, the filter sums row 1 through the current row.
            ' For example, expenses of 100 then 50 with income of 500 then 0 give totals of
            ' 100/500 after row 1 and 150/500 after row 2.
            Total2 = dt.Compute("SUM(acvMoney)", "MyNo>0 AND MyNo<=" & nowpages)
            Total3 = dt.Compute("SUM(cinMoney)", "MyNo>0 AND MyNo<=" & nowpages)

            row = dtNew.NewRow
            row("sysOrgName") = x("sysOrgName")
            row("列印區間") = DateStr
            ' DataKind "1" rows show only the year, with blank month, day and voucher number. Such
            ' a row also turns BigNO on for every later row.
            If x("DataKind").ToString = "1" Then
                row("年度") = x("cYear")
                row("月") = ""
                row("日") = ""
                row("憑證編號") = ""
                BigNO = True
            Else
                row("年度") = x("cYear")
                row("月") = x("cMonth")
                row("日") = x("cDay")
                '2014/4/14 調整Return的憑證編號跟著+1
                If BigNO = True Then nowpages -= 1
                ' Once BigNO is set, each later voucher number is the position minus one. If a
                ' DataKind "1" row comes first, the next row is numbered 1. The shift stays at one
                ' however many DataKind "1" rows appear.
                row("憑證編號") = nowpages
            End If

            '2016-01-28 科目代號改成新代號
            Int32.TryParse(x("acvOutlayYear").ToString, fundsOutlayYear)
            '2016-01-25 傳入fundsOutlayYear處理當年或去年度計畫科目資料
            row("科目") = ActReports.DAT.ReportProd_DALRIVIK.GetPordRptPlanName(fundsOutlayYear, x.Field(Of String)("acvPlanCode"), New List(Of Integer)({-2, 99}), "-") _
                        & IIf(x.Field(Of String)("acvPlanCode") <> "", "-", "") _
                        & x.Field(Of String)("oulOutlayName")

            row("受款人") = x("csmPayName")
            row("摘要") = x("csmPayMemo")
            ' "#,0" adds thousands separators and rounds to whole units, so 12345.6 prints as
            ' "12,346".
            row("支出") = acvMoney1.ToString("#,0")
            row("收入") = cinMoney1.ToString("#,0")
            '餘額計算顯示

            If cskKind = "0" And parTableKind = "0" Then
                ' The balance is income minus expense so far, 500 - 150 = 350 in the example
                ' above. It is left empty unless both cskKind and parTableKind are "0".
                row("餘額") = Decimal.Subtract(Total3, Total2).ToString("#,0")
            End If

            row("DataKind") = x("DataKind")
            row("DataKindName") = x("DataKindName")
            ' Account kind "0" gets one title prefix, and any other value gets the
            ' electronic-payment prefix.
            row("RptName") = IIf(cskKind = "0", "零用金", "電子支付") & "備查簿"
            row("動支編號") = x("acmWordNum")
            Dim tmpDate As Date = Nothing
            ' Month and day are stored as plain integers without padding. Both stay empty when
            ' csmPayDate is blank or unparseable.
            If Not String.IsNullOrEmpty(x("csmPayDate").ToString) AndAlso Date.TryParse(x("csmPayDate").ToString, tmpDate) Then
                row("付款日期-月") = tmpDate.Month
                row("付款日期-日") = tmpDate.Day
            End If

            dtNew.Rows.Add(row)
        Next
        Return dtNew
    End Function


    '201504增加清單撥款
    Private Shared Function RptCash02PayDT(ByVal dt As DataTable, ByVal cskKind As String)
        ' Has no declared return type, so it returns Object and the caller's assignment to dt
        ' relies on late binding. An empty input returns this column-only table, so the caller's
        ' row-count check sees zero.
        Dim dtNew As New DataTable

        dtNew.Columns.Add("sysOrgName")
        dtNew.Columns.Add("列印區間")
        dtNew.Columns.Add("清單編號")
        dtNew.Columns.Add("申請日期")
        dtNew.Columns.Add("領用日期")
        dtNew.Columns.Add("科目代碼")
        dtNew.Columns.Add("科目")
        dtNew.Columns.Add("受款人")
        dtNew.Columns.Add("摘要")
        dtNew.Columns.Add("單據張數")
        dtNew.Columns.Add("金額")
        dtNew.Columns.Add("上期結存數")
        dtNew.Columns.Add("本期收入數")
        dtNew.Columns.Add("本期支出數")
        dtNew.Columns.Add("本期結存數")
        dtNew.Columns.Add("RptName")
        dtNew.Columns.Add("csmKind")
        dtNew.Columns.Add("acmWordNum")

        If dt.Rows.Count = 0 Then Return dtNew

        Dim sDate As Date, eDate As Date
        Dim DateStr As String = ""
        Dim FundsDate As Date
        Dim LastMoney As Decimal = 0, PayMoney As Decimal = 0, CurMoney As Decimal = 0, TmpMoney As Decimal = 0, CinMoney As Decimal = 0
        Dim row As DataRow
        Dim fundsOutLayYear As Integer = 0
        '計算期間
        Date.TryParse(dt.Rows(0)("csmSDate").ToString, sDate)
        ' The period comes from the first row only and uses the same year shift as RptCash01PayDT.
        Date.TryParse(dt.Rows(0)("csmEDate").ToString, eDate)
        DateStr = (Year(sDate) - 1911).ToString + " 年 " + Month(sDate).ToString("00") + " 月 " + Microsoft.VisualBasic.Day(sDate).ToString("00") + " 日 起"
        DateStr += "至 " + (Year(eDate) - 1911).ToString + " 年 " + Month(eDate).ToString("00") + " 月 " + Microsoft.VisualBasic.Day(eDate).ToString("00") + " 日"
        '計算上期結存
        Decimal.TryParse(dt.Rows(0)("PreMoney").ToString, PayMoney)
        Decimal.TryParse(dt.Rows(0)("PreTotalPay").ToString, TmpMoney)
        ' The opening balance is PreMoney minus PreTotalPay from the first row, for example 10000
        ' - 3000 = 7000.
        LastMoney = Decimal.Subtract(PayMoney, TmpMoney)
        '計算本期收入
        Decimal.TryParse(dt.Rows(0)("InMoney").ToString, CinMoney)
        '計算本期支出
        CurMoney = dt.Compute("SUM(acvMoney)", "")
        '計算本期結存
        TmpMoney = Decimal.Add(LastMoney, CinMoney)
        ' The closing balance is opening + InMoney - the sum of acvMoney over all rows, for
        ' example 7000 + 2000 - 1500 = 7500. All four summary figures are copied unchanged into
        ' every output row.
        PayMoney = Decimal.Subtract(TmpMoney, CurMoney)
        For Each x As DataRow In dt.Rows
            row = dtNew.NewRow
            row("sysOrgName") = x("sysOrgName")
            row("列印區間") = DateStr
            ' Uses cnOrderBatchNo, falling back to csmBatchNo when it is empty or DBNull.
            row("清單編號") = If(Not String.IsNullOrEmpty(x("cnOrderBatchNo").ToString), x("cnOrderBatchNo").ToString, x("csmBatchNo").ToString)
            ' The application date appears only on the first output row and is taken from the
            ' period start, not from the row itself.
            If dt.Rows.IndexOf(x) = 0 Then
                row("申請日期") = (Year(sDate) - 1911).ToString + "/" + Month(sDate).ToString("00") + "/" + Microsoft.VisualBasic.Day(sDate).ToString("00")
            Else
                row("申請日期") = ""
            End If
            ' Prints like "104/03/07", and rows with an empty 支付日期 get a blank.
            If x("支付日期").ToString.Length > 0 Then
                Date.TryParse(x("支付日期").ToString, FundsDate)
                row("領用日期") = (Year(FundsDate) - 1911).ToString + "/" + Month(FundsDate).ToString("00") + "/" + Microsoft.VisualBasic.Day(FundsDate).ToString("00")
            Else
                row("領用日期") = ""
            End If

            '2016-01-28 科目代號改成新代號
            Int32.TryParse(x("acvOutlayYear").ToString, fundsOutLayYear)
            ' Gives the plan code alone, or plan-outlay when a plan code exists, so "A1" with
            ' "210" becomes "A1-210".
            row("科目代碼") = x("acvPlanCode").ToString & If(Not String.IsNullOrEmpty(x("acvPlanCode").ToString), "-" & x("acvOutlayCode").ToString, String.Empty)

            ' The separator is added only for a non-empty acvPlanCode. A null code compares equal
            ' to "" in Visual Basic, so it gets no separator either.
            row("科目") = ActReports.DAT.ReportProd_DALRIVIK.GetPordRptPlanName(fundsOutLayYear, x.Field(Of String)("acvPlanCode"), New List(Of Integer)({-2, 99}), "-") _
                        & IIf(x.Field(Of String)("acvPlanCode") <> "", "-", "") _
                        & x.Field(Of String)("oulOutlayName")
            row("受款人") = x("csmPayName")
            row("摘要") = x("csmPayMemo")
            row("單據張數") = x("csmPayCnt") '這好像是請款張數??
            row("金額") = x("acvMoney")
            row("上期結存數") = LastMoney.ToString("#,0")
            row("本期收入數") = CinMoney.ToString("#,0")
            row("本期支出數") = CurMoney.ToString("#,0")
            row("本期結存數") = PayMoney.ToString("#,0")
            ' Kinds "0" and "3" have their own titles, and any other kind falls back to the
            ' electronic-payment titles.
            If cskKind = "0" Then
                row("RptName") = "零用金支用清單"
                row("csmKind") = "零用金"
            Else
                If cskKind = "3" Then
                    row("RptName") = "差旅整批清單"
                    row("csmKind") = "差旅整批"
                Else
                    row("RptName") = "電子支付清單"
                    row("csmKind") = "電子支付"
                End If
            End If
            row("acmWordNum") = x("acmWordNum")
            dtNew.Rows.Add(row)
        Next
        Return dtNew
    End Function
    '201804電子支付匯款清單
    Private Shared Function RptCash05PayDT(ByVal RptName As String, ByVal dt As DataTable, ByVal AccNo As String) As DataSet

        '傳入的dt一定只會有一筆
        '產生動態表格RptDT,儲存年月資訊
        Dim RptDT As New DataTable
        ' The detail table gets one row per input row plus a closing subtotal row. A second
        ' account table carries the total written out in words. Both tables are merged, exported
        ' and returned to PrintExcel.
        RptDT.Columns.Add("年度")
        RptDT.Columns.Add("月份")
        RptDT.Columns.Add("年度月份")
        RptDT.Columns.Add("電子支付日期")
        RptDT.Columns.Add("訂單代碼")
        RptDT.Columns.Add("分支計劃")
        RptDT.Columns.Add("用途別科目")
        RptDT.Columns.Add("受款人")
        RptDT.Columns.Add("摘要")
        RptDT.Columns.Add("金額")
        RptDT.Columns.Add("sysOrgName")
        Dim row As DataRow
        Dim FundsDate As Date
        '依據年月順序帶入資料
        For Each x As DataRow In dt.Rows
            row = RptDT.NewRow
            row("年度") = x("cYear")
            row("月份") = x("cMonth")
            row("年度月份") = x("cYear").ToString & "年" & x("cMonth").ToString & "月份"
            '電子支付
            '支付日期
            Date.TryParse(x("支付日期").ToString, FundsDate)
            ' FundsDate is declared outside the loop, so an empty or unparseable 支付日期 keeps the
            ' previous row's date, or the default on the first row. Dates print like "104.03.07".
            row("電子支付日期") = (Year(FundsDate) - 1911).ToString + "." + Month(FundsDate).ToString("00") + "." + Microsoft.VisualBasic.Day(FundsDate).ToString("00")
            '訂單代碼
            row("訂單代碼") = x("acpEtcPayWordNum")
            row("分支計劃") = x("plnPlanName")
            row("用途別科目") = x("acvOutlayCode") + "-" + x("oulOutlayName")
            row("受款人") = x("csmPayName")
            row("摘要") = x("csmPayMemo")
            row("金額") = x("acvMoney")
            row("sysOrgName") = x("sysOrgName")
            RptDT.Rows.Add(row)
        Next

        Dim TotalMoney As Double = 0
        ' The sum is parsed from its text, so an all-null column (DBNull, empty text) gives 0
        ' instead of failing.
        Double.TryParse(dt.Compute("SUM(acvMoney)", "").ToString, TotalMoney)
        row = RptDT.NewRow
        ' The subtotal row fills only 摘要 and 金額, and its label uses the first row's month.
        row("摘要") = dt.Rows(0)("cMonth").ToString + "月小計"
        row("金額") = TotalMoney
        RptDT.Rows.Add(row)

        '產生帳戶資訊表
        Dim RptDT2 As New DataTable
        ' Loads the account row for AccNo. The added columns copy that first row's fields under
        ' the report's column names.
        RptDT2 = cashAccNo.SelectCashAccNoDT(Nothing, AccNo)
        RptDT2.Columns.Add("戶名")
        RptDT2.Columns.Add("匯款帳號")
        RptDT2.Columns.Add("銀行")
        RptDT2.Columns.Add("代號")
        RptDT2.Columns.Add("地址")
        RptDT2.Columns.Add("總計")
        RptDT2.Columns.Add("銀行代號地址")
        If RptDT2.Rows.Count > 0 Then
            RptDT2.Rows(0)("戶名") = RptDT2.Rows(0)("accountName")
            RptDT2.Rows(0)("匯款帳號") = RptDT2.Rows(0)("accountNo")
            RptDT2.Rows(0)("銀行") = RptDT2.Rows(0)("accBankName")
            RptDT2.Rows(0)("代號") = RptDT2.Rows(0)("accCustCode")
            RptDT2.Rows(0)("地址") = RptDT2.Rows(0)("accountAddr")
            '增加總計
            RptDT2.Rows(0)("總計") = DB.ActReports.DAT.ReportFun.WNumToChtNum(TotalMoney) + "整"
            RptDT2.Rows(0)("銀行代號地址") = RptDT2.Rows(0)("accBankName").ToString + "《代號：" + RptDT2.Rows(0)("accCustCode").ToString + "，地址：" + RptDT2.Rows(0)("accountAddr").ToString + "》"
        Else
            '說明帳戶資料檔沒有資料
            Dim newrow As DataRow = RptDT2.NewRow
            ' With no account row, a row holding only the total is added so the export still shows
            ' the amount.
            newrow("總計") = DB.ActReports.DAT.ReportFun.WNumToChtNum(TotalMoney) + "整"
            RptDT2.Rows.Add(newrow)
        End If
        '合併資料表
        Dim ds As New DataSet
        ' Copies both tables into the DataSet that is exported below and returned.
        ds.Merge(RptDT)
        ds.Merge(RptDT2)

        ExcelHelper.ShowExcelObj.ShowExcel(ds, RptName & ".xls", , True, , True, , , , "1", , True)

        Return ds
    End Function


End Class
