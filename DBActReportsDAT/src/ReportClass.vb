' Builds the DataTables behind the cost-budget countersign reports from rows that ReportProd
' returns. GetPord01DTV1 folds every detail row of a query into one summary row. GetPord02DT
' passes the query result through with one extra date column. GetPord01DTV2 emits one row per
' detail line, each stamped with plan and outlay names built from a second subject query. Money is
' summed with Val and shown as NT$ text with thousand separators, and dates from
' BaseBiz.WDateToCDate are split on "/". Each function is Shared, builds fresh tables and keeps no
' state between calls.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Globalization.CultureInfo
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports ToolsFun.clsFun
Imports UI.FlowWebService.Web
Imports ExcelHelper
Imports BL.Act.WS

Partial Public Class ReportClass

#Region "成本預算會辦單"

    '總務處 成本預算會辦單
    Public Shared Function GetPord01DTV1(ByVal parAcmYear As Integer _
                                      , Optional ByVal parAcmKidNum As String = Nothing _
                                      , Optional ByVal parAcmWordNum As String = Nothing _
                                      , Optional ByVal parAcmPassFlag As Integer = -1 _
                                      , Optional ByVal parMarkUnitNo As String = Nothing _
                                      , Optional ByVal parWorkUnitNo As String = Nothing _
                                      , Optional ByVal parBgtUnitNo As String = Nothing _
                                      , Optional ByVal parAcmNo1 As Integer = -1 _
                                      , Optional ByVal parSelectTxt As String = Nothing _
                                      , Optional ByVal parWhereTxt As String = Nothing _
                                      , Optional ByVal parOrderTxt As String = Nothing _
                                      , Optional ByVal parVisaStageFlag As String = "2") As DataTable

        ' All filters are passed through unchanged, with the last two arguments left as Nothing.
        Dim dtData As DataTable = ReportProd.GetProd01DT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, Nothing)
        Dim dt As New DataTable
        ' The result holds at most one row, because it is filled only when the loop reaches the
        ' last source row; an empty query gives a table with these columns and no rows.
        With dt
            .Columns.Add("acmWordNum")
            .Columns.Add("WorkDepName")
            .Columns.Add("acmMarkDate")
            .Columns.Add("acmNeedDate")
            .Columns.Add("PlanName")
            .Columns.Add("OulName")
            .Columns.Add("acdProdName")
            .Columns.Add("acdProdQry")
            .Columns.Add("acdMoney")
            .Columns.Add("acdProdRule")
            .Columns.Add("acdMemo")
            .Columns.Add("acmProdFactory")
            .Columns.Add("acmProdFactory1")
            .Columns.Add("acmProdFactory2")
            .Columns.Add("acdProdMoneyFac")
            .Columns.Add("acdProdMoneyFac1")
            .Columns.Add("acdProdMoneyFac2")
            .Columns.Add("acvPlanCode") '執行計畫科目代碼
            .Columns.Add("acvOutlayCode") '業務計畫科目代碼
        End With

        ' One row object serves the whole loop and is added once, at the end.
        Dim dr As DataRow = dt.NewRow
        Dim intNo As Integer
        Dim sngacdMoney As Double
        Dim sngacdProdFac1 As Double
        Dim sngacdProdFac2 As Double
        Dim stracdProdRule As String
        Dim stracdMemo As String
        ' Keys are the source row indexes 0..n-1 added in order, so sorted order equals row order.
        Dim slData As New SortedList
        For intNo = 0 To dtData.Rows.Count - 1
            ' stracdProdRule starts as Nothing, which VB compares equal to "", so the first value
            ' gets no leading line break and later values are joined with CrLf.
            If stracdProdRule <> "" Then
                stracdProdRule = stracdProdRule & vbCrLf
            End If
            stracdProdRule = stracdProdRule & dtData.Rows(intNo)("acdProdRule") & ""

            If stracdMemo <> "" Then
                stracdMemo = stracdMemo & vbCrLf
            End If
            stracdMemo = stracdMemo & dtData.Rows(intNo)("acdMemo") & ""

            ' Appending "" turns DBNull into a blank, which Val reads as 0. Val also reads only
            ' the leading number, so text like "1,000" counts as 1. Example: amounts 1000 and
            ' 2500.4 sum to 3500.4.
            sngacdMoney += Val(dtData.Rows(intNo)("acdMoney") & "")
            sngacdProdFac1 += Val(dtData.Rows(intNo)("acdProdMoneyFac1") & "")
            sngacdProdFac2 += Val(dtData.Rows(intNo)("acdProdMoneyFac2") & "")
            slData.Add(intNo, dtData.Rows(intNo)("acdMoney"))
            ' Header fields come from the last source row, so if rows differ in word number,
            ' department or plan, the last one wins.
            If intNo = dtData.Rows.Count - 1 Then
                dr("acmWordNum") = dtData.Rows(intNo)("acmWordNum")
                dr("WorkDepName") = dtData.Rows(intNo)("DepName")
                Dim strCMarkDate As String = BaseBiz.WDateToCDate(dtData.Rows(intNo)("acmMarkDate") & "")
                If strCMarkDate & "" <> "" Then
                    ' The converted date must split into at least three "/" parts, which become
                    ' year 年, month 月 and day 日.
                    dr("acmMarkDate") = strCMarkDate.Split("/")(0) & "年" & strCMarkDate.Split("/")(1) & "月" & strCMarkDate.Split("/")(2) & "日"
                Else
                    dr("acmMarkDate") = ""
                End If
                dr("acmNeedDate") = ""
                dr("PlanName") = dtData.Rows(intNo)("plnPlanName")
                dr("OulName") = dtData.Rows(intNo)("oulOutlayName")
                dr("acvPlanCode") = dtData.Rows(intNo)("acvPlanCode")
                dr("acvOutlayCode") = dtData.Rows(intNo)("acvOutlayCode")
                ' Because each key equals its index, IndexOfKey(Count - 1) returns Count - 1, so
                ' name, quantity and money come from the last source row.
                dr("acdProdName") = dtData.Rows(slData.IndexOfKey(slData.Count - 1))("acdProdName")
                dr("acdProdQry") = dtData.Rows(slData.IndexOfKey(slData.Count - 1))("acdProdQry")
                dr("acdMoney") = dtData.Rows(slData.IndexOfKey(slData.Count - 1))("acdMoney")
                dr("acdProdRule") = stracdProdRule
                dr("acdMemo") = stracdMemo
                ' Format "#,0" rounds to whole units and adds thousand separators, so a 3500.4
                ' total gives the factory name, a full-width space, then "NT$3,500-".
                dr("acmProdFactory") = dtData.Rows(intNo)("acmProdFactory") & "　NT$" & Format(sngacdMoney, "#,0") & "-"
                ' Or evaluates both sides. Either a factory name or a positive total produces the
                ' full text; otherwise only the "1." prefix is kept.
                If dtData.Rows(intNo)("acmProdFactory1") & "" <> "" Or sngacdProdFac1 > 0 Then
                    dr("acmProdFactory1") = "1." & dtData.Rows(intNo)("acmProdFactory1") & "　NT$" & Format(sngacdProdFac1, "#,0") & "-"
                Else
                    dr("acmProdFactory1") = "1."
                End If
                If dtData.Rows(intNo)("acmProdFactory2") & "" <> "" Or sngacdProdFac2 > 0 Then
                    dr("acmProdFactory2") = "2." & dtData.Rows(intNo)("acmProdFactory2") & "　NT$" & Format(sngacdProdFac2, "#,0") & "-"
                Else
                    dr("acmProdFactory2") = "2."
                End If
                ' The raw totals are stored beside the formatted text so callers can compute with
                ' them.
                dr("acdProdMoneyFac") = sngacdMoney
                dr("acdProdMoneyFac1") = sngacdProdFac1
                dr("acdProdMoneyFac2") = sngacdProdFac2
                dt.Rows.Add(dr)
            End If
        Next
        Return dt
    End Function

    '會計室 成本預算會辦單
    Public Shared Function GetPord02DT(ByVal parAcmYear As Integer _
                                      , Optional ByVal parAcmKidNum As String = Nothing _
                                      , Optional ByVal parAcmWordNum As String = Nothing _
                                      , Optional ByVal parAcmPassFlag As Integer = -1 _
                                      , Optional ByVal parMarkUnitNo As String = Nothing _
                                      , Optional ByVal parWorkUnitNo As String = Nothing _
                                      , Optional ByVal parBgtUnitNo As String = Nothing _
                                      , Optional ByVal parAcmNo1 As Integer = -1 _
                                      , Optional ByVal parSelectTxt As String = Nothing _
                                      , Optional ByVal parWhereTxt As String = Nothing _
                                      , Optional ByVal parOrderTxt As String = Nothing _
                                      , Optional ByVal parVisaStageFlag As String = "2" _
                                      , Optional ByVal parBaseAcmKidNum As String = Nothing) As DataTable
        ' Unlike V1, the base kid number is forwarded, and the query result itself is returned
        ' with one added column.
        Dim dt As DataTable = ReportProd.GetProd01DT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum, Nothing)
        dt.Columns.Add("acmMarkCDate")
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Rows with a blank mark date keep DBNull in acmMarkCDate, not an empty string.
            If dt.Rows(i)("acmMarkDate") & "" <> "" Then dt.Rows(i)("acmMarkCDate") = BaseBiz.WDateToCDate(dt.Rows(i)("acmMarkDate") & "")
        Next
        Return dt
    End Function
#End Region

#Region "項目明細   20150818"

    ''' <summary>
    ''' Returns one row per detail line, where V1 returns a single summary row. Every row also
    ''' carries the subject text and account kind built from the subject query.
    ''' </summary>
    Public Shared Function GetPord01DTV2(ByVal parAcmYear As Integer _
                                    , Optional ByVal parAcmKidNum As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcmPassFlag As Integer = -1 _
                                    , Optional ByVal parMarkUnitNo As String = Nothing _
                                    , Optional ByVal parWorkUnitNo As String = Nothing _
                                    , Optional ByVal parBgtUnitNo As String = Nothing _
                                    , Optional ByVal parAcmNo1 As Integer = -1 _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByVal parVisaStageFlag As String = "2" _
                                    , Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        '帶出DB資料
        Dim dtData As DataTable = ReportProd.GetProdDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        ' Both queries take the same filters and connection, so the subject rows describe the same
        ' records as the detail rows.
        Dim dtSubject As DataTable = ReportProd.GetProdSubjectDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)

        '抓會議編號的科目母子資料
        Dim strOutLayName As String = ""
        Dim strOutLayOrignCode As String = ""
        Dim strOutLayOrignName As String = ""
        Dim strOutLayFullName As String = ""
        Dim strPlanFullName As String = ""

        Dim strAccKindAllName As String = ""
        Dim strAccTitle As String = ""
        Dim intOutLayYear As String = ""
        Dim strOutLayPrePayFlag As String = ""

        ' accKindName, outlay year and prepay flag are overwritten on each subject row. The last
        ' subject row's values therefore go on every output row, and with no subject rows they
        ' stay "".
        With dtSubject
            For x As Integer = 0 To .Rows.Count - 1
                strAccKindAllName = .Rows(x)("accKindName")
                intOutLayYear = .Rows(x)("acvOutlayYear")
                ' The prepay text is set only when the flag equals "1"; any other value, DBNull
                ' included, gives "".
                strOutLayPrePayFlag = IIf(.Rows(x)("acvPrePayFlag") & "" = "1", "預付費用", "")

                ' The first subject row sets the starting plan code and plan name. Rows with the
                ' current plan code add their outlay names to the list; a new plan code starts a new group.
                If x = 0 Then
                    strOutLayOrignCode = .Rows(x)("acvPlanCode") & ""
                    strOutLayOrignName = .Rows(x)("plnPlanName")
                End If
                '判斷是子集
                If strOutLayOrignCode = .Rows(x)("acvPlanCode") & "" Then
                    ' strOutLayName starts as "", which VB treats as equal to Nothing, so the
                    ' first outlay of a group gets no leading CR.
                    If strOutLayName <> Nothing Then
                        strOutLayName = strOutLayName & vbCr
                    End If
                    strOutLayName = strOutLayName & .Rows(x)("oulOutlayName")
                Else
                    '不是子集處理
                    strOutLayFullName = strOutLayFullName & strOutLayOrignName & vbCr & strOutLayName & vbCr
                    ' The previous group has just been flushed as plan name, CR, its outlay names,
                    ' CR. The new plan code and its first outlay now start the next group.
                    strOutLayOrignCode = .Rows(x)("acvPlanCode") & ""
                    strOutLayOrignName = .Rows(x)("plnPlanName")
                    strOutLayName = .Rows(x)("oulOutlayName") & ""
                End If
                '組成科目名
                If x = .Rows.Count - 1 Then '判斷是否為最後一筆，為最後一筆就要加上一次
                    ' Example: rows (P1,A), (P1,B), (P2,C) end as P1, A, B, P2, C joined by CR.
                    ' Grouping looks only at consecutive rows, so a plan code that reappears later
                    ' opens a second group.
                    strOutLayFullName = strOutLayFullName & strOutLayOrignName & vbCr & strOutLayName
                End If
            Next
        End With

        ' Only some columns are filled below; acmNeedDate, PlanName, OulName, acvPlanCode,
        ' acvOutlayCode, GroupNo, DataNo and DataDate stay DBNull in every row.
        Dim dt As New DataTable
        With dt
            .Columns.Add("acmWordNum")
            .Columns.Add("WorkDepName")
            .Columns.Add("BgtDepName")
            .Columns.Add("acmMarkDate")
            .Columns.Add("acmNeedDate")
            .Columns.Add("FullSubjectName")
            .Columns.Add("PlanName")
            .Columns.Add("OulName")
            .Columns.Add("acdProdName")
            .Columns.Add("acdProdQry")
            .Columns.Add("acdMoney")
            .Columns.Add("acdProdRule")
            .Columns.Add("acdProdUnit")
            .Columns.Add("acdProdPrice")
            .Columns.Add("acdMemo")
            .Columns.Add("acmProdFactory")
            .Columns.Add("acmProdFactory1")
            .Columns.Add("acmProdFactory2")
            .Columns.Add("acdProdMoneyFac")
            .Columns.Add("acdProdMoneyFac1")
            .Columns.Add("acdProdMoneyFac2")
            .Columns.Add("acvPlanCode") '執行計畫科目代碼
            .Columns.Add("acvOutlayCode") '業務計畫科目代碼
            .Columns.Add("acvOutlayYear")
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("AccKindName")
            .Columns.Add("DataDate")
            .Columns.Add("acmMemo")
            .Columns.Add("acvPrePayFlag") '預付合約註記
        End With

        Dim intNo As Integer
        Dim sngacdMoney As Double
        Dim sngacdProdFac1 As Double
        Dim sngacdProdFac2 As Double
        Dim stracdProdRule As String
        Dim stracdMemo As String
        Dim slData As New SortedList
        For intNo = 0 To dtData.Rows.Count - 1
            If stracdProdRule <> "" Then
                stracdProdRule = stracdProdRule & vbCrLf
            End If
            stracdProdRule = stracdProdRule & dtData.Rows(intNo)("acdProdRule") & ""

            If stracdMemo <> "" Then
                stracdMemo = stracdMemo & vbCrLf
            End If
            stracdMemo = stracdMemo & dtData.Rows(intNo)("acdMemo") & ""

            ' These are running sums: each output row gets the total of itself and all earlier
            ' rows, not the grand total. Example: amounts 100 then 200 give 100 on the first row
            ' and 300 on the second.
            sngacdMoney += Val(dtData.Rows(intNo)("acdMoney") & "")
            sngacdProdFac1 += Val(dtData.Rows(intNo)("acdProdMoneyFac1") & "")
            sngacdProdFac2 += Val(dtData.Rows(intNo)("acdProdMoneyFac2") & "")
            slData.Add(intNo, dtData.Rows(intNo)("acdMoney"))

            ' A new row is created for each detail line, unlike V1's single reused row.
            Dim drData As DataRow = dt.NewRow
            drData("acvOutlayYear") = intOutLayYear
            drData("acvPrePayFlag") = strOutLayPrePayFlag
            drData("acmWordNum") = dtData.Rows(intNo)("acmWordNum")
            drData("WorkDepName") = dtData.Rows(intNo)("WorkDepName")
            drData("BgtDepName") = dtData.Rows(intNo)("BgtDepName")

            Dim strCMarkDate As String = BaseBiz.WDateToCDate(dtData.Rows(intNo)("acmMarkDate") & "")
            If strCMarkDate & "" <> "" Then
                ' Same three-part split as V1, with the 中華民國 prefix added in front.
                drData("acmMarkDate") = "中華民國" & strCMarkDate.Split("/")(0) & "年" & strCMarkDate.Split("/")(1) & "月" & strCMarkDate.Split("/")(2) & "日"
            Else
                drData("acmMarkDate") = ""
            End If
            ' Only CR characters are removed, so CrLf line breaks in the memo become plain LF.
            drData("acmMemo") = dtData.Rows(intNo)("acmMemo").ToString.Replace(vbCr, "")

            ' DataTable column lookup ignores case, so "accKindName" writes the AccKindName
            ' column.
            drData("accKindName") = strAccKindAllName
            drData("FullSubjectName") = strOutLayFullName
            drData("acdProdName") = dtData.Rows(intNo)("acdProdName")
            drData("acdProdRule") = dtData.Rows(intNo)("acdProdRule")
            drData("acdProdQry") = dtData.Rows(intNo)("acdProdQry")
            drData("acdProdUnit") = dtData.Rows(intNo)("acdProdUnit")
            drData("acdProdPrice") = dtData.Rows(intNo)("acdProdPrice")
            drData("acdMoney") = dtData.Rows(intNo)("acdMoney")
            drData("acdMemo") = dtData.Rows(intNo)("acdMemo").ToString.Replace(vbCr, "")
            ' The factory name is copied as is; amount text is added only to the numbered factory
            ' lines below.
            drData("acmProdFactory") = dtData.Rows(intNo)("acmProdFactory")

            ' These lines use the running totals, so the amount shown grows row by row, and "1."
            ' alone appears only while no name exists and the total so far is not positive.
            If dtData.Rows(intNo)("acmProdFactory1") & "" <> "" Or sngacdProdFac1 > 0 Then
                drData("acmProdFactory1") = "1." & dtData.Rows(intNo)("acmProdFactory1") & "　NT$" & Format(sngacdProdFac1, "#,0") & "-"
            Else
                drData("acmProdFactory1") = "1."
            End If
            If dtData.Rows(intNo)("acmProdFactory2") & "" <> "" Or sngacdProdFac2 > 0 Then
                drData("acmProdFactory2") = "2." & dtData.Rows(intNo)("acmProdFactory2") & "　NT$" & Format(sngacdProdFac2, "#,0") & "-"
            Else
                drData("acmProdFactory2") = "2."
            End If
            drData("acdProdMoneyFac") = sngacdMoney
            drData("acdProdMoneyFac1") = sngacdProdFac1
            drData("acdProdMoneyFac2") = sngacdProdFac2
            dt.Rows.Add(drData)

        Next
        Return dt

    End Function

#End Region


End Class
