Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports ToolsFun
Imports DB.IxreVio.DAT
Imports DB.Base.BIZ.BaseBiz

''' <summary>
''' Holds the data for report 06 of entrusted spending: the detail query, the layout with
''' subtotals and totals, and the year's footnote text stored in codReportMemo under code '06'.
''' </summary>
Public Class Report6
    ''' <summary>ShowRpt06報表-未單位折合</summary>
    Public Shared Function ShowRpt06(Optional ByVal GroupOrder As String = Nothing _
                   , Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
                   , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acmTeaCode As String = Nothing _
                   , Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing _
                   , Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing _
                   , Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing _
                   , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
                   , Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing _
                   , Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing _
                   , Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False _
                    , Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False _
                    , Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing _
                    , Optional EMonth As Integer = -1, Optional SMonth As Integer = -1, Optional Filter As String = Nothing _
                    , Optional parPayName As String = Nothing, Optional parPassFlag As String = Nothing, Optional parTmpTableName As String = Nothing) As DataTable
        ' Turns the detail rows into the report layout: one row per contract, a 小計 row per
        ' work plan, a 年度總計 row per budget year and a final 總計 row. Running sums are kept at
        ' all three levels in parallel.
        Dim DT As New DataTable
        Dim DT1 As DataTable
        Dim MySDate, MyEDate As String
        Dim i, k As Integer
        Dim MyRow As DataRow
        Dim TmpDateStr As String

        k = 0

        ' This connection serves the per-row plan lookups in the loop and is closed in the
        ' Finally block once the table is built or the build fails.
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        cn.Open()
        Try

        MySDate = WebDateFun.StrToDate(SDateStr, 0)
        MyEDate = WebDateFun.StrToDate(EDateStr, 0)
        '拿資料

        Dim parEDate As String = EDateStr
        Dim parSDate As String = SDateStr
        Dim parAcmYear As Integer = acmYear
        Dim parOulYear As Integer = acvOutlayYear
        Dim parAcmBgtUnitNo As String = acmBgtUnitNo
        Dim parAcmWorkUnitNo As String = acmWorkUnitNo
        Dim parPlanCode As String = plnPlanCode
        Dim parOutlayCode As String = oulOutlayCode
        Dim parAcmWordNum As String = acmWordNum
        Dim parSelectField As String = SelectField
        DT = GetRpt06DT(parEDate, parSDate, parAcmYear, parOulYear, parAcmBgtUnitNo, parAcmWorkUnitNo, parPlanCode, parOutlayCode, parAcmWordNum _
                        , parSelectField, Nothing, Nothing, EMonth:=-1, SMonth:=-1, Filter:=Nothing, parCn:=Nothing, parPayName:=parPayName, parPassFlag:=parPassFlag _
                        , parAcmWorkUserNo:=acmWorkUserNo, parTmpTableName:=parTmpTableName)
        If DT Is Nothing Then DT = New DataTable
        '傳回的欄位
        DT1 = New DataTable
        ' Columns added without a type are String. Sums and counters are stored as text, so
        ' consumers must parse the numbers back.
        DT1.Columns.Add("DataNo")
        DT1.Columns.Add("AcmYear")
        DT1.Columns.Add("PayName")
        DT1.Columns.Add("AcmMemo")
        DT1.Columns.Add("Visa2Money")
        DT1.Columns.Add("ContractDate")
        DT1.Columns.Add("ContractBDate")
        DT1.Columns.Add("ContractEDate")
        DT1.Columns.Add("acvPlanCode")
        DT1.Columns.Add("PlanName")
        DT1.Columns.Add("AcpPayMoney")
        DT1.Columns.Add("VisaMoney")
        DT1.Columns.Add("ReserveMoney")
        DT1.Columns.Add("TotalMoney")
        DT1.Columns.Add("DataDate")
        DT1.Columns.Add("MyField1")
        DT1.Columns.Add("acmWordNum")
        DT1.Columns.Add("acmBgtYear")

        DT1.Columns.Add("WorkDepName")
        DT1.Columns.Add("FootMemo")

        With DT1.Columns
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

        DT1.Columns.Add("ColorVal")
        Dim TmpPlanCodeStr As String = ""
        Dim TmpPlanNameStr As String = ""
        Dim PlanBgtYearStr As String = ""
        Dim BgtYearint As Integer = 0
        Dim AllSumBgtVal As Double = 0

        Dim myPlnDt As DataTable
        Dim myPlanCode, myPlanName As String


        Dim SumV As Double = 0 '總計的決標金額加總
        Dim SumAcpPayMoney As Double = 0 '總計的實支加總
        Dim SumVisaMoney As Double = 0 '總計的暫付加總
        Dim SumReserveMoney As Double = 0 '總計的保留加總
        Dim SumTotalMoney As Double = 0 '總計的總額加總

        Dim Sum2 As Double = 0 '每個工作計畫的決標金額加總
        Dim SumAcpPayMoney2 As Double = 0 '每個工作計畫的實支加總
        Dim SumVisaMoney2 As Double = 0 '每個工作計畫的暫付加總
        Dim SumReserveMoney2 As Double = 0 '每個工作計畫的保留加總
        Dim SumTotalMoney2 As Double = 0 '每個工作計畫的總額加總

        Dim Sum3 As Double = 0 '每個預算年度的決標金額加總
        Dim SumAcpPayMoney3 As Double = 0 '每個預算年度的實支加總
        Dim SumVisaMoney3 As Double = 0 '每個預算年度的暫付加總
        Dim SumReserveMoney3 As Double = 0 '每個預算年度的保留加總
        Dim SumTotalMoney3 As Double = 0 '每個預算年度的總額加總

        Dim BudgetVal As Double
        Dim BgtFinalFlag As Boolean = False

        With DT
            ' With RowFilter cleared and no Sort set, the view follows query order. The
            ' grouping therefore relies on GetRpt06DT sorting by acmBgtYear first. Rows of one
            ' plan that are not adjacent produce more than one subtotal.
            If .Rows.Count > 0 Then
                .DefaultView.RowFilter = ""
            End If
            If .DefaultView.Count > 0 Then
                For i = 0 To .DefaultView.Count - 1
                    '有些預算年度會帶不到工作計畫，所以這邊要多帶出當年度的工作計畫，機關要求的。
                    Dim PlanParams As New MyDBTools.DBBaseTool.ParameterCollection
                    PlanParams.Add(GetSqlParameter("@parAcvPlanCode", DT.DefaultView(i).Item("acvPlanCode") & "", SqlDbType.VarChar))
                    ' This runs one lookup per detail row on the connection opened above. It
                    ' matches plan rows whose code is a prefix of the row's acvPlanCode and
                    ' whose level range covers 3; a null plnLevelEnd means the single level
                    ' plnLevel. For example, "A1203" matches a level-3 plan "A12". Only the
                    ' first match is used.
                    myPlnDt = MsDbFun.GetDbTable(DB.BasicData.DAT.BasicData.GetPlanSql(" Select plnPlanCode,  plnPlanName, codCodeVer " _
                                   , DT.DefaultView(i).Item("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, False _
                                   , " And (@parAcvPlanCode LIKE plnPlanCode + '%') AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))" _
                                   , 1, "codPlanCode"), PlanParams, cn, Nothing, -1)

                    ' When no plan matches, code and name become "", so all unmatched rows of
                    ' one budget year form a single group with an empty plan.
                    If myPlnDt.Rows.Count > 0 Then
                        myPlanCode = myPlnDt.Rows(0)("plnPlanCode")
                        myPlanName = myPlnDt.Rows(0)("plnPlanName")
                    Else
                        myPlanCode = ""
                        myPlanName = ""
                    End If

                    ' A subtotal is written whenever the level-3 plan or the budget year
                    ' changes. This check runs before PlanBgtYearStr is refreshed below, so
                    ' its budget lookup still uses the outlay year of the group being closed.
                    ' The i > 0 guard stops a subtotal from appearing before the first detail
                    ' row, because TmpPlanCodeStr and BgtYearint start as "" and 0.
                    Dim ClosePlanCodeStr As String = TmpPlanCodeStr
                    If TmpPlanCodeStr <> myPlanCode OrElse BgtYearint <> Val(DT.DefaultView(i)("acmBgtYear") & "") Then
                        If i > 0 Then
                            MyRow = DT1.NewRow
                            k = k + 1
                            ' "0000#" pads to at least five digits (7 gives "00007", 123 gives
                            ' "00123"). k counts detail, subtotal and total rows alike, so
                            ' numbering runs on across every row kind.
                            MyRow("DataNo") = Format(k, "0000#")
                            MyRow("AcmYear") = ""
                            MyRow("PayName") = ""
                            MyRow("AcmMemo") = "小計"
                            MyRow("Visa2Money") = Sum2
                            MyRow("ContractDate") = ""
                            MyRow("ContractBDate") = ""
                            MyRow("ContractEDate") = ""
                            MyRow("acvPlanCode") = TmpPlanCodeStr
                            ' 36 marks plan subtotal rows and 15 marks year-total and
                            ' grand-total rows. Detail rows leave ColorVal empty.
                            MyRow("ColorVal") = 36
                            MyRow("AcpPayMoney") = SumAcpPayMoney2
                            MyRow("VisaMoney") = SumVisaMoney2
                            MyRow("ReserveMoney") = SumReserveMoney2
                            MyRow("TotalMoney") = SumTotalMoney2
                            ' acmYear 112 gives "中華民國 112 年度", and every row of the report
                            ' carries this same label.
                            MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                            BudgetVal = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, PlanBgtYearStr, Nothing, Nothing, Nothing _
                            , Nothing, Nothing, TmpPlanCodeStr, "0251", Nothing, 0, 0, 0, 0) & "")
                            ' The budget text, and this plan's share of the grand budget, are
                            ' added only when the closing group's outlay year equals the
                            ' report year or BgtFinalFlag is set. Otherwise PlanName stays
                            ' empty on the subtotal row. PlanBgtYearStr is a String compared
                            ' with the Integer acmYear, so VB converts it before comparing.
                            If PlanBgtYearStr = acmYear Or BgtFinalFlag Then
                                ' The budget is shown in thousands and rounded by the "#,0"
                                ' format, so 12,345,678 becomes "12,346千元".
                                MyRow("PlanName") = TmpPlanNameStr & "(預算總數 " & Format((BudgetVal / 1000), "#,0") & "千元)"
                                AllSumBgtVal = AllSumBgtVal + BudgetVal
                            End If

                            DT1.Rows.Add(MyRow)

                            TmpPlanCodeStr = myPlanCode
                            TmpPlanNameStr = myPlanName

                            Sum2 = 0
                            SumAcpPayMoney2 = 0
                            SumVisaMoney2 = 0
                            SumReserveMoney2 = 0
                            SumTotalMoney2 = 0
                        End If

                    End If
                    If BgtYearint <> Val(DT.DefaultView(i)("acmBgtYear") & "") Then
                        If i > 0 Then
                            MyRow = DT1.NewRow
                            k = k + 1
                            MyRow("DataNo") = Format(k, "0000#")
                            MyRow("AcmYear") = ""
                            MyRow("PayName") = ""
                            ' The label uses the previous row's budget year because BgtYearint
                            ' only moves to the new year below. For example, closing year 111
                            ' gives "111年度總計".
                            MyRow("AcmMemo") = Val(DT.DefaultView(i - 1)("acmBgtYear") & "") & "年度總計"
                            MyRow("Visa2Money") = Sum3
                            MyRow("ContractDate") = ""
                            MyRow("ContractBDate") = ""
                            MyRow("ContractEDate") = ""
                            MyRow("acvPlanCode") = TmpPlanCodeStr
                            MyRow("ColorVal") = 15
                            MyRow("AcpPayMoney") = SumAcpPayMoney3
                            MyRow("VisaMoney") = SumVisaMoney3
                            MyRow("ReserveMoney") = SumReserveMoney3
                            MyRow("TotalMoney") = SumTotalMoney3
                            MyRow("DataDate") = "中華民國 " & acmYear & " 年度"

                            ' Unlike the subtotal lookups, this call passes Nothing where they
                            ' pass "0251".
                            BudgetVal = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, PlanBgtYearStr, Nothing, Nothing, Nothing _
                            , Nothing, Nothing, ClosePlanCodeStr, Nothing, Nothing, 0, 0, 0, 0) & "")
                            MyRow("PlanName") = "預算總數 " & Format((BudgetVal / 1000), "#,0") & "千元"
                            DT1.Rows.Add(MyRow)

                            Sum3 = 0
                            SumAcpPayMoney3 = 0
                            SumVisaMoney3 = 0
                            SumReserveMoney3 = 0
                            SumTotalMoney3 = 0
                        End If
                        BgtYearint = Val(DT.DefaultView(i)("acmBgtYear") & "")

                    End If
                    ' This is set after both the subtotal and year-total checks, so their
                    ' budget lookups use the outlay year of the group being closed.
                    PlanBgtYearStr = DT.DefaultView(i)("acvOutlayYear")

                    MyRow = DT1.NewRow
                    k = k + 1
                    MyRow("DataNo") = Format(k, "0000#")
                    MyRow("AcmYear") = DT.DefaultView(i)("AcmYear")
                    ' 廠商, 摘要, 決標金額, 實支金額, 暫付金額 and 保留金額 are aliases created in GetRpt06DT's
                    ' select list. Renaming them there breaks these reads.
                    MyRow("PayName") = DT.DefaultView(i)("廠商")
                    MyRow("AcmMemo") = DT.DefaultView(i)("摘要")
                    ' The text replaces the amount only in this display column. Sum2, Sum3 and
                    ' SumV still add 決標金額 for these rows.
                    If DT.DefaultView(i)("NoV2MoneyFlag") & "" <> "" Then
                        MyRow("Visa2Money") = "無簽約"
                    Else
                        MyRow("Visa2Money") = DT.DefaultView(i)("決標金額")
                    End If

                    ' An empty date leaves TmpDateStr empty and skips the trim. When the first
                    ' dot-separated part starts with "0", exactly one leading character is
                    ' dropped, so "099.05.01" becomes "99.05.01".
                    TmpDateStr = WDateToCDateStyle1(DT.DefaultView(i)("ContractDate") & "").Replace("/", ".")
                    If TmpDateStr <> "" Then
                        If Left(TmpDateStr.Split(".")(0), 1) = "0" Then TmpDateStr = Right(TmpDateStr, TmpDateStr.Length - 1)
                    End If
                    MyRow("ContractDate") = TmpDateStr

                    ' The start date falls back to acmProdCaseVDate when ContractBDate is null
                    ' or empty.
                    If DT.DefaultView(i)("ContractBDate") & "" <> "" Then
                        TmpDateStr = (DT.DefaultView(i)("ContractBDate") & "")
                    Else
                        TmpDateStr = DT.DefaultView(i)("acmProdCaseVDate") & ""
                    End If
                    TmpDateStr = WDateToCDateStyle1(TmpDateStr).Replace("/", ".")
                    If TmpDateStr <> "" Then
                        If Left(TmpDateStr.Split(".")(0), 1) = "0" Then TmpDateStr = Right(TmpDateStr, TmpDateStr.Length - 1)
                    End If
                    MyRow("ContractBDate") = TmpDateStr


                    ' The end date falls back to acpMarkDate, and only that fallback gets the
                    ' leading-zero trim. The ContractEDate path is trimmed of spaces but keeps
                    ' a leading zero.
                    If (DT.DefaultView(i)("ContractEDate") & "") = "" Then
                        TmpDateStr = WDateToCDateStyle1(DT.DefaultView(i)("acpMarkDate") & "").Replace("/", ".")
                        If TmpDateStr <> "" Then
                            If Left(TmpDateStr.Split(".")(0), 1) = "0" Then TmpDateStr = Right(TmpDateStr, TmpDateStr.Length - 1)
                        End If
                    Else
                        TmpDateStr = WDateToCDateStyle1(Trim(DT.DefaultView(i)("ContractEDate") & "")).Replace("/", ".")
                    End If
                    MyRow("ContractEDate") = TmpDateStr

                    MyRow("WorkDepName") = DT.DefaultView(i)("WorkDepName") & ""
                    MyRow("FootMemo") = DT.DefaultView(i)("FootMemo") & ""

                    MyRow("gov_y") = DT.DefaultView(i)("gov_y")
                    MyRow("gov_n") = DT.DefaultView(i)("gov_n")
                    MyRow("auth_a") = DT.DefaultView(i)("auth_a")
                    MyRow("auth_s") = DT.DefaultView(i)("auth_s")
                    MyRow("auth_o") = DT.DefaultView(i)("auth_o")
                    MyRow("report_y") = DT.DefaultView(i)("report_y")
                    MyRow("report_n") = DT.DefaultView(i)("report_n")
                    MyRow("judge_y") = DT.DefaultView(i)("judge_y")
                    MyRow("judge_n") = DT.DefaultView(i)("judge_n")
                    MyRow("proc_s") = DT.DefaultView(i)("proc_s")
                    MyRow("proc_p") = DT.DefaultView(i)("proc_p")
                    MyRow("proc_o") = DT.DefaultView(i)("proc_o")
                    MyRow("check_y") = DT.DefaultView(i)("check_y")
                    MyRow("check_n") = DT.DefaultView(i)("check_n")

                    ' When both notes exist they are joined with "、", so "註1" and "附件" give
                    ' "註1、附件". Without memo1, attachMemo is used alone.
                    If DT.DefaultView(i)("memo1") & "" = "" Then
                        MyRow("memo1") = DT.DefaultView(i)("attachMemo") & ""
                    Else
                        MyRow("memo1") = DT.DefaultView(i)("memo1") & IIf((DT.DefaultView(i)("attachMemo") & "") <> "", "、", "") & DT.DefaultView(i)("attachMemo")
                    End If

                    MyRow("acvPlanCode") = myPlanCode
                    MyRow("PlanName") = myPlanName

                    ' Taking the running plan code and name from this detail row is what lets
                    ' the next subtotal carry the closing group's plan. The assignment in the
                    ' subtotal block above is overwritten here in the same pass.
                    TmpPlanCodeStr = MyRow("acvPlanCode")
                    TmpPlanNameStr = MyRow("PlanName")

                    ' Appending "" turns DBNull into "", and Val("") is 0. A null amount
                    ' therefore counts as zero in the row and in every running sum.
                    MyRow("AcpPayMoney") = Val(DT.DefaultView(i)("實支金額") & "")
                    ' The report's VisaMoney is filled from 暫付金額, the alias of AcpTempPayMoney
                    ' in GetRpt06DT. It does not come from the source VisaMoney column, which
                    ' is aliased 應付金額.
                    MyRow("VisaMoney") = Val(DT.DefaultView(i)("暫付金額") & "")
                    MyRow("ReserveMoney") = Val(DT.DefaultView(i)("保留金額") & "")
                    ' The row total is paid + advanced + reserved, for example 100 + 20 + 5 =
                    ' 125. The three running totals below add the same sum.
                    MyRow("TotalMoney") = Val(MyRow("AcpPayMoney") & "") + Val(MyRow("VisaMoney") & "") + Val(MyRow("ReserveMoney") & "")
                    MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                    MyRow("acmBgtYear") = Val(DT.DefaultView(i)("acmBgtYear") & "")
                    MyRow("acmWordNum") = DT.DefaultView(i)("acmWordNum")

                    Sum2 = Sum2 + Val(DT.DefaultView(i)("決標金額") & "")
                    SumAcpPayMoney2 = SumAcpPayMoney2 + Val(DT.DefaultView(i)("實支金額") & "")
                    SumVisaMoney2 = SumVisaMoney2 + Val(DT.DefaultView(i)("暫付金額") & "")
                    SumReserveMoney2 = SumReserveMoney2 + Val(DT.DefaultView(i)("保留金額") & "")
                    SumTotalMoney2 = SumTotalMoney2 + Val(MyRow("AcpPayMoney") & "") + Val(MyRow("VisaMoney") & "") + Val(MyRow("ReserveMoney") & "")

                    Sum3 = Sum3 + Val(DT.DefaultView(i)("決標金額") & "")
                    SumAcpPayMoney3 = SumAcpPayMoney3 + Val(DT.DefaultView(i)("實支金額") & "")
                    SumVisaMoney3 = SumVisaMoney3 + Val(DT.DefaultView(i)("暫付金額") & "")
                    SumReserveMoney3 = SumReserveMoney3 + Val(DT.DefaultView(i)("保留金額") & "")
                    SumTotalMoney3 = SumTotalMoney3 + Val(MyRow("AcpPayMoney") & "") + Val(MyRow("VisaMoney") & "") + Val(MyRow("ReserveMoney") & "")

                    SumV = SumV + Val(DT.DefaultView(i)("決標金額") & "")
                    SumAcpPayMoney = SumAcpPayMoney + Val(DT.DefaultView(i)("實支金額") & "")
                    SumVisaMoney = SumVisaMoney + Val(DT.DefaultView(i)("暫付金額") & "")
                    SumReserveMoney = SumReserveMoney + Val(DT.DefaultView(i)("保留金額") & "")
                    SumTotalMoney = SumTotalMoney + Val(MyRow("AcpPayMoney") & "") + Val(MyRow("VisaMoney") & "") + Val(MyRow("ReserveMoney") & "")

                    DT1.Rows.Add(MyRow)
                    ' The last detail row always closes the report with a plan subtotal, a
                    ' year total and the grand total, in that order, because no later row will
                    ' trigger the breaks above.
                    If i = .DefaultView.Count - 1 Then
                        '最後一筆，寫入預算小計、年度總計與總計
                        MyRow = DT1.NewRow
                        k = k + 1
                        MyRow("DataNo") = Format(k, "0000#")
                        MyRow("AcmYear") = ""
                        MyRow("PayName") = ""
                        MyRow("AcmMemo") = "小計"
                        MyRow("Visa2Money") = Sum2
                        MyRow("ContractDate") = ""
                        MyRow("ContractBDate") = ""
                        MyRow("ContractEDate") = ""
                        MyRow("ColorVal") = 36
                        MyRow("acvPlanCode") = myPlanCode
                        MyRow("AcpPayMoney") = SumAcpPayMoney2
                        MyRow("VisaMoney") = SumVisaMoney2
                        MyRow("ReserveMoney") = SumReserveMoney2
                        MyRow("TotalMoney") = SumTotalMoney2
                        MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                        BudgetVal = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, PlanBgtYearStr, Nothing, Nothing, Nothing _
                        , Nothing, Nothing, TmpPlanCodeStr, "0251", Nothing, 0, 0, 0, 0) & "")
                        If PlanBgtYearStr = acmYear Or BgtFinalFlag Then
                            MyRow("PlanName") = myPlanName & "(預算總數 " & Format((BudgetVal / 1000), "#,0") & "千元)"
                            AllSumBgtVal = AllSumBgtVal + BudgetVal
                        End If

                        DT1.Rows.Add(MyRow)

                        MyRow = DT1.NewRow
                        k = k + 1
                        MyRow("DataNo") = Format(k, "0000#")
                        MyRow("AcmYear") = ""
                        MyRow("PayName") = ""
                        MyRow("AcmMemo") = Val(DT.DefaultView(i)("acmBgtYear") & "") & "年度總計"
                        MyRow("Visa2Money") = Sum3
                        MyRow("ContractDate") = ""
                        MyRow("ContractBDate") = ""
                        MyRow("ContractEDate") = ""
                        MyRow("acvPlanCode") = TmpPlanCodeStr
                        MyRow("ColorVal") = 15
                        MyRow("AcpPayMoney") = SumAcpPayMoney3
                        MyRow("VisaMoney") = SumVisaMoney3
                        MyRow("ReserveMoney") = SumReserveMoney3
                        MyRow("TotalMoney") = SumTotalMoney3
                        MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                        ' This makes the same year-level lookup as the year total in the loop.
                        BudgetVal = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, PlanBgtYearStr, Nothing, Nothing, Nothing _
                        , Nothing, Nothing, TmpPlanCodeStr, Nothing, Nothing, 0, 0, 0, 0) & "")
                        MyRow("PlanName") = "預算總數 " & Format((BudgetVal / 1000), "#,0") & "千元"

                        DT1.Rows.Add(MyRow)
                        Sum3 = 0
                        SumAcpPayMoney3 = 0
                        SumReserveMoney3 = 0
                        SumTotalMoney3 = 0

                        MyRow = DT1.NewRow
                        k = k + 1
                        MyRow("DataNo") = Format(k, "0000#")
                        MyRow("AcmYear") = ""
                        MyRow("PayName") = ""
                        MyRow("AcmMemo") = "總計"
                        MyRow("Visa2Money") = SumV
                        MyRow("ContractDate") = ""
                        MyRow("ContractBDate") = ""
                        MyRow("ContractEDate") = ""
                        MyRow("ColorVal") = 15
                        MyRow("acvPlanCode") = ""
                        MyRow("AcpPayMoney") = SumAcpPayMoney
                        MyRow("VisaMoney") = SumVisaMoney
                        MyRow("ReserveMoney") = SumReserveMoney
                        MyRow("TotalMoney") = SumTotalMoney
                        MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                        ' The grand-total budget sums only the plan budgets that passed the
                        ' year test of the plan subtotals; year totals add nothing to it. For
                        ' example, plans of 5,000,000 and 3,000,000 give "預算總數 8,000千元". The
                        ' text goes in MyField1, not PlanName.
                        MyRow("MyField1") = "預算總數 " & Format((AllSumBgtVal / 1000), "#,0") & "千元"

                        DT1.Rows.Add(MyRow)
                        TmpPlanCodeStr = ""
                        Sum2 = 0
                        SumAcpPayMoney2 = 0
                        SumTotalMoney2 = 0
                    End If
                Next
            Else
                ' An empty result yields a single zero 小計 row with no DataNo and no year-total
                ' or grand-total rows.
                MyRow = DT1.NewRow
                MyRow("AcmYear") = ""
                MyRow("PayName") = ""
                MyRow("AcmMemo") = "小計"
                MyRow("Visa2Money") = 0
                MyRow("ContractDate") = ""
                MyRow("ContractBDate") = ""
                MyRow("ContractEDate") = ""
                MyRow("ColorVal") = 36
                MyRow("acvPlanCode") = ""
                MyRow("PlanName") = ""
                MyRow("AcpPayMoney") = 0
                MyRow("VisaMoney") = "0"
                MyRow("ReserveMoney") = "0"
                MyRow("TotalMoney") = 0
                MyRow("DataDate") = "中華民國 " & acmYear & " 年度"
                DT1.Rows.Add(MyRow)
            End If

        End With
        DT = DT1
        DT.Dispose()
        Finally
            MsDbFun.CloseConn(cn)
        End Try
        Return DT

    End Function

    '取回決算明細資料
    Public Shared Function GetRpt06DT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
        , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing _
        , Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing _
        , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
        , Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing _
        , Optional EMonth As Integer = -1, Optional SMonth As Integer = -1, Optional Filter As String = Nothing, Optional parCn As SqlConnection = Nothing _
        , Optional ByVal parPayName As String = Nothing, Optional ByVal parPassFlag As String = Nothing _
        , Optional ByVal parAcmWorkUserNo As String = Nothing _
        , Optional parTmpTableName As String = Nothing) As DataTable
        ' Every optional String filter is skipped when it is Nothing or "", since VB compares
        ' Nothing as equal to "". acvOutlayYear filters only when it is greater than 0.
        Dim parSDate As String
        Dim parEDate As String
        Dim DT As DataTable = Nothing
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        parSDate = WebDateFun.StrToDate(SDateStr, 0)
        parEDate = WebDateFun.StrToDate(EDateStr, 0)
        Dim sbCmdStr As New Text.StringBuilder()
        With sbCmdStr
            .AppendLine(" Select ")
            .AppendLine(" * ")
            .AppendLine(" , PayName As 廠商, acmMemo As 摘要,  V2Money As 決標金額")
            .AppendLine(" , ContractEDateMemo,  PlanName As 工作計畫")
            .AppendLine(" , AcpPayMoney As 實支金額, VisaMoney As 應付金額")
            .AppendLine(" , ReserveMoney As 保留金額")
            .AppendLine(" , AcpTempPayMoney As 暫付金額")
            ' This scalar subquery fails if more than one codReportMemo row exists for the
            ' year and code '06'. UpdateCodReportMemo replaces the row rather than adding one.
            .AppendLine(" , (Select rptmemo From codReportMemo Where rptYear= prjYear and rptcode='06' ) As FootMemo  ")
            .AppendLine(" , prjYear As acmYear")
            .AppendLine(" , attachMemo ")
            .AppendLine("   From ficEntrustDataFinal EV")
            .AppendLine("   Where prjYear=@parAcmYear ")
            If parAcmWordNum <> Nothing Then
                .Append(" And EV.acmWordNum =@parAcmWordNum " & vbCrLf)
            End If
            If oulOutlayCode <> Nothing Then
                .Append(" And EV.acvOutlayCode Like @parOulCode " & vbCrLf)
            End If
            If acvOutlayYear > 0 Then
                .Append("                        And  EV.acvOutlayYear =@parOulYear " & vbCrLf)
            End If
            If plnPlanCode <> Nothing Then
                .Append("                        And EV.acvPlanCode Like @parPlanCode " & vbCrLf)
            End If
            If acmWorkUnitNo <> Nothing Then
                .Append("                        And EV.acmWorkUnitNo = @parAcmWorkUnitNo " & vbCrLf)
            End If
            If parAcmWorkUserNo <> Nothing Then
                .Append("                        And EV.acmWorkUserNo =@parAcmWorkUserNo " & vbCrLf)
            End If
            If parPassFlag <> Nothing Then
                .Append("                        And IsNull(EV.PassFlag,'0')=@parPassFlag " & vbCrLf)
            End If
            If parPayName <> Nothing Then
                .Append("                        And  EV.PayName Like @parPayName " & vbCrLf)
            End If
            ' Budget year descending comes first because ShowRpt06 breaks groups on adjacent
            ' rows.
            .Append(" Order By acmBgtYear Desc, PlanName, 廠商, acvPlanCode  ")
        End With

        Dim MyCmd As New SqlCommand
        With MyCmd
            .CommandText = sbCmdStr.ToString
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                If parSDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    MyCmd.Parameters("@SDate").Value = parSDate
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    MyCmd.Parameters("@EDate").Value = parEDate
                End If
                ' The parameter is SmallInt, so acmYear must lie within -32768..32767.
                .Add(New SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                MyCmd.Parameters("@parAcmYear").Value = acmYear
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmWordNum").Value = parAcmWordNum
                End If
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt))
                    MyCmd.Parameters("@parOulYear").Value = acvOutlayYear
                End If
                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar))
                    ' The trailing "%" makes this a prefix match, so "51" matches "5101". The
                    ' plan code below works the same way.
                    MyCmd.Parameters("@parOulCode").Value = oulOutlayCode & "%"
                End If
                If plnPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar))
                    MyCmd.Parameters("@parPlanCode").Value = plnPlanCode & "%"
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@acmWorkUnitNo", acmWorkUnitNo))
                End If
                If acmBgtUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmBgtUnitNo").Value = acmBgtUnitNo
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmWorkUnitNo").Value = acmWorkUnitNo
                End If
                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar))
                    ' Wrapping the text in "%" on both sides matches any vendor name that
                    ' contains it.
                    MyCmd.Parameters("@parPayName").Value = "%" & parPayName & "%"
                End If

                If parPassFlag <> Nothing Then
                    .Add(New SqlParameter("@parPassFlag", SqlDbType.VarChar))
                    MyCmd.Parameters("@parPassFlag").Value = parPassFlag
                End If

                If parAcmWorkUserNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUserNo", SqlDbType.NVarChar))
                    MyCmd.Parameters("@parAcmWorkUserNo").Value = parAcmWorkUserNo
                End If

            End With
        End With
        ' On failure the message is shown and Nothing is returned, because DT is assigned only
        ' on success.
        Try
            DT = MsDbFun.GetDbTable(MyCmd, Nothing, Nothing, -1)

            GetRpt06DT = DT
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            GetRpt06DT = DT
        End Try
    End Function
    '取回決算明細資料
    Private Shared Function GetRpt06DTV1(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
        , Optional ByVal acmYear As Integer = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing _
        , Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing _
        , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
        , Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing _
        , Optional EMonth As Integer = -1, Optional SMonth As Integer = -1, Optional Filter As String = Nothing, Optional parCn As SqlConnection = Nothing _
        , Optional ByVal parPayName As String = Nothing, Optional ByVal parPassFlag As String = Nothing) As DataTable
        ' Builds the detail rows straight from the account tables in three steps: a numbered
        ' memo list, a per-action copy of the entrust detail, then the payment detail grouped
        ' into report lines.
        Dim parSDate As String
        Dim parEDate As String
        Dim DT As DataTable = Nothing
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        parSDate = WebDateFun.StrToDate(SDateStr, 0)
        parEDate = WebDateFun.StrToDate(EDateStr, 0)
        Dim sbCmdStr As New Text.StringBuilder()
        '指定暫存的資料庫名稱
        Dim tmpDBName As String = ""
        ''建立查詢資料的暫存DBDT，查詢時一定要加##_TA 否則在此cn的連線字串下無法使用
        tmpDBName = ReportFun.CreatePayDetailTmpDT(parEDate, parSDate, 3, StrFun.atoi(acmYear), True, True, True _
                                                  , True, True, "##_TA", cn, False, tmpDBName)

        ' Each distinct memo1 of the year gets a sequence number through IDENTITY. A NULL
        ' memo1 gets a number too but never joins, since NULL = NULL is not true.
        sbCmdStr.Append("                           Select Distinct" & vbCrLf)
        sbCmdStr.Append("                               IDENTITY(INT,1 ,1) AS DataNo" & vbCrLf)
        sbCmdStr.Append("                               , memo1 " & vbCrLf)
        sbCmdStr.Append("                               Into #TempMemoDT6 " & vbCrLf)
        ' The join key is year and case number joined by ':', so prjYear 112 and prjCaseNo 5
        ' give "112:5". prjCaseKeys must be stored in exactly that form.
        sbCmdStr.Append("                           From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
        sbCmdStr.Append("                           Where E.prjYear=@AcmYear " & vbCrLf)
        If parPassFlag <> Nothing Then
            sbCmdStr.Append("    And IsNull(ED.PassFlag,'0')=@parPassFlag ")
        End If
        sbCmdStr.Append("                            ;" & vbCrLf)


        sbCmdStr.Append("                           Select Distinct" & vbCrLf)
        sbCmdStr.Append("                                PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
        sbCmdStr.Append("                               , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
        sbCmdStr.Append("                               , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
        ' A memo found in #TempMemoDT6 becomes "註" plus its number, so DataNo 3 gives "註3".
        ' Without a match, '註' + NULL is NULL and E.memo1 is kept.
        sbCmdStr.Append("                               , proc_s, proc_p, proc_o, check_y, check_n, IsNull('註'+ Ltrim(DataNo), E.memo1) As Memo1 " & vbCrLf)
        sbCmdStr.Append("                               , ED.CreateUser, null As LoginUser, ActKeys, PrjCaseKeys " & vbCrLf)
        sbCmdStr.Append("                               Into #TempReport6 " & vbCrLf)
        sbCmdStr.Append("                           From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
        sbCmdStr.Append("                           Left Join #TempMemoDT6 M On M.memo1=E.memo1 " & vbCrLf)
        sbCmdStr.Append("                           Where E.prjYear=@AcmYear  " & vbCrLf)
        If parPassFlag <> Nothing Then
            sbCmdStr.Append("    And IsNull(ED.PassFlag,'0')=@parPassFlag ")
        End If
        sbCmdStr.Append("                            ;" & vbCrLf)




        sbCmdStr.Append(" Select " & vbCrLf)
        sbCmdStr.Append("      Max( MyDS.acmBgtYear)  As acmBgtYear  " & vbCrLf)
        sbCmdStr.Append("      , Max( 廠商) As 廠商, Max( 摘要) As 摘要, IsNull(Max(決標金額),0) As 決標金額 " & vbCrLf)
        sbCmdStr.Append("      , Max(工作計畫) As 工作計畫, Sum(實支金額) As 實支金額 " & vbCrLf)
        sbCmdStr.Append("      , Sum(暫付金額 ) As 暫付金額, Sum(保留金額) As 保留金額" & vbCrLf)
        sbCmdStr.Append("      , Max(MyDS.acmYear) As acmYear, Max(acvPlanCode) as acvPlanCode" & vbCrLf)
        sbCmdStr.Append("      , Max( acvOutlayYear) As acvOutlayYear, Max(acvOutlaycode) As acvOutlaycode " & vbCrLf)
        sbCmdStr.Append("      , Max(acvPlanCode) As acvPlanCode, Max(acmProdCaseVDate) as acmProdCaseVDate" & vbCrLf)
        sbCmdStr.Append("      , Max( acmProdCaseEDate) As acmProdCaseEDate " & vbCrLf)
        ' The displayed number joins the word number and four sequence parts with '-', writing
        ' nulls as 0. For example, "W", 2, null, 7, null give "W-2-0-7-0".
        sbCmdStr.Append("      , acmWordNum + '-' + LTrim(IsNull(Max(MyDS.acmno1),0)) +'-' +LTrim(IsNull(Max(MyDS.acmno2),0)) +'-' + LTrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +LTrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf)
        sbCmdStr.Append("      , Max(MyDS.acmNo1) As acmNo1, Max(IsNull(MyDs.acmNo2,0)) As acmNo2 " & vbCrLf)
        sbCmdStr.Append("      , Max(WorkDepName) as WorkDepName, Sum(acvAdjustMoney) As acvAdjustMoney " & vbCrLf)
        ' The remaining amount is V1Money (or VMoney when that is null) minus paid, adjustment
        ' and advance: 1,000 − (600 + 50 + 100) = 250. If any of the sums is NULL, the result
        ' is NULL.
        sbCmdStr.Append("      , IsNull(Max(V1Money), Max(VMoney))  - ( Sum(實支金額 ) +  sum(acvAdjustMoney) + SUM(暫付金額) ) As VisaMoneyLeft " & vbCrLf)
        sbCmdStr.Append("      , IsNull(Max(acpMarkDateP1), Max(acpMarkDateP)) AS acpMarkDate " & vbCrLf)
        sbCmdStr.Append("      , Max(ContractEDate) As ContractEDate " & vbCrLf)
        sbCmdStr.Append("      , Max(ContractBDate) As ContractBDate  " & vbCrLf)
        sbCmdStr.Append("      , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
        sbCmdStr.Append("      , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf)
        sbCmdStr.Append("      , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
        sbCmdStr.Append("      , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n " & vbCrLf)
        sbCmdStr.Append("      , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o " & vbCrLf)
        sbCmdStr.Append("      , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n " & vbCrLf)
        ' Only the last 10 characters of the memo label are kept.
        sbCmdStr.Append("      , Right(max(memo1),10) As memo1  " & vbCrLf)
        sbCmdStr.Append("      ,  MAX(FootMemo) As FootMemo " & vbCrLf)
        sbCmdStr.Append("  From ( " & vbCrLf)
        sbCmdStr.Append("  --=====================================================================================     " & vbCrLf)
        sbCmdStr.Append("       Select Distinct " & vbCrLf)
        ' The budget year falls back from acvOutlayYear to acmBgtYear to acmYear.
        sbCmdStr.Append("                IsNull(IsNull(MyDS.acvOutlayYear,acmBgtYear), MyDS.acmYear) As acmBgtYear" & vbCrLf)
        sbCmdStr.Append("                , IsNull(R.V2Money, MyDS.V2Money) As 決標金額" & vbCrLf)
        sbCmdStr.Append("                , 工作計畫, 實支金額, 暫付金額, 保留金額, MyDS.acmYear" & vbCrLf)
        sbCmdStr.Append("                , acvPlanCode as acvPlanCode, acvOutlayYear As acvOutlayYear" & vbCrLf)
        sbCmdStr.Append("                , acvOutlaycode As acvOutlaycode, acmProdCaseEDate As acmProdCaseEDate" & vbCrLf)
        sbCmdStr.Append("                , IsNull(R.ContractDate, acmProdCaseVDate ) as acmProdCaseVDate " & vbCrLf)
        sbCmdStr.Append("                , acmWordNum, IsNull(MyDS.acpPayNo,0) As acpPayNo, IsNull(MyDS.acppayNo1,0) As acpPayNo1 " & vbCrLf)
        sbCmdStr.Append("                , V1money, Vmoney, MyDs.acmNo1, IsNull(MyDs.acmNo2,0) As acmNo2 " & vbCrLf)
        sbCmdStr.Append("                ,  WorkDepName, acvAdjustMoney As acvAdjustMoney " & vbCrLf)
        sbCmdStr.Append("                , acpMarkDateP1, acpMarkDateP, R.ContractEDate, R.ContractBDate" & vbCrLf)
        sbCmdStr.Append("                , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf)
        sbCmdStr.Append("                , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o " & vbCrLf)
        sbCmdStr.Append("                , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf)
        sbCmdStr.Append("                , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n  " & vbCrLf)
        sbCmdStr.Append("                , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o  " & vbCrLf)
        sbCmdStr.Append("                , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n  " & vbCrLf)
        sbCmdStr.Append("                , memo1   " & vbCrLf)
        sbCmdStr.Append("                , IsNull(R.PayName, MyDS.廠商) As 廠商 " & vbCrLf)
        sbCmdStr.Append("                , ISNULL(R.acmMemo, MyDS.摘要) AS 摘要 " & vbCrLf)
        sbCmdStr.Append("                , (Select rptmemo From codReportMemo Where rptYear=MyDS.acmYear and rptcode='06' ) As FootMemo  " & vbCrLf)
        sbCmdStr.Append("          From ( " & vbCrLf)
        sbCmdStr.Append("  --=====================================================================================     " & vbCrLf)
        sbCmdStr.Append("               Select Distinct  " & vbCrLf)
        sbCmdStr.Append("                       M.acmBgtYear, EV.AcmYear " & vbCrLf)
        ' The vendor is taken from actPay first, then actMain2, actMain1 and actMain. The
        ' summary below prefers the line memo and falls back through the same tables.
        sbCmdStr.Append("                       , IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) as 廠商 " & vbCrLf)
        sbCmdStr.Append("                       , IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo) As 摘要 " & vbCrLf)
        sbCmdStr.Append("                       , EV.V2Money  " & vbCrLf)
        ' If more than one level-3 plan code is a prefix of acvPlanCode in that code version,
        ' this scalar subquery fails.
        sbCmdStr.Append("                       , (Select plnPlanName From codPlanCode PND " & vbCrLf)
        sbCmdStr.Append("                                   Where PND.codCodeVer = EV.acvOutlayYear " & vbCrLf)
        sbCmdStr.Append("                                           And EV.acvPlanCode Like PND.plnPlanCode +'%'  " & vbCrLf)
        sbCmdStr.Append("                                           AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  " & vbCrLf)
        sbCmdStr.Append("                           ) As 工作計畫  " & vbCrLf)
        ' The paid amount counts only for non-prepaid lines with acvMoney_Kind 11 or more
        ' whose main-record year equals the pay year (acpPayYear1 is tried first). Kind 12 and
        ' up takes PV1Money; kind 11 takes PVMoney. Every other line gives NULL, which SUM
        ' ignores.
        sbCmdStr.Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf)
        ' The advanced amount needs acvPrePayFlag '1', a kind of 11 or more, and a year match
        ' on acpPayYear only.
        sbCmdStr.Append("                       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf)
        ' The reserved amount is acvMoney for kinds below 10. A kind of exactly 10 counts as
        ' none of paid, advanced or reserved.
        sbCmdStr.Append("                       , (CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額  " & vbCrLf)
        ' The word number is taken in this order: the grouped word number, then acmTopWordNum,
        ' then acmSourWordNum, then acmWordNum, with empty strings counting as missing. The
        ' same expression is repeated in the filter further down and must stay in step with it.
        sbCmdStr.Append("                       , IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum))  As acmWordNum " & vbCrLf)
        sbCmdStr.Append("                       , EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  " & vbCrLf)
        sbCmdStr.Append("                       , M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   " & vbCrLf)
        sbCmdStr.Append("                       , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2, EV.acvNo2" & vbCrLf)
        sbCmdStr.Append("                       , EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1, EV.acvSubNo1 " & vbCrLf)
        sbCmdStr.Append("                       , WD.dptName As WorkDepName, MP.acmProdCaseKind, EV.acvAdjustMoney, EV.VMoney, EV.V1Money " & vbCrLf)
        sbCmdStr.Append("                       , EV.acpMarkDateP, EV.acpMarkDateP1, EV.acmNoPrv " & vbCrLf)
        sbCmdStr.Append("               From " & vbCrLf)
        sbCmdStr.Append("                   " & tmpDBName & " EV " & vbCrLf)
        ' All the account joins use acmNoPrv when present and acmNo otherwise.
        sbCmdStr.Append("                   Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)  " & vbCrLf)
        sbCmdStr.Append("                   Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf)
        sbCmdStr.Append("                   Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2  " & vbCrLf)
        sbCmdStr.Append("                   Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf)
        sbCmdStr.Append("                   Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf)
        sbCmdStr.Append("                   Left Join actMainProd MP On MP.acmYear= IsNull(M1.acmYear, M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf)
        sbCmdStr.Append("                   Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf)
        sbCmdStr.Append("                       Where EV.acmYear=@AcmYear " & vbCrLf)
        If parAcmWordNum <> Nothing Then
            sbCmdStr.Append("                       And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum " & vbCrLf)
        End If
        If oulOutlayCode <> Nothing Then
            sbCmdStr.Append("                       And EV.acvOutlayCode like @parOulCode " & vbCrLf)
        End If
        If acvOutlayYear > 0 Then
            sbCmdStr.Append("                        And EV.acvOutlayYear =@parOulYear " & vbCrLf)
        End If
        If plnPlanCode <> Nothing Then
            sbCmdStr.Append("                        And EV.acvPlanCode Like @parPlanCode " & vbCrLf)
        End If
        If acmBgtUnitNo <> Nothing Then
            sbCmdStr.Append("                        And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @acmBgtUnitNo " & vbCrLf)
        End If
        If acmWorkUnitNo <> Nothing Then
            sbCmdStr.Append("                        And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@acmWorkUnitNo " & vbCrLf)
        End If
        If parPayName <> Nothing Then
            sbCmdStr.Append("                        And  IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) Like @parPayName " & vbCrLf)
        End If
        sbCmdStr.Append("  --=====================================================================================     " & vbCrLf)
        sbCmdStr.Append("               ) MyDS " & vbCrLf)
        sbCmdStr.Append("                   Left Join  #TempReport6 R" & vbCrLf)
        ' ActKeys must hold these same twelve parts, in this order, joined by ':', with nulls
        ' written as 0 and acmNoPrv in the last part when present. Any other format leaves R's
        ' columns null, and the row keeps its own vendor, summary, award amount and dates.
        sbCmdStr.Append("                   On LTrim(MyDS.acmYear)+ ':' + LTrim(IsNull(MyDS.acmNo,0)) + ':' +  LTrim(IsNull(acvNo,0)) + ':' + LTrim(IsNull(MyDS.acmNo1,0)) + ':' +  LTrim(IsNull(acvNo1,0)) + ':' + LTrim(IsNull(MyDS.acmNo2,0)) + ':' +  LTrim(IsNull(acvNo2,0)) " & vbCrLf)
        sbCmdStr.Append("                           + ':' + LTrim(IsNull(MyDS.acpPayYear,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo,0)) +':'+ LTrim(IsNull(MyDS.acpPayNo1,0)) +':'+ LTrim(IsNull(MyDS.acvSubNo1,0))   +':'+ LTrim(IsNull(MyDS.acmNoPrv, MyDS.acmNo))   " & vbCrLf)
        sbCmdStr.Append("                           = R.ActKeys  " & vbCrLf)
        sbCmdStr.Append("       )MyDS" & vbCrLf)
        ' Lines with the same word number, vendor, summary and checkbox values merge into one
        ' report line with summed amounts. NullIF makes '' and NULL fall into the same group.
        sbCmdStr.Append("        Group By acmWordNum, 廠商, 摘要    " & vbCrLf)
        sbCmdStr.Append("   , NullIF(gov_y,''), NullIF(gov_n, '') " & vbCrLf)
        sbCmdStr.Append("   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  " & vbCrLf)
        sbCmdStr.Append("   , NullIF(report_y,''), NullIF(report_n,'')  " & vbCrLf)
        sbCmdStr.Append("   , NullIF(judge_y,''), NullIF(judge_n,'') " & vbCrLf)
        sbCmdStr.Append("   , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') " & vbCrLf)
        sbCmdStr.Append("   , NullIF(check_y,''),  NullIF(check_n, '') " & vbCrLf)

        ' This drops groups whose three sums are all zero. A sum over only NULLs compares as
        ' unknown, so those groups are dropped as well.
        sbCmdStr.Append(" Having  Sum(保留金額) <>0 Or  Sum(實支金額) <>0 OR SUM(暫付金額) <> 0" & vbCrLf)

        sbCmdStr.Append(" Order  By  Max(acmBgtYear), Max(acvPlanCode) " & vbCrLf)


        Dim MyCmd As New SqlCommand
        With MyCmd
            .CommandText = sbCmdStr.ToString
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                If parSDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    MyCmd.Parameters("@SDate").Value = parSDate
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    MyCmd.Parameters("@EDate").Value = parEDate
                End If
                .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt))
                MyCmd.Parameters("@AcmYear").Value = acmYear
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmWordNum").Value = parAcmWordNum
                End If
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt))
                    MyCmd.Parameters("@parOulYear").Value = acvOutlayYear
                End If
                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar))
                    MyCmd.Parameters("@parOulCode").Value = oulOutlayCode & "%"
                End If
                If plnPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar))
                    MyCmd.Parameters("@parPlanCode").Value = plnPlanCode & "%"
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@acmWorkUnitNo", acmWorkUnitNo))
                End If
                If acmBgtUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmBgtUnitNo").Value = acmBgtUnitNo
                End If
                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar))
                    MyCmd.Parameters("@parAcmWorkUnitNo").Value = acmWorkUnitNo
                End If
                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar))
                    MyCmd.Parameters("@parPayName").Value = "%" & parPayName & "%"
                End If
                If parPassFlag <> Nothing Then
                    .Add(New SqlParameter("@parPassFlag", SqlDbType.VarChar))
                    MyCmd.Parameters("@parPassFlag").Value = parPassFlag
                End If
            End With
        End With
        Try
            DT = MsDbFun.GetDbTable(MyCmd, Nothing, Nothing, -1)

            GetRpt06DTV1 = DT
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            GetRpt06DTV1 = DT
        End Try
    End Function


#Region "註資料 報表6用"
    '將所有註資料組為一體，按照“代號“的排列順序



    ''' <summary>取退附註資料將之照記號的順序合併放到Memo1去</summary>
    Public Shared Function GetAllMemoDT(ByVal parMemoYear As Integer) As DataTable
        ' Returns a one-row table with the source schema. Memo holds every note as
        ' "註{alias}：{text}", one per line, each line ending in CR LF including the last; with
        ' no notes, Memo is "". The lines follow DT's row order.
        Dim DT As DataTable = DB.BeltaLor.DAT.DAL.ficEntrustMemo.GetSelectDT(parMemoYear, 0, Nothing, Nothing, " memoAliasNo ", Nothing, Nothing, Nothing, Nothing)
        Dim NewDT As DataTable = DT.Clone
        Dim SbMemo As New System.Text.StringBuilder
        With SbMemo
            For Each dr As DataRow In DT.Rows
                .Append("註" & dr(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & dr(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
            Next
        End With
        Dim dr1 As DataRow = NewDT.NewRow
        dr1(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoYear) = parMemoYear
        ' memoNo is always 1, and the other columns keep their defaults.
        dr1(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoNo) = 1
        dr1(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) = SbMemo.ToString
        NewDT.Rows.Add(dr1)
        Return NewDT
    End Function

    ''' <summary> 取出所有註資料合併寫入codReportMemo 作為報表的註腳文字 </summary>  
    Public Shared Sub UpdateCodReportMemo(ByVal parMemoYear As Integer)
        ' Stores the same text that GetAllMemoDT builds as the year's footnote for report
        ' '06'. GetRpt06DT and GetRpt06DTV1 read it back as FootMemo.
        Dim DT As DataTable = DB.BeltaLor.DAT.DAL.ficEntrustMemo.GetSelectDT(parMemoYear, 0, Nothing, Nothing, " memoAliasNo ", Nothing, Nothing, Nothing, Nothing)
        Dim SbMemo As New System.Text.StringBuilder
        With SbMemo
            For Each dr As DataRow In DT.Rows
                .Append("註" & dr(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & dr(DB.BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
            Next
        End With

        ' Deleting before inserting keeps one row per year and code, which the scalar FootMemo
        ' subqueries need. A year with no notes still gets a row, with empty text.
        Dim UpdateSqlStr As String = " Delete From codReportMemo Where rptYear=@parRptYear And rptCode='06' ;" & vbCrLf _
                                   & " Insert Into codReportMemo(RptYear, RptCode, rptMemoNo, RptMemo ) " & vbCrLf _
                                   & "               Values (@parRptYear, '06', Null, @parMemo) "

        Dim CodRptColParameter As New MyDBTools.DBBaseTool.ParameterCollection
        CodRptColParameter.Add(GetSqlParameter("@parRptYear", parMemoYear, SqlDbType.SmallInt))
        CodRptColParameter.Add(GetSqlParameter("@parMemo", SbMemo.ToString, SqlDbType.NVarChar))

        GetDBExec(UpdateSqlStr, CodRptColParameter)
    End Sub


#End Region
End Class
