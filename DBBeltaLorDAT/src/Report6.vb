' Builds the report table that ShowRpt06 returns for one year, from a grouped SQL query followed
' by a pass that inserts subtotal and total rows. GetRpt06DT runs one batch. It stages
' RelActEntrustDtl and ficEntrustData rows in #TempReport6 and reads the pay-detail table named by
' ReportFun.CreatePayDetailTmpDT. Matching staged rows override names, memos and dates, and the
' result is grouped by word number, 廠商, 摘要 and the flag columns. ShowRpt06 re-sorts those rows by
' budget year and plan, looks each plan up on its own connection, and copies them into a fixed
' String-column table with plan subtotals, budget-year totals and one grand total.
' UpdateCodReportMemo stores the year's numbered memo text under report code '06', which
' GetRpt06DT reads back as FootMemo; GetAllMemoDT returns the same text as a one-row table, and
' GetRpt06DTV1 is a private variant of the query that uses numbered memo references.
Option Explicit On

Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports ToolsFun
Imports ToolsFun.WebDateFun

''' <summary>
''' Report6 keeps no fields and every member is Shared, so calls share nothing but the database rows
''' and temp tables they touch. ShowRpt06 depends on GetRpt06DT returning the column names it reads:
''' acmBgtYear, 工作計畫, 廠商, acvPlanCode, acvOutlayYear, the money columns and the flag columns.
''' </summary>
Public Class Report6
    ''' <summary>
    ''' Returns a table with the fixed columns built below rather than the query's own columns.
    ''' acmYear is passed to GetRpt06DT, feeds every GetBudgetVal call and fills the DataDate label,
    ''' so a caller that leaves it at its default of 0 gets year 0 in all three places. For the
    ''' String filters passed on, Nothing and an empty string both mean no filter in GetRpt06DT,
    ''' because VB string comparison treats them as equal.
    ''' </summary>
    Public Shared Function ShowRpt06(Optional ByVal GroupOrder As String = Nothing _
        , Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
        , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acmTeaCode As String = Nothing _
        , Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing _
        , Optional ByVal acvAccKind As String = Nothing _
        , Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing _
        , Optional ByVal acvBizCode As String = Nothing _
        , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
        , Optional ByVal acmWorkUserNo As String = Nothing _
        , Optional ByVal acmMemo As String = Nothing _
        , Optional ByVal acmPayName As String = Nothing _
        , Optional ByVal acmWordNum As String = Nothing _
        , Optional ByVal acmProdCaseNum As String = Nothing _
        , Optional ByVal ChkV2Flag As Boolean = Nothing, Optional ByVal ChkV2ResFlag As Boolean = Nothing _
        , Optional ByVal ChkPrePayFlag As Boolean = Nothing, Optional ByVal ChkNoFinalFlag As Boolean = Nothing _
        , Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1 _
        , Optional ByVal Filter As String = Nothing _
        , Optional ByVal parPayName As String = Nothing _
        , Optional ByVal parPassFlag As String = Nothing _
        , Optional ByVal parTmpTableName As String = Nothing _
        , Optional ByVal parAcvExchNoFlag As String = Nothing _
        ) As DataTable
        Dim DT As New DataTable
        Dim I As Integer
        ' i2 numbers every written row in write order, whether detail, subtotal or total, so
        ' DataNo is unique and increasing across the whole result; the empty-input placeholder row
        ' is the one row that gets no DataNo.
        Dim i2 As Integer = 0
        ' This connection is opened before the Try, serves every per-row plan lookup in the loop,
        ' and is closed in the Finally whether or not the loop throws.
        Dim cn As SqlConnection = MsDbFun.NewConn
        cn.Open()
        Try

        Dim SDate As String
        Dim EDate As String

        SDate = WebDateFun.StrToDate(SDateStr)
        EDate = WebDateFun.StrToDate(EDateStr)

        ' Arguments up to SelectField are positional and must keep GetRpt06DT's parameter order:
        ' acmWordNum lands in parAcmWordNum there, while acmWorkUserNo reaches parAcmWorkUserNo by
        ' name.
        DT = GetRpt06DT(EDateStr, SDateStr, acmYear, acvOutlayYear, acmBgtUnitNo, acmWorkUnitNo, plnPlanCode, oulOutlayCode, acmWordNum, SelectField _
        , parPayName:=parPayName, parPassFlag:=parPassFlag, parAcmWorkUserNo:=acmWorkUserNo _
        , parTmpTableName:=parTmpTableName _
        , parAcvExchNoFlag:=parAcvExchNoFlag
        )
        ' GetRpt06DT returns Nothing when its query throws (it shows the message and leaves the
        ' Catch without a Return), so the empty table here sends control to the Else branch that
        ' writes one placeholder row.
        If DT Is Nothing Then DT = New DataTable

        Dim DR As DataRow
        ' PlanCodeBak and PlanNameBak hold the plan of the row most recently written, so when a
        ' new group starts they still describe the group being closed. BgtYear_Par holds the
        ' previous row's acvOutlayYear as text until it is overwritten just after the subtotal
        ' check.
        Dim PlanCodeBak As String, PlanNameBak As String, PlanCode As String, PlanName As String
        Dim MyDT As DataTable
        Dim BgtYear_Par As String
        ' Money is summed at three levels: the *Sub variables per plan-and-year group, the *Total
        ' variables per budget year, and the unsuffixed V2Money, AcpPayMoney, VisaMoney,
        ' ReserveMoney and TotalMoney over the whole report. Each detail row is added to all three
        ' levels.
        Dim V2MoneySub As Double
        Dim V2Money As Double, V2MoneyTotal As Double
        Dim AcmBudgetTotal As Double, AcpPayMoneySub As Double
        Dim VisaMoneySub As Double, ReserveMoneySub As Double, TotalMoneySub As Double
        Dim AcpPayMoney As Double, VisaMoney As Double, ReserveMoney As Double, TotalMoney As Double
        Dim AcpPayMoneyTotal As Double, VisaMoneyTotal As Double, ReserveMoneyTotal As Double, TotalMoneyTotal As Double
        ' TotalBgt receives each GetBudgetVal result in turn. AcmBudgetTotal adds only the budgets
        ' shown on subtotal labels and ends up in the grand-total row's MyField1.
        Dim TotalBgt As Double
        ' ShowAllFlag is not set to True anywhere in this method. As a result, a subtotal gets a
        ' budget label, and has its budget added to AcmBudgetTotal, only when the closing group's
        ' outlay year equals acmYear.
        Dim ShowAllFlag As Boolean = False
        ' OldBgtYear starts at 0, so the first row always counts as a change of budget year; the I
        ' > 0 guard then stops a year total from being written before any data.
        Dim OldBgtYear As Integer

        ' Columns added by name alone are String columns, so every money value assigned below is
        ' stored as text (125 becomes "125"). That is why the later sums read the values back
        ' through Val.
        Dim TempDT6 As New DataTable
        TempDT6.Columns.Add("DataNo")
        TempDT6.Columns.Add("AcmYear")
        TempDT6.Columns.Add("PayName")
        TempDT6.Columns.Add("AcmMemo")
        TempDT6.Columns.Add("Visa2Money")
        TempDT6.Columns.Add("ContractDate")
        TempDT6.Columns.Add("ContractBDate")
        TempDT6.Columns.Add("ContractEDate")
        TempDT6.Columns.Add("acvPlanCode")
        TempDT6.Columns.Add("PlanName")
        TempDT6.Columns.Add("AcpPayMoney")
        TempDT6.Columns.Add("VisaMoney")
        TempDT6.Columns.Add("ReserveMoney")
        TempDT6.Columns.Add("TotalMoney")
        TempDT6.Columns.Add("DataDate")
        TempDT6.Columns.Add("MyField1")
        TempDT6.Columns.Add("acmWordNum")
        TempDT6.Columns.Add("acmBgtYear")
        TempDT6.Columns.Add("WorkDepName")
        TempDT6.Columns.Add("FootMemo")
        ' The fourteen columns gov_y to check_n are copied straight from the query row, where
        ' GetRpt06DT has already turned empty strings into NULL with NullIf. memo1 carries the
        ' combined memo text, and summary rows leave all of these empty.
        With TempDT6.Columns
            .Add("gov_y")
            .Add("gov_n")
            .Add("auth_a")
            .Add("auth_s")
            .Add("auth_o")
            .Add("report_y")
            .Add("report_n")
            .Add("judge_y")
            .Add("judge_n")
            .Add("proc_s")
            .Add("proc_p")
            .Add("proc_o")
            .Add("check_y")
            .Add("check_n")
            .Add("memo1")

        End With

        ' ColorVal marks the kind of each row: 36 on subtotal rows (including the empty
        ' placeholder), 15 on year-total and grand-total rows, and empty on detail rows.
        TempDT6.Columns.Add("ColorVal")

        '小加統計
        PlanCodeBak = "" : PlanNameBak = "" : BgtYear_Par = "" : OldBgtYear = 0 : AcmBudgetTotal = 0
        ' This view sort replaces the ORDER BY of GetRpt06DT. It orders by budget year newest
        ' first, then 工作計畫, 廠商 and plan code, so rows of one plan and year sit next to each other
        ' and the group-break logic below closes each group once.
        If DT.Rows.Count > 0 Then
            DT.DefaultView.RowFilter = "" : DT.DefaultView.Sort = "acmBgtYear Desc, 工作計畫, 廠商, acvPlanCode "
        End If
        ' Every read below goes through DT.DefaultView by index, so it sees the sorted order
        ' rather than the order of DT.Rows.
        If DT.DefaultView.Count > 0 Then
            For I = 0 To DT.DefaultView.Count - 1
                ' Looks up the plan whose plnPlanCode is a prefix of this row's acvPlanCode, at
                ' the code version given by acvOutlayYear, limited to plans where 3 lies between
                ' plnLevel and plnLevelEnd (or equals plnLevel when plnLevelEnd is NULL). Quotes
                ' in acvPlanCode are doubled before being placed in the literal. CInt on
                ' acvOutlayYear throws if the column is DBNull, so every row needs an outlay year.
                MyDT = MsDbFun.GetDbTable(Global.DB.BasicData.DAT.BasicData.GetPlanSql(" Select plnPlanCode,  plnPlanName, codCodeVer ", CInt(DT.DefaultView(I)("acvOutlayYear")), Nothing, Nothing, "2" _
                , Nothing, Nothing, False, " And ('" & Replace(DT.DefaultView(I)("acvPlanCode") & "", "'", "''") & "' LIKE plnPlanCode + '%') AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))" _
                , 1, "codPlanCode") _
                , Nothing, cn)
                ' Only the first match is used. With no match, both code and name become "", so
                ' unmatched rows of one budget year fall into a single group with an empty plan
                ' label.
                If MyDT.Rows.Count > 0 Then
                    PlanCode = CStr(MyDT.Rows(0)("plnPlanCode"))
                    PlanName = CStr(MyDT.Rows(0)("plnPlanName"))
                Else
                    PlanCode = ""
                    PlanName = ""
                End If

                Dim NewPlanFlag As Boolean
                ' A plan group is keyed by plan code and budget year together, so one plan
                ' under two budget years yields two subtotals. On the first row PlanCodeBak is
                ' "" and OldBgtYear is 0, so that row counts as a new plan.
                If PlanCodeBak = PlanCode AndAlso OldBgtYear = Val(DT.DefaultView.Item(I)("acmBgtYear") & "") Then
                    NewPlanFlag = False
                Else
                    NewPlanFlag = True
                End If
                ' These copies are taken before the subtotal block overwrites PlanCodeBak, so the
                ' year-total row below still names the plan and outlay year of the group that has
                ' just ended.
                Dim ClosingPlanCode As String = PlanCodeBak
                Dim ClosingBgtYear As String = BgtYear_Par
                ' A subtotal for the previous group is written before the current row. The I > 0
                ' test keeps the first row, which always counts as new, from producing an empty
                ' subtotal.
                If NewPlanFlag And I > 0 Then    '判別是否顯示此筆的上一筆資料的底部
                    DR = TempDT6.NewRow
                    i2 += 1
                    ' Format pads to five digits, so i2 = 7 gives "00007" and DataNo sorts as text
                    ' in write order up to 99999 rows.
                    DR("DataNo") = Format(i2, "0000#")
                    DR("AcmYear") = "" : DR("PayName") = ""
                    DR("AcmMemo") = "小計"
                    DR("Visa2Money") = V2MoneySub
                    DR("ContractDate") = ""
                    DR("ContractBDate") = ""
                    DR("ContractEDate") = ""
                    DR("acvPlanCode") = PlanCodeBak
                    DR("ColorVal") = 36
                    DR("AcpPayMoney") = AcpPayMoneySub       '實支金額
                    DR("VisaMoney") = VisaMoneySub           '暫付金額
                    DR("ReserveMoney") = ReserveMoneySub    '保留金額
                    DR("TotalMoney") = TotalMoneySub         '支付數
                    DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                    ' The budget is looked up for the closing plan (PlanCodeBak) in the closing
                    ' outlay year (BgtYear_Par, not yet updated for this row), with "0251" as an
                    ' extra argument. Val(... & "") turns an empty or NULL result into 0.
                    TotalBgt = Val(Global.DB.IxreVio.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(BgtYear_Par), Nothing, Nothing, Nothing, Nothing, Nothing, PlanCodeBak, "0251", Nothing, 0, 0, 0, 0) & "")
                    If BgtYear_Par = acmYear Or ShowAllFlag Then
                        ' The budget is shown in thousands, with grouping and no decimals:
                        ' TotalBgt = 12345678 gives 12345.678 and prints as "12,346". When this
                        ' branch is skipped, PlanName stays empty on the subtotal.
                        DR("PlanName") = PlanNameBak & "(預算總數 " & Format(TotalBgt / 1000, "#,0") & "千元)"
                        AcmBudgetTotal += TotalBgt
                    End If
                    TempDT6.Rows.Add(DR)

                    ' Once the subtotal row is written, the group state moves to the current row's
                    ' plan and all five *Sub sums restart at 0; the current row's amounts are
                    ' added later in the same pass.
                    PlanCodeBak = PlanCode
                    PlanNameBak = PlanName
                    V2MoneySub = 0          '決標金額
                    AcpPayMoneySub = 0       '實支金額
                    VisaMoneySub = 0           '暫付金額
                    ReserveMoneySub = 0    '保留金額
                    TotalMoneySub = 0         '支付數
                End If
                ' Updated only after the subtotal check, so that check sees the previous row's
                ' outlay year; from here on BgtYear_Par describes the current row until the next
                ' iteration.
                BgtYear_Par = CStr(DT.DefaultView(I)("acvOutlayYear"))
                ' The year total is written after the plan subtotal, so a change of budget
                ' year always closes the last plan of the old year first and then the year
                ' itself. Both checks compare against OldBgtYear, which changes only at the
                ' end of this block.
                If Not (OldBgtYear = Val(DT.DefaultView.Item(I)("acmBgtYear") & "")) Then

                    ' The guard skips the first row, where OldBgtYear = 0 always differs. On later
                    ' rows the previous year's total is written from the *Total sums, which are
                    ' then cleared.
                    If I > 0 Then
                        DR = TempDT6.NewRow
                        i2 += 1
                        DR("DataNo") = Format(i2, "0000#")
                        DR("AcmYear") = "" : DR("PayName") = ""
                        ' The label takes the previous view row's budget year, so a break from
                        ' year 112 to 111 writes "112年度總計" for the rows just finished.
                        DR("AcmMemo") = CStr(Val(DT.DefaultView.Item(I - 1)("acmBgtYear") & "")) & "年度總計"
                        DR("Visa2Money") = V2MoneyTotal
                        DR("ContractDate") = ""
                        DR("ContractBDate") = ""
                        DR("ContractEDate") = ""
                        DR("acvPlanCode") = ClosingPlanCode
                        DR("ColorVal") = 15
                        DR("AcpPayMoney") = AcpPayMoneyTotal       '實支金額
                        DR("VisaMoney") = VisaMoneyTotal           '暫付金額
                        DR("ReserveMoney") = ReserveMoneyTotal    '保留金額
                        DR("TotalMoney") = TotalMoneyTotal         '支付數
                        DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                        ' ClosingPlanCode and ClosingBgtYear are used because PlanCodeBak already
                        ' holds the new plan by this point; the result fills the PlanName label of
                        ' this year-total row.
                        TotalBgt = Val(Global.DB.IxreVio.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(ClosingBgtYear), Nothing, Nothing, Nothing, Nothing, Nothing, ClosingPlanCode, Nothing, Nothing, 0, 0, 0, 0) & "")
                        DR("PlanName") = "預算總數 " & Format(TotalBgt / 1000, "#,0") & "千元"
                        TempDT6.Rows.Add(DR)
                        V2MoneyTotal = 0          '決標金額
                        AcpPayMoneyTotal = 0       '實支金額
                        VisaMoneyTotal = 0           '暫付金額
                        ReserveMoneyTotal = 0    '保留金額
                        TotalMoneyTotal = 0         '支付數
                    End If
                    ' Set only after the year total, so the break test keeps seeing the old year
                    ' throughout the block. Val on an empty or NULL acmBgtYear gives 0.
                    OldBgtYear = CInt(Val(DT.DefaultView(I)("acmBgtYear") & ""))
                End If

                ' Detail row: copies the grouped query row, reformats three dates and computes
                ' TotalMoney, then adds the row's amounts to all three total levels before it is
                ' appended.
                DR = TempDT6.NewRow
                i2 += 1
                DR("DataNo") = Format(i2, "0000#")
                DR("AcmYear") = DT.DefaultView(I)("AcmYear")
                DR("PayName") = DT.DefaultView(I)("廠商")
                DR("AcmMemo") = DT.DefaultView(I)("摘要")
                DR("Visa2Money") = DT.DefaultView(I)("決標金額")

                '======改成要抓契約起迄年月合起來 Start
                Dim tmpStr As String
                ' The contract date (acmProdCaseVDate, which GetRpt06DT already takes from
                ' #TempReport6.ContractDate when present) is converted, its slashes become dots,
                ' and one leading zero of the first part is dropped: a converted text "012/3"
                ' becomes "012.3" and then "12.3". An empty result stays "".
                tmpStr = Global.DB.Base.BIZ.BaseBiz.WDateToCDateStyle1(CStr(DT.DefaultView(I)("acmProdCaseVDate") & "")).Replace("/", ".")
                If tmpStr <> "" Then
                    If Left(tmpStr.Split(CChar("."))(0), 1) = "0" Then
                        tmpStr = Right(tmpStr, tmpStr.Length - 1)
                    End If
                End If
                DR("ContractDate") = tmpStr

                ' The begin date falls back to acmProdCaseVDate when ContractBDate is empty or
                ' NULL, then gets the same conversion and single leading-zero trim.
                If DT.DefaultView(I)("ContractBDate") & "" <> "" Then
                    tmpStr = DT.DefaultView(I)("ContractBDate") & ""
                Else
                    tmpStr = DT.DefaultView(I)("acmProdCaseVDate") & ""
                End If
                tmpStr = Global.DB.Base.BIZ.BaseBiz.WDateToCDateStyle1(tmpStr).Replace("/", ".")
                If tmpStr <> "" Then
                    If Left(tmpStr.Split(CChar("."))(0), 1) = "0" Then
                        tmpStr = Right(tmpStr, tmpStr.Length - 1)
                    End If
                End If

                DR("ContractBDate") = tmpStr

                ' When ContractEDate is empty, the end date falls back to acpMarkDate
                ' (acpMarkDateP1 preferred over acpMarkDateP in the query) and is trimmed like the
                ' others. A non-empty ContractEDate is whitespace-trimmed and converted but keeps
                ' any leading zero.
                If DT.DefaultView(I)("ContractEDate") & "" = "" Then
                    tmpStr = Global.DB.Base.BIZ.BaseBiz.WDateToCDateStyle1(CStr(DT.DefaultView(I)("acpMarkDate") & "")).Replace("/", ".")
                    If tmpStr <> "" Then
                        If Left(tmpStr.Split(CChar("."))(0), 1) = "0" Then
                            tmpStr = Right(tmpStr, tmpStr.Length - 1)
                        End If
                    End If
                Else
                    tmpStr = Global.DB.Base.BIZ.BaseBiz.WDateToCDateStyle1(Trim(DT.DefaultView(I)("ContractEDate") & "")).Replace("/", ".")
                End If
                DR("ContractEDate") = tmpStr

                '======改成要抓契約起迄年月合起來 End

                DR("WorkDepName") = DT.DefaultView(I)("WorkDepName") & ""
                DR("FootMemo") = DT.DefaultView(I)("FootMemo") & ""

                DR("gov_y") = DT.DefaultView.Item(I)("gov_y")
                DR("gov_n") = DT.DefaultView.Item(I)("gov_n")
                DR("auth_a") = DT.DefaultView.Item(I)("auth_a")
                DR("auth_s") = DT.DefaultView.Item(I)("auth_s")
                DR("auth_o") = DT.DefaultView.Item(I)("auth_o")
                DR("report_y") = DT.DefaultView.Item(I)("report_y")
                DR("report_n") = DT.DefaultView.Item(I)("report_n")
                DR("judge_y") = DT.DefaultView.Item(I)("judge_y")
                DR("judge_n") = DT.DefaultView.Item(I)("judge_n")
                DR("proc_s") = DT.DefaultView.Item(I)("proc_s")
                DR("proc_p") = DT.DefaultView.Item(I)("proc_p")
                DR("proc_o") = DT.DefaultView.Item(I)("proc_o")
                DR("check_y") = DT.DefaultView.Item(I)("check_y")
                DR("check_n") = DT.DefaultView.Item(I)("check_n")
                DR("memo1") = DT.DefaultView.Item(I)("memo1")
                ' acvPlanCode and PlanName come from the lookup, not from the query row. The
                ' backups are read back from DR so they match exactly what this row shows, which
                ' is what the next iteration compares against.
                DR("acvPlanCode") = PlanCode
                DR("PlanName") = PlanName
                PlanCodeBak = CStr(DR("acvPlanCode"))
                PlanNameBak = CStr(DR("PlanName"))
                ' Val(x & "") turns a DBNull amount into 0, so rows with no paid, advance or
                ' reserved amount still sum cleanly.
                DR("AcpPayMoney") = Val(DT.DefaultView(I)("實支金額") & "")       '實支金額
                DR("VisaMoney") = Val(DT.DefaultView(I)("暫付金額") & "")           '暫付金額
                DR("ReserveMoney") = Val(DT.DefaultView(I)("保留金額") & "")    '保留金額

                ' TotalMoney is the sum of the three stored amounts read back through Val: 100
                ' paid, 20 advance and 5 reserved give 125. 決標金額 is not part of it.
                DR("TotalMoney") = Val(DR("AcpPayMoney") & "") + Val(DR("VisaMoney") & "") + Val(DR("ReserveMoney") & "")

                DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                ' Val converts the year to a number, which is stored as text in this String
                ' column; a NULL year becomes "0".
                DR("acmBgtYear") = Val(DT.DefaultView(I)("acmBgtYear") & "")
                DR("acmWordNum") = DT.DefaultView(I)("acmWordNum")

                '小計
                V2MoneySub += Val(DT.DefaultView(I)("決標金額") & "") : AcpPayMoneySub += Val(DT.DefaultView(I)("實支金額") & "")
                VisaMoneySub += Val(DT.DefaultView(I)("暫付金額") & "") : ReserveMoneySub += Val(DT.DefaultView(I)("保留金額") & "")
                ' Each total level adds the row's TotalMoney the same way, re-reading the string
                ' columns just set, so per-row and summed TotalMoney stay consistent.
                TotalMoneySub += Val(DR("AcpPayMoney") & "") + Val(DR("VisaMoney") & "") + Val(DR("ReserveMoney") & "")
                '合計
                V2MoneyTotal += Val(DT.DefaultView(I)("決標金額") & "") : AcpPayMoneyTotal += Val(DT.DefaultView(I)("實支金額") & "")
                VisaMoneyTotal += Val(DT.DefaultView(I)("暫付金額") & "") : ReserveMoneyTotal += Val(DT.DefaultView(I)("保留金額") & "")
                TotalMoneyTotal += Val(DR("AcpPayMoney") & "") + Val(DR("VisaMoney") & "") + Val(DR("ReserveMoney") & "")

                '總加統計
                V2Money += Val(DT.DefaultView(I)("決標金額") & "") : AcpPayMoney += Val(DT.DefaultView(I)("實支金額") & "")
                VisaMoney += Val(DT.DefaultView(I)("暫付金額") & "") : ReserveMoney += Val(DT.DefaultView(I)("保留金額") & "")
                TotalMoney += Val(DR("AcpPayMoney") & "") + Val(DR("VisaMoney") & "") + Val(DR("ReserveMoney") & "")
                TempDT6.Rows.Add(DR)

                ' The last view row closes everything at once, in this order: the final plan
                ' subtotal, the final budget-year total and the grand total. Any non-empty result
                ' therefore ends with a 總計 row.
                If I = DT.DefaultView.Count - 1 Then
                    DR = TempDT6.NewRow
                    i2 += 1
                    DR("DataNo") = Format(i2, "0000#")
                    DR("AcmYear") = "" : DR("PayName") = "" : DR("AcmMemo") = "小計"
                    DR("Visa2Money") = V2MoneySub
                    DR("ContractDate") = ""
                    DR("ContractBDate") = ""
                    DR("ContractEDate") = "" : DR("ColorVal") = 36
                    DR("acvPlanCode") = PlanCode
                    DR("AcpPayMoney") = AcpPayMoneySub
                    DR("VisaMoney") = VisaMoneySub
                    DR("ReserveMoney") = ReserveMoneySub
                    DR("TotalMoney") = TotalMoneySub
                    DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                    ' At this point BgtYear_Par and PlanCodeBak already hold the last row's
                    ' values, so no captured copies are needed; the label uses PlanName, which
                    ' equals PlanNameBak here.
                    TotalBgt = Val(Global.DB.IxreVio.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(BgtYear_Par), Nothing, Nothing, Nothing, Nothing, Nothing, PlanCodeBak, "0251", Nothing, 0, 0, 0, 0) & "")
                    If BgtYear_Par = acmYear Or ShowAllFlag Then
                        DR("PlanName") = PlanName & "(預算總數 " & Format(TotalBgt / 1000, "#,0") & "千元)"
                        AcmBudgetTotal += TotalBgt
                    End If

                    TempDT6.Rows.Add(DR)

                    DR = TempDT6.NewRow
                    i2 += 1
                    DR("DataNo") = Format(i2, "0000#")
                    DR("AcmYear") = "" : DR("PayName") = ""
                    ' The label takes the last row's own budget year, so 111 gives "111年度總計".
                    DR("AcmMemo") = CStr(Val(DT.DefaultView.Item(I)("acmBgtYear") & "")) & "年度總計"
                    DR("Visa2Money") = V2MoneyTotal
                    DR("ContractDate") = ""
                    DR("ContractBDate") = ""
                    DR("ContractEDate") = ""
                    DR("acvPlanCode") = PlanCodeBak
                    DR("ColorVal") = 15
                    DR("AcpPayMoney") = AcpPayMoneyTotal       '實支金額
                    DR("VisaMoney") = VisaMoneyTotal           '暫付金額
                    DR("ReserveMoney") = ReserveMoneyTotal    '保留金額
                    DR("TotalMoney") = TotalMoneyTotal         '支付數
                    DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                    ' This makes its own lookup without "0251", as the year total written
                    ' mid-loop does.
                    TotalBgt = Val(Global.DB.IxreVio.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(BgtYear_Par), Nothing, Nothing, Nothing, Nothing, Nothing, PlanCodeBak, Nothing, Nothing, 0, 0, 0, 0) & "")
                    DR("PlanName") = "預算總數 " & Format(TotalBgt / 1000, "#,0") & "千元"

                    TempDT6.Rows.Add(DR)
                    V2MoneyTotal = 0          '決標金額
                    AcpPayMoneyTotal = 0       '實支金額
                    ReserveMoneyTotal = 0    '保留金額
                    TotalMoneyTotal = 0         '支付數

                    ' The grand-total row uses the report-wide sums, which are never reset, and
                    ' leaves acvPlanCode empty.
                    DR = TempDT6.NewRow
                    i2 += 1
                    DR("DataNo") = Format(i2, "0000#")
                    DR("AcmYear") = "" : DR("PayName") = "" : DR("AcmMemo") = "總計"
                    DR("Visa2Money") = V2Money
                    DR("ContractDate") = ""
                    DR("ContractBDate") = ""
                    DR("ContractEDate") = ""
                    DR("ColorVal") = 15
                    DR("acvPlanCode") = ""
                    DR("AcpPayMoney") = AcpPayMoney       '實支金額
                    DR("VisaMoney") = VisaMoney
                    DR("ReserveMoney") = ReserveMoney    '保留金額
                    DR("TotalMoney") = TotalMoney         '支付數
                    DR("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
                    ' MyField1 carries the sum of the budgets labelled on subtotals, in thousands:
                    ' AcmBudgetTotal = 2500000 prints "2,500".
                    DR("MyField1") = "預算總數 " & Format(AcmBudgetTotal / 1000, "#,0") & "千元"

                    TempDT6.Rows.Add(DR)
                    PlanCodeBak = "" : V2MoneySub = 0 : AcpPayMoneySub = 0 : TotalMoneySub = 0
                End If
            Next I
        Else
            ' With no query rows, a single subtotal-styled placeholder with zero amounts is
            ' returned so the consumer still gets one row. It has no DataNo, no year total and no
            ' 總計 row.
            Dim t_DR As DataRow
            t_DR = TempDT6.NewRow
            t_DR.Item("AcmYear") = ""
            t_DR.Item("PayName") = ""
            t_DR.Item("AcmMemo") = "小計"
            t_DR.Item("Visa2Money") = 0
            t_DR.Item("ContractDate") = ""
            t_DR.Item("ContractBDate") = ""
            t_DR.Item("ContractEDate") = "" : t_DR.Item("ColorVal") = 36
            t_DR.Item("acvPlanCode") = ""
            t_DR.Item("PlanName") = ""
            t_DR.Item("AcpPayMoney") = 0
            t_DR.Item("VisaMoney") = "0"
            t_DR.Item("ReserveMoney") = "0"
            t_DR.Item("TotalMoney") = 0
            t_DR.Item("DataDate") = "中華民國 " & CStr(acmYear) & " 年度"
            TempDT6.Rows.Add(t_DR)
        End If
        ' The result handed back is TempDT6 with the columns defined above, not the query table.
        DT = TempDT6
        DT.Dispose()

        Finally
            ' Runs even when the loop throws, so the connection opened at the top is closed; any
            ' exception still propagates to the caller.
            MsDbFun.CloseConn(cn)
        End Try

        Return DT
    End Function

    Public Shared Function GetRpt06DT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
        , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing _
        , Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing _
        , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
        , Optional ByVal parAcmWordNum As String = Nothing _
        , Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1 _
        , Optional ByVal Filter As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
        , Optional ByVal parPayName As String = Nothing _
        , Optional ByVal parPassFlag As String = Nothing _
        , Optional ByVal parAcmWorkUserNo As String = Nothing _
        , Optional ByVal parTmpTableName As String = Nothing _
        , Optional ByVal parAcvExchNoFlag As String = Nothing _
        ) As DataTable
        ' The converted dates go to CreatePayDetailTmpDT, which builds the pay-detail table this
        ' query reads; when set, they are also bound as @SDate and @EDate.
        Dim SDate As String, EDate As String
        Dim cn As SqlConnection = MsDbFun.NewConn

        SDate = WebDateFun.StrToDate(SDateStr)
        EDate = WebDateFun.StrToDate(EDateStr)

        Dim mySQL As New StringBuilder
        ' CreatePayDetailTmpDT is called with "##_TA" and this method's own new connection. It
        ' returns the name of the table used as EV in the FROM clause below, so the batch must run
        ' where that table is visible.
        Dim TableName_Exec As String = Global.DB.IxreVio.DAT.ReportFun.CreatePayDetailTmpDT(EDate, SDate, 5, ToolsFun.StrFun.atoi(acmYear) _
            , True, True, True, True, True _
            , "##_TA", cn _
            , False _
            , "" _
            )
        With mySQL
            ' First statement: stages each distinct detail from RelActEntrustDtl joined to
            ' ficEntrustData on the "prjYear:prjCaseNo" key (prjYear 112, prjCaseNo 7 gives
            ' "112:7"), limited to prjYear = @AcmYear, into #TempReport6. The main query later
            ' joins it on ActKeys to override 廠商, 摘要, 決標金額 and the contract dates.
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                                PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
            .Append("                               , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
            .Append("                               , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
            .Append("                               , proc_s, proc_p, proc_o, check_y, check_n, E.memo1 As Memo1 " & vbCrLf)
            .Append("                               , ED.CreateUser, null As LoginUser, ActKeys, PrjCaseKeys " & vbCrLf)
            .AppendLine("                               , prjYear, prjCaseNo, prjCaseNum")
            .Append("                               Into #TempReport6 " & vbCrLf)
            .Append("                           From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
            .Append("                           Where E.prjYear=@AcmYear  " & vbCrLf)
            ' A NULL PassFlag counts as '0', so passing "0" also keeps rows whose flag was never
            ' set.
            If parPassFlag <> Nothing Then
                .Append("    And IsNull(ED.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)
            ' Second statement: groups the detailed rows by word number, 廠商, 摘要 and the fourteen
            ' flag columns, giving one report line per combination. Most other columns are taken
            ' with Max, so a group whose members differ reports the largest value.
            .Append(" Select " & vbCrLf)
            .Append("      Max( MyDS.acmBgtYear)  As acmBgtYear  " & vbCrLf)
            .Append("      , Max( 廠商) As 廠商, Max( 摘要) As 摘要, IsNull(Max(決標金額),0) As 決標金額 " & vbCrLf)
            .Append("      , Max(工作計畫) As 工作計畫, Sum(實支金額) As 實支金額 " & vbCrLf)
            ' The output 暫付金額 is the sum of the inner 應付金額 values. The inner 暫付金額 column reaches
            ' the result only through VisaMoneyLeft, 執行數 and the Having test.
            .Append("      , Sum(應付金額) As 暫付金額" & vbCrLf)
            .Append("--2015.01.28 在外層去撈保留金額，才不會造成重覆加總      , Sum(保留金額) As 保留金額" & vbCrLf)
            .Append("--因為是計算整筆的統計值，所以不需傳明細號。 (user01 in 2016/01/25)" & vbCrLf)
            ' The outer 保留金額 is one call per group, using the group's largest keys and NULL for
            ' the detail numbers, rather than a sum of per-row values. This keeps several rows of
            ' one group from adding the same carried-over amount more than once.
            .Append("      ,[dbo].[GetCarryOverMoneyForFinalReport]( " & vbCrLf)
            .Append("           max(MyDS.acmYear), max(MyDS.acmNo), null, max(MyDS.acmNo1), null, max(MyDS.acmNo2), null, max(MyDS.acpPayYear), max(MyDS.acpPayNo), null, '2' " & vbCrLf)
            .Append("      ) AS 保留金額 " & vbCrLf)
            .AppendLine("     , Sum(應付金額) As 應付金額")
            .Append("      , Max(MyDS.acmYear) As acmYear, Max(acvPlanCode) as acvPlanCode" & vbCrLf)
            .Append("      , Max( acvOutlayYear) As acvOutlayYear, Max(acvOutlaycode) As acvOutlaycode " & vbCrLf)
            .Append("      , Max(acmProdCaseVDate) as acmProdCaseVDate" & vbCrLf)
            .Append("      , Max( acmProdCaseEDate) As acmProdCaseEDate " & vbCrLf)
            ' The shown word number appends four zero-filled sub-numbers: acmWordNum "W1" with
            ' acmNo1 2, acmNo2 NULL, acpPayNo 5 and acpPayNo1 NULL gives "W1-2-0-5-0". The raw
            ' group value is kept separately as 動支編號.
            .Append("      , acmWordNum + '-' + LTrim(IsNull(Max(MyDS.acmno1),0)) +'-' +LTrim(IsNull(Max(MyDS.acmno2),0)) +'-' + LTrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +LTrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf)
            .Append("      , Max(WorkDepName) as WorkDepName, Sum(acvAdjustMoney) As acvAdjustMoney " & vbCrLf)
            ' VisaMoneyLeft subtracts the paid, adjustment and advance sums from V1Money, or from
            ' VMoney when V1Money is NULL. Because SUM over only NULLs is NULL, a group with no
            ' paid amounts gets NULL here rather than a number.
            .Append("      , IsNull(Max(V1Money), Max(VMoney))  - ( Sum(實支金額 ) +  sum(acvAdjustMoney) + SUM(暫付金額) ) As VisaMoneyLeft " & vbCrLf)
            .Append("      , IsNull(Max(acpMarkDateP1), Max(acpMarkDateP)) AS acpMarkDate " & vbCrLf)
            .Append("      , Max(ContractEDate) As ContractEDate " & vbCrLf)
            .Append("      , Max(ContractBDate) As ContractBDate  " & vbCrLf)
            .Append("      , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
            .Append("      , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf)
            .Append("      , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
            .Append("      , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n " & vbCrLf)
            .Append("      , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o " & vbCrLf)
            .Append("      , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n " & vbCrLf)
            .Append("      ,  " & vbCrLf)
            ' memo1 joins the entrust memo and the attached-file memo with "、" when both are
            ' non-empty, otherwise returns whichever is set, or "" when neither is: "A" and "B"
            ' give "A、B", while "" and "B" give "B".
            .Append("       (Case When Max(IsNull(memo1,'')) <> '' " & vbCrLf)
            .Append("      " & vbTab & vbTab & "  Then " & vbCrLf)
            .Append("      " & vbTab & vbTab & "    (Case When Max(IsNull(attachMemo,'')) <>'' " & vbCrLf)
            .Append("                       Then Max(IsNull(memo1,'')) + '、' + Max(IsNull(attachMemo,'')) " & vbCrLf)
            .Append("      " & vbTab & vbTab & vbTab & vbTab & " Else Max(IsNull(memo1,''))" & vbCrLf)
            .Append("      " & vbTab & vbTab & vbTab & "End)" & vbCrLf)
            .Append("      " & vbTab & vbTab & "Else" & vbCrLf)
            .Append("      " & vbTab & vbTab & "    Max(IsNull(attachMemo,''))" & vbCrLf)
            .Append("           End ) As memo1  " & vbCrLf)
            .Append("      ,  MAX(FootMemo) As FootMemo " & vbCrLf)
            ' The numeric key parts are returned with NULL as 0, and acmNoPrv falls back to acmNo,
            ' so a consumer can rebuild the keys used in the join below.
            .AppendLine(vbTab & "   , Max(IsNull(acmNo,0)) As acmNo")
            .AppendLine(vbTab & "   , Max(IsNull(acvNo,0)) AS acvNo")
            .AppendLine(vbTab & "   , Max(IsNull(acmNo1,0)) As acmNo1")
            .AppendLine(vbTab & "   , Max(IsNull(acvNo1,0)) AS acvNo1")
            .AppendLine(vbTab & "   , Max(IsNull(acmNo2,0)) As acmNo2")
            .AppendLine(vbTab & "   , Max(IsNull(acvNo2,0)) AS acvNo2")
            .AppendLine(vbTab & "   , Max(IsNull(acpPayYear,0)) AS acpPayYear")
            .AppendLine(vbTab & "   , Max(IsNull(acpPayNo,0)) As acpPayNo")
            .AppendLine(vbTab & "   , Max(IsNull(acvSubNo,0)) As acvSubNo")
            .AppendLine(vbTab & "   , Max(IsNull(acmNoPrv, acmNo)) As acmNoPrv")
            ' actKeys rebuilds the thirteen-part colon key in the same order as the #TempReport6
            ' join: acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo,
            ' acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv.
            .AppendLine("      , Max(           LTRIM(acmYear)      + ':' + LTRIM(acmNo)    + ':' + LTRIM(acvNo) ")
            .AppendLine("               + ':' + LTRIM(acmNo1)       + ':' + LTRIM(acvNo1)   + ':' + LTRIM(acmNo2)   +':' + LTRIM(acvNo2)")
            .AppendLine("               + ':' + LTRIM(acpPayYear)   + ':' + LTRIM(acpPayNo) + ':' + LTRIM(acvSubNo)")
            .AppendLine("               + ':' + LTRIM(acpPayNo1)    + ':' + LTRIM(acvSubNo1)")
            .AppendLine("               + ':' + LTRIM(acmNoPrv)) As actKeys")
            .AppendLine("      , Max(prjYear) As prjYear, Max(prjCaseNo) As prjCaseNo, Max(prjCaseNum) As prjCaseNum")
            .AppendLine(vbTab & "  , Max(acmWorkUserNo) As acmWorkUserNo , Max(acmWorkUnitNo) As acmWorkUnitNo")
            ' 動支編號 is the ungrouped word number. 科目分支 appends characters 6 and 7 of the plan code
            ' to the plan name, so code "ABCDE12X" adds "12". 執行數 adds paid and advance amounts
            ' per row, with NULL as 0, before summing.
            .AppendLine("       , acmWordNum As 動支編號")
            .AppendLine("       , Max(工作計畫) + Max(SUBSTRING(acvPlanCode,6,2) ) As 科目分支")
            .AppendLine("       , Sum( IsNull(實支金額,0) + IsNull(暫付金額,0) ) As 執行數")
            ' When a table name is given, SELECT ... INTO writes the grouped rows into that table
            ' instead of returning them as a result set. The name is concatenated into the text,
            ' not bound as a parameter.
            If parTmpTableName <> Nothing Then
                .AppendLine(" Into " & parTmpTableName)
            End If
            .Append("  From ( " & vbCrLf)
            .Append("  --=====================================================================================     " & vbCrLf)
            ' Middle layer: joins each detail row to #TempReport6 and lets a matching staged row
            ' override 決標金額, 廠商, 摘要 and the contract dates; rows without a match keep the values
            ' from the pay data.
            .Append("       Select Distinct " & vbCrLf)
            ' The budget year falls back from acvOutlayYear to acmBgtYear to acmYear, so every row
            ' carries a year for ShowRpt06's sort and grouping.
            .Append("                IsNull(IsNull(MyDS.acvOutlayYear,acmBgtYear), MyDS.acmYear) As acmBgtYear" & vbCrLf)
            .Append("                , IsNull(R.V2Money, MyDS.V2Money) As 決標金額" & vbCrLf)
            .Append("                , 工作計畫, 實支金額, 暫付金額, 保留金額, 應付金額, MyDS.acmYear" & vbCrLf)
            .Append("                , acvPlanCode as acvPlanCode, acvOutlayYear As acvOutlayYear" & vbCrLf)
            .Append("                , acvOutlaycode As acvOutlaycode, acmProdCaseEDate As acmProdCaseEDate" & vbCrLf)
            .Append("                , IsNull(R.ContractDate, acmProdCaseVDate ) as acmProdCaseVDate " & vbCrLf)
            .Append("                , acmWordNum" & vbCrLf)
            .Append("                , V1money, Vmoney" & vbCrLf)
            .Append("                ,  WorkDepName, acvAdjustMoney As acvAdjustMoney " & vbCrLf)
            .Append("                , acpMarkDateP1, acpMarkDateP, R.ContractEDate, R.ContractBDate" & vbCrLf)
            .Append("                , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
            .Append("                , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o " & vbCrLf)
            .Append("                , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
            .Append("                , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n  " & vbCrLf)
            .Append("                , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o  " & vbCrLf)
            .Append("                , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n  " & vbCrLf)
            .Append("                , memo1   " & vbCrLf)
            .Append("                , IsNull(R.PayName, MyDS.廠商) As 廠商 " & vbCrLf)
            .Append("                , ISNULL(R.acmMemo, MyDS.摘要) AS 摘要 " & vbCrLf)
            ' FootMemo is read from codReportMemo for the row's year and code '06', the row that
            ' UpdateCodReportMemo keeps single. More than one such row would make this scalar
            ' subquery fail.
            .Append("                , (Select rptmemo From codReportMemo Where rptYear=MyDS.acmYear and rptcode='06' ) As FootMemo  " & vbCrLf)
            ' attachMemo comes from GetActEntrustFilesMemo on the staged keys; with no staged
            ' match, both keys are NULL.
            .Append("                , dbo.GetActEntrustFilesMemo(R.actkeys, R.PrjCaseKeys) as attachMemo " & vbCrLf)
            .AppendLine("            , prjYear, prjCaseNo, prjCaseNum, acmWorkUnitNo, acmWorkUserNo ")
            .AppendLine("           , acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv ")
            .Append("          From ( " & vbCrLf)       '確定要撈的acm，加上這個是防萬一有重覆主鍵的資料會造成重覆撈出
            .Append("  --=====================================================================================     " & vbCrLf)
            ' Innermost layer: one row per record of the pay-detail table named by TableName_Exec,
            ' filled out from actMain, actMain1, actMain2, actPay, actPay1, codDepartName,
            ' actMainProd and rptGroupWordNum through left joins, then filtered.
            .Append("               Select Distinct  " & vbCrLf)
            .Append("                       M.acmBgtYear, EV.AcmYear " & vbCrLf)
            ' 廠商 takes the first non-NULL name from actPay, then actMain2, actMain1 and actMain.
            ' 摘要 follows the same chain, starting from the detail's own acvMemo.
            .Append("                       , IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) as 廠商 " & vbCrLf)
            .Append("                       , IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo) As 摘要 " & vbCrLf)
            .Append("                       , EV.V2Money  " & vbCrLf)
            ' 工作計畫 is the name of the plan whose code prefixes acvPlanCode at the detail's
            ' outlay-year code version, with the same level condition ShowRpt06 uses in its
            ' lookup.
            .Append("                       , (Select plnPlanName From codPlanCode PND " & vbCrLf)
            .Append("                                   Where PND.codCodeVer = EV.acvOutlayYear " & vbCrLf)
            .Append("                                           And EV.acvPlanCode Like PND.plnPlanCode +'%'  " & vbCrLf)
            .Append("                                           AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  " & vbCrLf)
            .Append("                           ) As 工作計畫  " & vbCrLf)
            ' 實支金額 is set only for non-prepaid details (acvPrePayFlag not '1', with NULL counting
            ' as '0') where acvMoney_Kind is at least 11 and the main year equals the pay year,
            ' acpPayYear1 preferred. Kind 12 or more takes PV1Money, and a lower kind takes
            ' PVMoney. Any other row gets NULL, which ShowRpt06 reads as 0.
            .Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf)
            ' 暫付金額 is acvMoney for prepaid details (flag '1') of kind 11 or more whose main year
            ' equals acpPayYear itself, not acpPayYear1; otherwise it is NULL.
            .Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf)
            ' Both columns call GetCarryOverMoneyForFinalReport with the detail's keys; they
            ' differ in the acvNo argument (NULL versus EV.acvNo) and in the last argument ('2'
            ' versus '1').
            .Append("                       , [dbo].[GetCarryOverMoneyForFinalReport](EV.acmYear, EV.acmNo, null, EV.acmNo1, EV.acvNo1, EV.acmNo2, EV.acvNo2, EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, '2') AS 保留金額")
            .Append("                       , [dbo].[GetCarryOverMoneyForFinalReport](EV.acmYear, EV.acmNo, EV.acvNo, EV.acmNo1, EV.acvNo1, EV.acmNo2, EV.acvNo2, EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, '1') AS 應付金額")
            ' The word number prefers the grouped number from rptGroupWordNum, then acmTopWordNum,
            ' then acmSourWordNum (NullIf treats an empty string as missing), then acmWordNum. The
            ' parAcmWordNum filter repeats this exact expression, so it filters on the value
            ' shown.
            .Append("                       , IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum))  As acmWordNum " & vbCrLf)
            .Append("                       , EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  " & vbCrLf)
            .Append("                       , M2.acmProdCaseVDate, M2.acmProdCaseEDate   " & vbCrLf)
            ' Key parts are NULL-filled with 0 here so the concatenated join key below does not
            ' turn NULL when a sub-number is missing.
            .Append("                       , IsNull(EV.acmNo,0) As acmNo, IsNull(EV.acvNo,0) As acvNo, IsNull(EV.acmNo1,0) As acmNo1, IsNull(EV.acvNo1,0) As acvNo1, IsNull(EV.acmNo2,0) As acmNo2, IsNull(EV.acvNo2,0) As acvNo2" & vbCrLf)
            .Append("                       , IsNull(EV.acpPayYear,0) As acpPayYear, IsNull(EV.acpPayNo,0) As acpPayNo, IsNull(EV.acvSubNo,0) As acvSubNo, IsNull(EV.acpPayNo1,0) As acpPayNo1, IsNull(EV.acvSubNo1,0) As acvSubNo1" & vbCrLf)
            .Append("                       , WD.dptName As WorkDepName, MP.acmProdCaseKind, EV.acvAdjustMoney, EV.VMoney, EV.V1Money " & vbCrLf)
            .Append("                       , EV.acpMarkDateP, EV.acpMarkDateP1, EV.acmNoPrv " & vbCrLf)
            .AppendLine("                       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo")
            .AppendLine("                       , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo")
            .Append("               From " & vbCrLf)
            .Append("                   " & TableName_Exec & " EV " & vbCrLf)
            ' Each join to the actMain and actPay tables uses acmNoPrv when it is set and acmNo
            ' otherwise, so a detail recorded under a previous number still finds its main record;
            ' the actMain2 join treats a NULL acmNo1 as 0.
            .Append("                   Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)  " & vbCrLf)
            .Append("                   Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf)
            .Append("                   Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=IsNull(EV.acmNo1,0) And M2.acmNo2=EV.acmNo2  " & vbCrLf)
            .Append("                   Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf)
            .Append("                   Left Join actPay1 P1 On P1.acmYear = EV.acmYear And P1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P1.acpPayYear And EV.acpPayNo=P1.acpPayNo And P1.acpPayNo1 = EV.acpPayNo1 " & vbCrLf)
            .Append("                   Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf)
            .Append("                   Left Join actMainProd MP On MP.acmYear= IsNull(M1.acmYear, M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf)
            .Append("                   Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf)
            ' Pay records of kind '2' are excluded at both pay levels; a missing pay record counts
            ' as '0' and is kept.
            .Append("                       Where EV.acmYear=@AcmYear " & vbCrLf)
            .Append("                                   And IsNull(P.acpPayKind, '0') <>'2' " & vbCrLf)
            .Append("                                   And IsNull(P1.acpPayKind, '0') <>'2' " & vbCrLf)
            If parAcmWordNum <> Nothing Then
                .Append("                       And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum " & vbCrLf)
            End If
            ' Outlay and plan codes are prefix matches, because "%" is appended to their
            ' parameters below: "51" matches both "51" and "5101".
            If oulOutlayCode <> Nothing Then
                .Append("                       And EV.acvOutlayCode like @parOulCode " & vbCrLf)
            End If
            If acvOutlayYear > 0 Then
                .Append("                        And EV.acvOutlayYear =@parOulYear " & vbCrLf)
            End If
            If plnPlanCode <> Nothing Then
                .Append("                        And EV.acvPlanCode Like @parPlanCode " & vbCrLf)
            End If
            ' The budget unit is taken from the detail's acvBgtDepCode first, then from actPay,
            ' actMain1 and actMain.
            If acmBgtUnitNo <> Nothing Then
                .Append("                        And IsNull(EV.acvBgtDepCode, IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo)) = @parAcmBgtUnitNo " & vbCrLf)
            End If
            If acmWorkUnitNo <> Nothing Then
                .Append("                        And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkUnitNo " & vbCrLf)
            End If
            If parAcmWorkUserNo <> Nothing Then
                .Append("                        And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)   =@parAcmWorkUserNo " & vbCrLf)
            End If
            ' The pay-name filter uses the same fallback chain as 廠商 and a contains match, since
            ' the parameter is wrapped in "%".
            If parPayName <> Nothing Then
                .Append("                        And  IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) Like @parPayName " & vbCrLf)
            End If

            ' Prefixing "" turns Nothing into "", so only the exact strings "1" and "0" add a
            ' clause; any other value leaves acvExchNo unfiltered. With "1", a row passes when
            ' acvMoney > 0 and acvExchNo is non-empty, or when the kind-12 same-year
            ' acvAdjustMoney is above 0 and acvExchNo1 is non-empty.
            If "" & parAcvExchNoFlag = "1" Then
                .AppendLine("                        And")
                .AppendLine("                        (")
                .AppendLine("                           IsNull(acvExchNo,'') <> (Case When IsNull(acvMoney,0)>0 Then '' Else IsNull(acvExchNo,'') End)")
                .AppendLine("                           Or IsNull(acvExchNo1,'')<> (Case When (CASE WHEN acvMoney_Kind=12 AND EV.acmYear=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN acvAdjustMoney ELSE 0 END)>0 Then '' Else IsNull(acvExchNo1,'') End)")
                .AppendLine("                        )")
            ElseIf "" & parAcvExchNoFlag = "0" Then
                .AppendLine("                        And")
                .AppendLine("                        (")
                ' With "0", a row passes when acvMoney > 0 and acvExchNo is empty, or when
                ' acvMoney is 0, NULL or negative and acvExchNo equals the year as text; for
                ' example, acvMoney 0 in year 111 needs acvExchNo = "111". The acvExchNo1 test
                ' follows the same pattern using the adjustment amount.
                .AppendLine("                           IsNull(acvExchNo,'') = (Case When IsNull(EV.acvMoney,0)>0 Then '' Else convert(varchar,EV.acmYear) End)")
                .AppendLine("                           Or")
                .AppendLine("                           IsNull(acvExchNo1,'') = (Case When ")
                .AppendLine("                                                           (CASE WHEN acvMoney_Kind=12 AND EV.acmYear=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)>0 ")
                .AppendLine("                                                       Then '' ")
                .AppendLine("                                                        Else")
                .AppendLine("                                                            Convert(varchar, EV.acmYear)")
                .AppendLine("                                                       End)")
                .AppendLine("                        )")
            End If

            .Append("  --=====================================================================================     " & vbCrLf)
            .Append("               ) MyDS " & vbCrLf)
            ' The join key is built the same way as #TempReport6.ActKeys and must match it
            ' character for character. Year 111, acmNo 5, pay year 111, acpPayNo 3 and all other
            ' parts 0 give "111:5:0:0:0:0:0:111:3:0:0:0:5", where the last part is acmNoPrv or
            ' acmNo.
            .Append("                   Left Join  #TempReport6 R" & vbCrLf)
            .Append("                   On LTrim(MyDS.acmYear)+ ':' + LTrim(IsNull(MyDS.acmNo,0)) + ':' +  LTrim(IsNull(acvNo,0)) + ':' + LTrim(IsNull(MyDS.acmNo1,0)) + ':' +  LTrim(IsNull(acvNo1,0)) + ':' + LTrim(IsNull(MyDS.acmNo2,0)) + ':' +  LTrim(IsNull(acvNo2,0)) " & vbCrLf)
            .Append("                           + ':' + LTrim(IsNull(MyDS.acpPayYear,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo1,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo1,0))   +':'+ LTrim(IsNull(MyDS.acmNoPrv, MyDS.acmNo))   " & vbCrLf)
            .Append("                           = R.ActKeys  " & vbCrLf)
            .Append("       )MyDS" & vbCrLf)
            ' Grouping by 廠商 and 摘要 after the #TempReport6 override means two details with the
            ' same word number but different overridden values become separate report lines.
            .Append("        Group By acmWordNum, 廠商, 摘要    " & vbCrLf)
            .Append("   , NullIF(gov_y,''), NullIF(gov_n, '') " & vbCrLf)
            .Append("   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  " & vbCrLf)
            .Append("   , NullIF(report_y,''), NullIF(report_n,'')  " & vbCrLf)
            .Append("   , NullIF(judge_y,''), NullIF(judge_n,'') " & vbCrLf)
            .Append("   , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') " & vbCrLf)
            .Append("   , NullIF(check_y,''),  NullIF(check_n, '') " & vbCrLf)
            ' A group is kept when its carried-over amount is not '0' or its paid or advance sum
            ' is non-zero; groups with nothing carried over and no paid or advance amounts are
            ' dropped.
            .Append(" Having  [dbo].[GetCarryOverMoneyForFinalReport](max(MyDS.acmYear), max(MyDS.acmNo), null, max(MyDS.acmNo1), null, max(MyDS.acmNo2), null, max(MyDS.acpPayYear), max(MyDS.acpPayNo), null, '2') <> '0' " & vbCrLf)
            .Append("         OR  Sum(實支金額) <> 0 OR SUM(暫付金額) <> 0" & vbCrLf)
            ' This order matters only to callers that use the table directly, since ShowRpt06
            ' re-sorts through its DataView.
            .Append(" Order  By  Max(acmBgtYear), Max(acvPlanCode) " & vbCrLf)
        End With

        ' The command runs on parCn. The parameters added below must cover every @name appended
        ' above, and each is added under the same condition as its clause.
        Dim MyCmd As New SqlCommand
        With MyCmd
            .CommandText = mySQL.ToString
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                If SDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime)).Value = SDate
                End If
                If EDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime)).Value = EDate
                End If

                ' @AcmYear is bound as SmallInt and is used by both statements of the batch.
                .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt)).Value = acmYear
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar)).Value = parAcmWordNum
                End If
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt)).Value = acvOutlayYear
                End If
                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar)).Value = oulOutlayCode & "%"
                End If
                If plnPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar)).Value = plnPlanCode & "%"
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@acmWorkUnitNo", acmWorkUnitNo))
                End If
                If acmBgtUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar)).Value = acmBgtUnitNo
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar)).Value = acmWorkUnitNo
                End If
                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar)).Value = "%" & parPayName & "%"
                End If
                If parPassFlag <> Nothing Then
                    .Add(New SqlParameter("@parPassFlag", SqlDbType.VarChar)).Value = parPassFlag
                End If
                If parAcmWorkUserNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUserNo", SqlDbType.NVarChar)).Value = parAcmWorkUserNo
                End If
            End With
        End With
        ' On any exception the message is shown through WebMsgFun and the function ends without a
        ' Return, so VB hands the caller Nothing, which ShowRpt06 turns into an empty table.
        Try
            Return MsDbFun.GetDbTable(MyCmd, Nothing, Nothing)
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns grouped rows of the same shape as GetRpt06DT. In this query, memo1 becomes a
    ''' numbered reference, 保留金額 is summed per row from acvMoney, there is no pay-kind, acvExchNo or
    ''' work-user filter, and actPay1 is not joined.
    ''' </summary>
    Private Shared Function GetRpt06DTV1(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
        , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing _
        , Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing _
        , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
        , Optional ByVal parAcmWordNum As String = Nothing _
        , Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1 _
        , Optional ByVal Filter As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
        , Optional ByVal parPayName As String = Nothing _
        , Optional ByVal parPassFlag As String = Nothing _
        ) As DataTable
        Dim SDate As String, EDate As String
        Dim cn As SqlConnection = MsDbFun.NewConn

        SDate = WebDateFun.StrToDate(SDateStr)
        EDate = WebDateFun.StrToDate(EDateStr)

        Dim mySQL As New StringBuilder
        ' Called with 3 where GetRpt06DT passes 5; the returned table name becomes EV below.
        Dim TableName_Exec As String = Global.DB.IxreVio.DAT.ReportFun.CreatePayDetailTmpDT(EDate, SDate, 3, ToolsFun.StrFun.atoi(acmYear) _
            , True, True, True, True, True _
            , "##_TA", cn _
            , False _
            , "" _
            )
        With mySQL
            ' #TempMemoDT6 gives each distinct memo1 text of the year its own number through
            ' IDENTITY.
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                               IDENTITY(INT,1 ,1) AS DataNo" & vbCrLf)
            .Append("                               , memo1 " & vbCrLf)
            .Append("                               Into #TempMemoDT6 " & vbCrLf)
            .Append("                           From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
            .Append("                           Where E.prjYear=@AcmYear " & vbCrLf)
            If parPassFlag <> Nothing Then
                .Append("    And IsNull(ED.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                                PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
            .Append("                               , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
            .Append("                               , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
            ' Memo1 becomes '註' plus that number when the memo matched, so DataNo 3 gives "註3".
            ' With no match the concatenation is NULL, and IsNull falls back to the memo text
            ' itself.
            .Append("                               , proc_s, proc_p, proc_o, check_y, check_n, IsNull('註'+ Ltrim(DataNo), E.memo1) As Memo1 " & vbCrLf)
            .Append("                               , ED.CreateUser, null As LoginUser, ActKeys, PrjCaseKeys " & vbCrLf)
            .Append("                               Into #TempReport6 " & vbCrLf)
            .Append("                           From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
            .Append("                           Left Join #TempMemoDT6 M On M.memo1=E.memo1 " & vbCrLf)
            .Append("                           Where E.prjYear=@AcmYear  " & vbCrLf)
            If parPassFlag <> Nothing Then
                .Append("    And IsNull(ED.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)
            .Append(" Select " & vbCrLf)
            .Append("      Max( MyDS.acmBgtYear)  As acmBgtYear  " & vbCrLf)
            .Append("      , Max( 廠商) As 廠商, Max( 摘要) As 摘要, IsNull(Max(決標金額),0) As 決標金額 " & vbCrLf)
            .Append("      , Max(工作計畫) As 工作計畫, Sum(實支金額) As 實支金額 " & vbCrLf)
            .Append("      , Sum(暫付金額 ) As 暫付金額, Sum(保留金額) As 保留金額" & vbCrLf)
            .Append("      , Max(MyDS.acmYear) As acmYear, Max(acvPlanCode) as acvPlanCode" & vbCrLf)
            .Append("      , Max( acvOutlayYear) As acvOutlayYear, Max(acvOutlaycode) As acvOutlaycode " & vbCrLf)
            .Append("      , Max(acvPlanCode) As acvPlanCode, Max(acmProdCaseVDate) as acmProdCaseVDate" & vbCrLf)
            .Append("      , Max( acmProdCaseEDate) As acmProdCaseEDate " & vbCrLf)
            .Append("      , acmWordNum + '-' + LTrim(IsNull(Max(MyDS.acmno1),0)) +'-' +LTrim(IsNull(Max(MyDS.acmno2),0)) +'-' + LTrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +LTrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf)
            .Append("      , Max(MyDS.acmNo1) As acmNo1, Max(IsNull(MyDs.acmNo2,0)) As acmNo2 " & vbCrLf)
            .Append("      , Max(WorkDepName) as WorkDepName, Sum(acvAdjustMoney) As acvAdjustMoney " & vbCrLf)
            .Append("      , IsNull(Max(V1Money), Max(VMoney))  - ( Sum(實支金額 ) +  sum(acvAdjustMoney) + SUM(暫付金額) ) As VisaMoneyLeft " & vbCrLf)
            .Append("      , IsNull(Max(acpMarkDateP1), Max(acpMarkDateP)) AS acpMarkDate " & vbCrLf)
            .Append("      , Max(ContractEDate) As ContractEDate " & vbCrLf)
            .Append("      , Max(ContractBDate) As ContractBDate  " & vbCrLf)
            .Append("      , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
            .Append("      , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf)
            .Append("      , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
            .Append("      , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n " & vbCrLf)
            .Append("      , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o " & vbCrLf)
            .Append("      , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n " & vbCrLf)
            ' Only the last ten characters of the largest memo1 are kept, so a short reference
            ' such as "註3" passes whole while a long memo text is cut.
            .Append("      , Right(max(memo1),10) As memo1  " & vbCrLf)
            .Append("      ,  MAX(FootMemo) As FootMemo " & vbCrLf)
            .Append("  From ( " & vbCrLf)
            .Append("  --=====================================================================================     " & vbCrLf)
            .Append("       Select Distinct " & vbCrLf)
            .Append("                IsNull(IsNull(MyDS.acvOutlayYear,acmBgtYear), MyDS.acmYear) As acmBgtYear" & vbCrLf)
            .Append("                , IsNull(R.V2Money, MyDS.V2Money) As 決標金額" & vbCrLf)
            .Append("                , 工作計畫, 實支金額, 暫付金額, 保留金額, MyDS.acmYear" & vbCrLf)
            .Append("                , acvPlanCode as acvPlanCode, acvOutlayYear As acvOutlayYear" & vbCrLf)
            .Append("                , acvOutlaycode As acvOutlaycode, acmProdCaseEDate As acmProdCaseEDate" & vbCrLf)
            .Append("                , IsNull(R.ContractDate, acmProdCaseVDate ) as acmProdCaseVDate " & vbCrLf)
            .Append("                , acmWordNum, IsNull(MyDS.acpPayNo,0) As acpPayNo, IsNull(MyDS.acppayNo1,0) As acpPayNo1 " & vbCrLf)
            .Append("                , V1money, Vmoney, MyDs.acmNo1, IsNull(MyDs.acmNo2,0) As acmNo2 " & vbCrLf)
            .Append("                ,  WorkDepName, acvAdjustMoney As acvAdjustMoney " & vbCrLf)
            .Append("                , acpMarkDateP1, acpMarkDateP, R.ContractEDate, R.ContractBDate" & vbCrLf)
            .Append("                , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
            .Append("                , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o " & vbCrLf)
            .Append("                , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
            .Append("                , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n  " & vbCrLf)
            .Append("                , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o  " & vbCrLf)
            .Append("                , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n  " & vbCrLf)
            .Append("                , memo1   " & vbCrLf)
            .Append("                , IsNull(R.PayName, MyDS.廠商) As 廠商 " & vbCrLf)
            .Append("                , ISNULL(R.acmMemo, MyDS.摘要) AS 摘要 " & vbCrLf)
            .Append("                , (Select rptmemo From codReportMemo Where rptYear=MyDS.acmYear and rptcode='06' ) As FootMemo  " & vbCrLf)
            .Append("          From ( " & vbCrLf)       '確定要撈的acm，加上這個是防萬一有重覆主鍵的資料會造成重覆撈出
            .Append("  --=====================================================================================     " & vbCrLf)
            .Append("               Select Distinct  " & vbCrLf)
            .Append("                       M.acmBgtYear, EV.AcmYear " & vbCrLf)
            .Append("                       , IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) as 廠商 " & vbCrLf)
            .Append("                       , IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo) As 摘要 " & vbCrLf)
            .Append("                       , EV.V2Money  " & vbCrLf)
            .Append("                       , (Select plnPlanName From codPlanCode PND " & vbCrLf)
            .Append("                                   Where PND.codCodeVer = EV.acvOutlayYear " & vbCrLf)
            .Append("                                           And EV.acvPlanCode Like PND.plnPlanCode +'%'  " & vbCrLf)
            .Append("                                           AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  " & vbCrLf)
            .Append("                           ) As 工作計畫  " & vbCrLf)
            .Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf)
            .Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf)
            ' 保留金額 here is acvMoney for details whose acvMoney_Kind is below 10, and 0 otherwise;
            ' the outer query sums it per group.
            .Append("                       , (CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額  " & vbCrLf)
            .Append("                       , IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum))  As acmWordNum " & vbCrLf)
            .Append("                       , EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  " & vbCrLf)
            .Append("                       , M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   " & vbCrLf)
            .Append("                       , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2, EV.acvNo2" & vbCrLf)
            .Append("                       , EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1, EV.acvSubNo1 " & vbCrLf)
            .Append("                       , WD.dptName As WorkDepName, MP.acmProdCaseKind, EV.acvAdjustMoney, EV.VMoney, EV.V1Money " & vbCrLf)
            .Append("                       , EV.acpMarkDateP, EV.acpMarkDateP1, EV.acmNoPrv " & vbCrLf)
            .Append("               From " & vbCrLf)
            .Append("                   " & TableName_Exec & " EV " & vbCrLf)
            .Append("                   Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)  " & vbCrLf)
            .Append("                   Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf)
            ' actMain2 is joined on EV.acmNo1 directly here, so a NULL acmNo1 finds no actMain2
            ' row.
            .Append("                   Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2  " & vbCrLf)
            .Append("                   Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf)
            .Append("                   Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf)
            .Append("                   Left Join actMainProd MP On MP.acmYear= IsNull(M1.acmYear, M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf)
            .Append("                   Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf)
            .Append("                       Where EV.acmYear=@AcmYear " & vbCrLf)
            If parAcmWordNum <> Nothing Then
                .Append("                       And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum " & vbCrLf)
            End If
            If oulOutlayCode <> Nothing Then
                .Append("                       And EV.acvOutlayCode like @parOulCode " & vbCrLf)
            End If
            If acvOutlayYear > 0 Then
                .Append("                        And EV.acvOutlayYear =@parOulYear " & vbCrLf)
            End If
            If plnPlanCode <> Nothing Then
                .Append("                        And EV.acvPlanCode Like @parPlanCode " & vbCrLf)
            End If
            If acmBgtUnitNo <> Nothing Then
                .Append("                        And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @acmBgtUnitNo " & vbCrLf)
            End If
            If acmWorkUnitNo <> Nothing Then
                .Append("                        And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@acmWorkUnitNo " & vbCrLf)
            End If
            If parPayName <> Nothing Then
                .Append("                        And  IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) Like @parPayName " & vbCrLf)
            End If
            .Append("  --=====================================================================================     " & vbCrLf)
            .Append("               ) MyDS " & vbCrLf)
            .Append("                   Left Join  #TempReport6 R" & vbCrLf)
            .Append("                   On LTrim(MyDS.acmYear)+ ':' + LTrim(IsNull(MyDS.acmNo,0)) + ':' +  LTrim(IsNull(acvNo,0)) + ':' + LTrim(IsNull(MyDS.acmNo1,0)) + ':' +  LTrim(IsNull(acvNo1,0)) + ':' + LTrim(IsNull(MyDS.acmNo2,0)) + ':' +  LTrim(IsNull(acvNo2,0)) " & vbCrLf)
            .Append("                           + ':' + LTrim(IsNull(MyDS.acpPayYear,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo1,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo1,0))   +':'+ LTrim(IsNull(MyDS.acmNoPrv, MyDS.acmNo))   " & vbCrLf)
            .Append("                           = R.ActKeys  " & vbCrLf)
            .Append("       )MyDS" & vbCrLf)
            .Append("        Group By acmWordNum, 廠商, 摘要    " & vbCrLf)
            .Append("   , NullIF(gov_y,''), NullIF(gov_n, '') " & vbCrLf)
            .Append("   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  " & vbCrLf)
            .Append("   , NullIF(report_y,''), NullIF(report_n,'')  " & vbCrLf)
            .Append("   , NullIF(judge_y,''), NullIF(judge_n,'') " & vbCrLf)
            .Append("   , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') " & vbCrLf)
            .Append("   , NullIF(check_y,''),  NullIF(check_n, '') " & vbCrLf)
            ' A group is kept when any of the three sums is non-zero.
            .Append(" Having  Sum(保留金額) <>0 Or  Sum(實支金額) <>0 OR SUM(暫付金額) <> 0" & vbCrLf)
            .Append(" Order  By  Max(acmBgtYear), Max(acvPlanCode) " & vbCrLf)
        End With
        Dim MyCmd As New SqlCommand
        With MyCmd
            .CommandText = mySQL.ToString
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                If SDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime)).Value = SDate
                End If
                If EDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime)).Value = EDate
                End If
                .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt)).Value = acmYear
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar)).Value = parAcmWordNum
                End If
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt)).Value = acvOutlayYear
                End If
                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar)).Value = oulOutlayCode & "%"
                End If
                If plnPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar)).Value = plnPlanCode & "%"
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@acmWorkUnitNo", acmWorkUnitNo))
                End If
                If acmBgtUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar)).Value = acmBgtUnitNo
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar)).Value = acmWorkUnitNo
                End If
                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar)).Value = "%" & parPayName & "%"
                End If
                If parPassFlag <> Nothing Then
                    .Add(New SqlParameter("@parPassFlag", SqlDbType.VarChar)).Value = parPassFlag
                End If
            End With
        End With
        Try
            Return MsDbFun.GetDbTable(MyCmd, Nothing, Nothing)
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table shaped like the ficEntrustMemo select result, whose Memo holds every
    ''' memo of the year as numbered lines; memoYear is the requested year and memoNo is fixed at 1.
    ''' </summary>
    Public Shared Function GetAllMemoDT(ByVal parMemoYear As Integer) As DataTable
        Dim TempDT As DataTable
        ' The memos are requested in memoAliasNo order, which sets the order of the lines.
        TempDT = DAL.ficEntrustMemo.GetSelectDT(parMemoYear, 0, Nothing, Nothing, " memoAliasNo ", Nothing, Nothing, Nothing, Nothing)

        Dim ResultDT As DataTable
        Dim DR As DataRow
        Dim MyStr As New StringBuilder
        ' Clone copies only the column layout, so the single row added below is the only row
        ' returned.
        ResultDT = TempDT.Clone

        With MyStr
            ' Each memo becomes one CRLF-ended line, so alias 2 with memo "X" gives "註2：X". With
            ' no memos, the Memo value is an empty string.
            For Each DRTemp As DataRow In TempDT.Rows
                .Append("註" & DRTemp.Item(DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & DRTemp.Item(DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
            Next
        End With

        DR = ResultDT.NewRow
        DR.Item(DataModule.ficEntrustMemo.TableColName.memoYear) = parMemoYear
        DR.Item(DataModule.ficEntrustMemo.TableColName.memoNo) = 1
        DR.Item(DataModule.ficEntrustMemo.TableColName.Memo) = MyStr.ToString
        ResultDT.Rows.Add(DR)

        Return ResultDT
    End Function

    ''' <summary>
    ''' Rebuilds the footnote that GetRpt06DT reads as FootMemo. It uses the same numbered-line text
    ''' as GetAllMemoDT and stores it in codReportMemo under code '06' for the year, so it has to
    ''' run after the memos change for the report to show them.
    ''' </summary>
    Public Shared Sub UpdateCodReportMemo(ByVal parMemoYear As Integer)
        Dim TempDT As DataTable
        Dim DBParams As MyDBTools.DBBaseTool.ParameterCollection
        TempDT = DAL.ficEntrustMemo.GetSelectDT(parMemoYear, 0, Nothing, Nothing, " memoAliasNo ", Nothing, Nothing, Nothing, Nothing)

        Dim MyStr As New StringBuilder

        For Each DRTemp As DataRow In TempDT.Rows
            MyStr.Append("註" & DRTemp.Item(DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & DRTemp.Item(DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
        Next

        Dim sbSQL As String
        ' The delete followed by the insert in one batch keeps a single '06' row per year, which
        ' the scalar FootMemo subquery in GetRpt06DT needs; rptMemoNo is left NULL.
        sbSQL = " Delete From codReportMemo Where rptYear=@parRptYear And rptCode='06' ;" & vbCrLf & _
        " Insert Into codReportMemo(RptYear, RptCode, rptMemoNo, RptMemo ) " & vbCrLf & _
        "               Values (@parRptYear, '06', Null, @parMemo) "
        DBParams = New MyDBTools.DBBaseTool.ParameterCollection
        DBParams.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parRptYear", parMemoYear, SqlDbType.SmallInt))
        ' The memo is bound as NVarChar so the '註' and '：' characters are stored as written.
        DBParams.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMemo", MyStr.ToString, SqlDbType.NVarChar))
        MyDBTools.DBSQLTool.GetDBExec(sbSQL, DBParams)

    End Sub
End Class
