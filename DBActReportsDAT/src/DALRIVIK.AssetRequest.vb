' Builds the data for a two-part asset acquisition request report and returns it as a SortedList
' holding "DT1" and "DT2". Product lines, budget rows and approval history come from three
' separate lookups. The request header and the first product go onto the first DT1 row, and each
' further product gets its own row. Item rows are then padded and split into blocks of six, and a
' total row is appended. When more than one budget row exists, DT1 shows a placeholder subject and
' DT2 gets one row per budget line. Both tables take signer names from the first history row, when
' there is one.
Imports DB.Base.BIZ.DataSetHelper
Imports System.Linq


Partial Public Class DALRIVIK

#Region "財產增置申請單"
    ''' <summary>
    ''' The budget query must return at least one row, because its first row is read without a check
    ''' for the header fields; an empty result throws there. parAcmNo is passed only to the history
    ''' lookup.
    ''' </summary>
    Public Shared Function GetPord01DT_ALVOBEX(ByVal parAcmYear As Integer,
                                         ByVal parAcmNo As Integer,
                                         Optional ByVal parAcmKidNum As String = Nothing,
                                         Optional ByVal parAcmWordNum As String = Nothing,
                                         Optional ByVal parAcmPassFlag As Integer = -1,
                                         Optional ByVal parMarkUnitNo As String = Nothing,
                                         Optional ByVal parWorkUnitNo As String = Nothing,
                                         Optional ByVal parBgtUnitNo As String = Nothing,
                                         Optional ByVal parAcmNo1 As Integer = -1,
                                         Optional ByVal parPage1Qty As Integer = 6,
                                         Optional ByVal parPage2Qty As Integer = 42,
                                         Optional ByVal parRptStype As String = "0",
                                         Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing,
                                         Optional ByVal parOrderTxt As String = Nothing,
                                         Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As SortedList
        '--------------------------------------------------------
        ' DB.ActReports.Dat.GetPord01DT_ALVOBEX 取得財產增置申請單資料檔信件
        '--------------------------------------------------------
        Dim vPageHead As Integer = 7
        ' Sets how many 單位清單 columns are created (單位清單1 to 單位清單6); they get no values here.
        Dim vRowsQty As Integer = 6
        ' Threshold for list mode: with more budget rows than this, DT1 shows "(詳清單)" and DT2 gets
        ' the per-line detail. Declared as Object, so its comparisons with Rows.Count are late
        ' bound.
        Dim vNonDataRowsQty As Object = 1

        ' DT1: row 0 carries the header, budget, signer and first-product fields; later rows carry
        ' only product columns, blanks or the total.
        Dim dt As New DataTable

        ' DT2: one row per budget line, filled only in list mode; otherwise it is returned with
        ' columns and no rows.
        Dim dt2 As New DataTable
        Dim vi As Integer
        Dim vProdItem As String
        Dim vAcdProd_PurchaseNo_old As String
        Dim dtPord As DataTable
        Dim vorderQty As Integer
        Dim vmoney As Double
        Dim vmemo As String
        With dt
            .Columns.Add("請辦單位")
            .Columns.Add("請辦日期")
            .Columns.Add("需要日期")

            .Columns.Add("業務計畫")
            .Columns.Add("用途別")
            .Columns.Add("名稱")
            .Columns.Add("用途說明")
            .Columns.Add("採購方式")
            .Columns.Add("估價情形1")
            .Columns.Add("估價情形2")
            .Columns.Add("辦理結果")
            .Columns.Add("動支編號")
            .Columns.Add("AgentName")
            .Columns.Add("請購數量")
            .Columns.Add("預估金額")
            .Columns.Add("acmEtcPayment")
            .Columns.Add("分機")
            .Columns.Add("預算科目")
            .Columns.Add("名稱1")
            For Each vProdItem In "品名,規格,單位,數量,單價,總價".Split({","}, StringSplitOptions.None)
                .Columns.Add(vProdItem)
            Next
            .Columns.Add("年度")
            .Columns.Add("門別")
            .Columns.Add("預算金額")
            For vi = 1 To vRowsQty
                .Columns.Add("單位清單" & vi)
            Next
            .Columns.Add("用途")
            .Columns.Add("承辦人")
            .Columns.Add("單位主管")
            .Columns.Add("秘書室")
            .Columns.Add("主計室")
            .Columns.Add("決行")

        End With
        With dt2
            .Columns.Add("動支編號")
            .Columns.Add("AgentName")
            For Each vProdItem In "列管,品名,規格,單位,數量,單價,總價".Split({","}, StringSplitOptions.None)
                .Columns.Add(vProdItem)
            Next
            .Columns.Add("預算科目")
            .Columns.Add("請辦單位")
            .Columns.Add("請辦日期")
            .Columns.Add("年度")
            .Columns.Add("門別")
            .Columns.Add("用途別")
            .Columns.Add("預算金額")
            .Columns.Add("合計")
            .Columns.Add("名稱")
            .Columns.Add("承辦人")
            .Columns.Add("單位主管")
            .Columns.Add("秘書室")
            .Columns.Add("主計室")
            .Columns.Add("決行")
        End With
        'get purchase data
        vAcdProd_PurchaseNo_old = ""
        ' Running totals over all product lines: vorderQty feeds 請購數量, and vmoney feeds both 預估金額
        ' and the 總計 row.
        vorderQty = 0
        vmoney = 0
        vmemo = ""
        dtPord = ReportProd_DALRIVIK.GetProd01ProdData(parAcmYear, parAcmWordNum, 0, parAcmNo1, -1, Nothing, Nothing, Nothing)
        dtPord.TableName = "PordData"
        Dim objDsHelper As Base.BIZ.DataSetHelper = New Base.BIZ.DataSetHelper
        ' Distinct acdMemo values, so a memo shared by several product lines appears only once in
        ' 用途說明.
        Dim dtProdMemo As DataTable = objDsHelper.SelectDistinct("PordData", dtPord, "acdMemo")
        If dtPord.Rows.Count > 0 Then
            With dtPord
                For vi = 0 To .Rows.Count - 1
                    ' Builds a line-feed separated summary, one line per product. Price example:
                    ' 1500 formats as "1,500.00" and the Replace turns it into "1,500"; 12.5 stays
                    ' "12.50".
                    If vAcdProd_PurchaseNo_old <> "" Then vAcdProd_PurchaseNo_old &= vbLf
                    vAcdProd_PurchaseNo_old &= .Rows(vi).Item("acdProdName") & "　規格：" & .Rows(vi).Item("acdProdRule") &
                                "　數量：" & .Rows(vi).Item("acdProdQry") & "" & " " & .Rows(vi).Item("acdProdUnit") & "" &
                                "　單價：" & Format(Val(.Rows(vi).Item("acdProdPrice") & ""), "#,#.00").Replace(".00", "") &
                                "　小計：" & Format(Val(.Rows(vi).Item("acdMoney") & ""), "#,#")
                    ' Val turns blank or non-numeric text into 0, so such lines add nothing to the
                    ' totals.
                    vorderQty = vorderQty + Val(.Rows(vi).Item("acdProdQry") & "")
                    vmoney = vmoney + Val(.Rows(vi).Item("acdMoney") & "")
                Next
            End With
            With dtProdMemo
                For vi = 0 To .Rows.Count - 1
                    ' Empty memos are skipped; the rest are joined with line feeds.
                    If .Rows(vi).Item("acdMemo") & "" <> "" Then
                        If vmemo <> "" Then vmemo &= vbLf
                        vmemo &= .Rows(vi).Item("acdMemo") & ""
                    End If
                Next
            End With
        End If
        'get budget data
        Dim vAcvPlanCode As String
        Dim vPlanName As String
        Dim vAcvOutlayCode As String
        Dim vOutlayType As String
        Dim vOutlayName As String

        Dim dtVisa As DataTable
        vAcvPlanCode = ""
        vPlanName = ""
        vAcvOutlayCode = ""
        vOutlayType = ""
        vOutlayName = ""


        ' Budget rows are filtered by the optional arguments; the order they come back in matters
        ' for the grouping loop below.
        dtVisa = ReportProd_DALRIVIK.GetProd01VisaData_ALVOBEX(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo,
                                   parAcmNo1,
                                   parSelectTxt, parWhereTxt, parOrderTxt)

        '歷程資料參考 ApForm_History
        Dim wsFlowDB As New UI.FlowWebService.Web.FlowWebService
        ' Only the first history row is used, to fill the signer columns of both tables.
        Dim dtHistory As DataTable = wsFlowDB.GetHistoryListData(parAcmYear, parAcmNo, parAcmNo1)

        With dtVisa
            For vi = 0 To .Rows.Count - 1
                ' Groups consecutive rows by plan code. When the code changes, the plan name from
                ' GetPordRptPlanName (called with -2, 99 and vbCr) is written before "outlay code
                ' name"; later rows with the same code add only "outlay code name". Example: plan
                ' codes A, A, B give plan A + outlay, outlay, plan B + outlay, one per line. Rows
                ' not sorted by plan code repeat plan names.
                If vAcvPlanCode <> .Rows(vi).Item("acvPlanCode") & "" Then
                    If vOutlayName <> "" Then vOutlayName &= vbLf
                    vOutlayName &= ReportProd_DALRIVIK.GetPordRptPlanName(.Rows(vi).Item("acvOutlayYear"), .Rows(vi).Item("acvPlanCode"),
                                                                     New List(Of Integer)({-2, 99}), vbCr) & vbCr & .Rows(vi).Item("acvOutlayCode") & "" & " " & .Rows(vi).Item("oulOutlayName") & ""
                    vAcvPlanCode = .Rows(vi).Item("acvPlanCode") & ""
                Else
                    If vOutlayName <> "" Then vOutlayName &= vbLf
                    vOutlayName &= .Rows(vi).Item("acvOutlayCode") & "" & " " & .Rows(vi).Item("oulOutlayName") & ""
                End If

            Next
        End With
        ' The header row is built from the first budget row only; later budget rows reach DT1 only
        ' through vOutlayName and the list-mode total.
        Dim dr As DataRow = dt.NewRow
        With dtVisa
            dr("請辦單位") = .Rows(0).Item("WorkDepName") & ""
            dr("請辦日期") = .Rows(0).Item("acmCreateDTime") & ""
            dr("需要日期") = .Rows(0).Item("acmRequireDate") & ""
            dr("業務計畫") = vPlanName
            dr("用途別") = vOutlayType
            dr("名稱") = .Rows(0).Item("acmSubMemo") & ""
            dr("名稱1") = .Rows(0).Item("acmMemo") & ""
            dr("用途說明") = vmemo
            dr("採購方式") = .Rows(0).Item("acmProdMethod") & ""
            ' Estimate 1 is always written as company name, a full-width space and "$" with the
            ' amount in "#,0", so a zero amount shows "$0". Estimate 2 is written only when its
            ' company name is non-empty.
            dr("估價情形1") = .Rows(0).Item("acmProdFactory1") & "　$" & Format(Val(dtVisa.Rows(0)("acmProdMoney1") & ""), "#,0")
            If dtVisa.Rows(0)("acmProdFactory2") & "" <> "" Then
                dr("估價情形2") = dtVisa.Rows(0).Item("acmProdFactory2") & "　$" & Format(Val(dtVisa.Rows(0)("acmProdMoney2") & ""), "#,0")
            End If
            dr("辦理結果") = .Rows(0).Item("acmProdResult") & ""
            dr("動支編號") = .Rows(0).Item("acmWordNum") & ""
            dr("AgentName") = .Rows(0).Item("AgentName") & ""
            dr("請購數量") = vorderQty
            ' "#,0" always prints at least one digit: 0 gives "0", and 12345.6 gives "12,346".
            dr("預估金額") = vmoney.ToString("#,0")

            dr("acmEtcPayment") = .Rows(0).Item("acmEtcPayment") & ""
            dr("分機") = .Rows(0).Item("acmExt") & ""
            '預算科目
            dr("預算科目") = vOutlayName
            Dim vOutlayYear As String = .Rows(0).Item("acvOutlayYear") & ""
            ' More than one budget row: the subject cell shows "(詳清單)" and 門別 stays empty, while
            ' 預算金額 is later set from the DT2 total. One row: subject, purpose category, 門別 and
            ' amount all come from that row.
            If dtVisa.Rows.Count > vNonDataRowsQty Then
                dr("預算科目") = "(詳清單)"
                dr("年度") = .Rows(0).Item("acmYear")
            ElseIf dtVisa.Rows.Count <= vNonDataRowsQty Then
                ' A blank outlay year gives a blank subject without calling the name lookup.
                If String.IsNullOrEmpty(vOutlayYear) Then
                    dr("預算科目") = ""
                Else
                    dr("預算科目") = GetAllLevelPlanName_NORVIREX(.Rows(0).Item("acvOutlayYear") & "", .Rows(0).Item("acvPlanCode") & "", 2, 4, "-", Nothing, Nothing, Nothing)
                End If
                ' A plan code containing "413" or "415" anywhere, e.g. "04130", gets a blank 用途別;
                ' any other code gets the level-3 outlay name. And evaluates both IndexOf calls. A
                ' DBNull plan code becomes "" and so takes the lookup path.
                If (.Rows(0).Item("acvPlanCode").ToString.IndexOf("413") = -1) And (.Rows(0).Item("acvPlanCode").ToString.IndexOf("415") = -1) Then
                    Dim lstOutlayLevel As New List(Of Integer)
                    lstOutlayLevel.Add(3)
                    If String.IsNullOrEmpty(vOutlayYear) Then
                        dr("用途別") = ""
                    Else
                        dr("用途別") = GetAllLevelOulName_NORVIREX(GetOulDataDT(.Rows(0).Item("acvOutlayYear") & "", .Rows(0).Item("acvOutlayCode") & "", 3), lstOutlayLevel, "-")
                    End If
                Else
                    dr("用途別") = ""
                End If
                dr("年度") = .Rows(0).Item("acmYear")
                dr("門別") = .Rows(0).Item("accKindName")
                ' "#,#" prints nothing for zero, so a zero or non-numeric amount leaves the cell
                ' empty; 1234567 gives "1,234,567".
                dr("預算金額") = Format(Val(.Rows(0).Item("acvMoney") & ""), "#,#")
            End If
        End With
        ' The first product shares row 0 with the header fields. With no products, row 0 still
        ' exists and the product cells stay empty.
        If dtPord.Rows.Count > 0 Then
            dr("品名") = dtPord.Rows(0).Item("acdProdName") & ""
            dr("規格") = dtPord.Rows(0).Item("acdProdRule") & ""
            dr("單位") = dtPord.Rows(0).Item("acdProdUnit") & ""
            dr("數量") = Val(dtPord.Rows(0).Item("acdProdQry") & "")
            ' "#,#.####" rounds to at most four decimals and drops the decimal point when none
            ' remain: 12.5 gives "12.5", and 1234 gives "1,234".
            dr("單價") = Format(Val(dtPord.Rows(0).Item("acdProdPrice") & ""), "#,#.####")
            dr("總價") = Format(Val(dtPord.Rows(0).Item("acdMoney") & ""), "#,#")
            dr("用途") = dtPord.Rows(0).Item("acdMemo") & ""
        End If
        dt.Rows.Add(dr)
        If dtPord.Rows.Count > 1 Then
            ' Rows 1 onward hold one product each, in the order returned by the product query.
            For vi = 1 To dtPord.Rows.Count - 1
                dr = dt.NewRow
                dr("品名") = dtPord.Rows(vi).Item("acdProdName") & ""
                dr("規格") = dtPord.Rows(vi).Item("acdProdRule") & ""
                dr("單位") = dtPord.Rows(vi).Item("acdProdUnit") & ""
                dr("數量") = Val(dtPord.Rows(vi).Item("acdProdQry") & "")
                dr("單價") = Format(Val(dtPord.Rows(vi).Item("acdProdPrice") & ""), "#,#.####")
                dr("總價") = Format(Val(dtPord.Rows(vi).Item("acdMoney") & ""), "#,#")
                dr("用途") = dtPord.Rows(vi).Item("acdMemo") & ""
                dt.Rows.Add(dr)

            Next
        End If
        'Check DT1 Page Empty Rows
        Dim v1 As Integer = 0
        Dim v2 As Integer = 0
        ' vPageHead is 7, so each block holds 6 item rows. v1 is the count in the last partial
        ' block and v2 the blanks needed to fill it: 8 products give v1 = 2 and v2 = 4, so 12 item
        ' rows. An exact multiple (v1 = 0) adds nothing.
        v1 = dtPord.Rows.Count Mod (vPageHead - 1)
        v2 = (vPageHead - 1) - v1

        ' With no products nothing is padded, and DT1 ends up with just the header row and the
        ' total row.
        If dtPord.Rows.Count > 0 Then
            If v1 <> 0 Then
                For vi = 1 To v2
                    dr = dt.NewRow
                    dt.Rows.Add(dr)
                Next
            End If
        End If
        'Insert Empty Rows
        Dim x1 As Integer = 0
        Dim x2 As Integer = 0
        ' Blank separator rows are inserted in ascending order. Each insert shifts the later rows,
        ' so index 7*vi-1 lands after every 6 data rows: 6, 13, 20 and so on. Example: 8 items
        ' padded to 12 rows gives (12-1)\6 = 1 insert at index 6, making 13 rows; the total row then
        ' makes 14.
        x1 = (dt.Rows.Count - 1) \ (vPageHead - 1)
        ' A single block of six rows or fewer gives x1 = 0, so the total row follows directly with
        ' no separator.
        If x1 < 1 Then
            dr = dt.NewRow
            dr("品名") = "總計"
            ' The 總計 row shows the sum of all product acdMoney values in "#,0", independent of any
            ' budget amounts.
            dr("總價") = vmoney.ToString("#,0")
            dt.Rows.Add(dr)
        Else
            For vi = 1 To x1
                dr = dt.NewRow
                dt.Rows.InsertAt(dr, vPageHead * vi - 1)
            Next
            dr = dt.NewRow
            dr("品名") = "總計"
            dr("總價") = vmoney.ToString("#,0")
            dt.Rows.Add(dr)
        End If
        Dim lngTotal As Double = 0
        If dtVisa.Rows.Count > vNonDataRowsQty Then
            Dim vPlanCode As String = ""
            ' Each budget row becomes one DT2 row. Header fields are repeated from the first
            ' budget row, so every list row carries them.
            For Each dtRow As DataRow In dtVisa.Rows
                Dim vOutlayYear As String = dtRow("acvOutlayYear") & ""
                Dim dr2 As DataRow = dt2.NewRow
                If dtVisa.Rows.Count > 0 Then
                    dr2("動支編號") = dtVisa.Rows(0).Item("acmWordNum") & ""
                    dr2("AgentName") = dtVisa.Rows(0).Item("AgentName") & ""
                    dr2("請辦單位") = dtVisa.Rows(0).Item("WorkDepName") & ""
                    dr2("請辦日期") = dtVisa.Rows(0).Item("acmCreateDTime") & ""
                    dr2("名稱") = dtVisa.Rows(0).Item("acmSubMemo") & ""
                End If
                '用途別抓取3階、預算科目抓取2階
                If String.IsNullOrEmpty(vOutlayYear) Then
                    dr2("預算科目") = ""
                Else
                    ' Same subject and purpose-category rules as the single-row branch, applied
                    ' per row with that row's year, plan and outlay codes.
                    dr2("預算科目") = GetAllLevelPlanName_NORVIREX(dtRow("acvOutlayYear") & "", dtRow("acvPlanCode") & "", 2, 4, "-", Nothing, Nothing, Nothing)
                End If

                vPlanCode = dtRow("acvPlanCode") & ""
                If (vPlanCode.IndexOf("413") = -1) And (vPlanCode.IndexOf("415") = -1) Then
                    Dim lstOutlayLevel As New List(Of Integer)
                    lstOutlayLevel.Add(3)
                    If String.IsNullOrEmpty(vOutlayYear) Then
                        dr2("用途別") = ""
                    Else
                        dr2("用途別") = GetAllLevelOulName_NORVIREX(GetOulDataDT(dtRow("acvOutlayYear") & "", dtRow("acvOutlayCode") & "", 3), lstOutlayLevel, "-")
                    End If
                Else
                    dr2("用途別") = ""
                End If

                dr2("年度") = dtRow("acmYear")
                dr2("門別") = dtRow("accKindName")
                dr2("預算金額") = Format(Val(dtRow("acvMoney") & ""), "#,#")
                ' Val makes blank or non-numeric amounts count as 0 in the total, while their
                ' displayed cell is empty ("#,#" on 0).
                lngTotal += Val(dtRow("acvMoney") & "")
                dt2.Rows.Add(dr2)
            Next
            ' The raw Double sum goes onto the first list row only, unformatted; DT1 gets a
            ' formatted copy below. This branch needs at least two budget rows, so row 0 exists.
            dt2.Rows(0)("合計") = lngTotal

        End If

        ' Example: list amounts 1000 and 2500 give "3,500" in DT1 row 0, filling the 預算金額 left
        ' empty by the list-mode branch.
        If dtVisa.Rows.Count > vNonDataRowsQty Then dt.Rows(0)("預算金額") = Format(Val(lngTotal), "#,#")

        '主管決行(信件)
        If dt.Rows.Count > 0 Then
            ' Signer names go onto the first row of each table only; with no history rows they
            ' stay empty. DT1 always has at least one row here.
            If dtHistory.Rows.Count > 0 Then
                dt.Rows(0)("承辦人") = dtHistory.Rows(0).Item("申請人") & ""
                dt.Rows(0)("單位主管") = dtHistory.Rows(0)("單位主管") & ""
                dt.Rows(0)("秘書室") = dtHistory.Rows(0)("秘書室") & ""
                dt.Rows(0)("主計室") = dtHistory.Rows(0)("主計室") & ""
                dt.Rows(0)("決行") = dtHistory.Rows(0)("決行") & ""
            End If
        End If
        '主管決行(列管)
        If dt2.Rows.Count > 0 Then
            If dtHistory.Rows.Count > 0 Then
                dt2.Rows(0)("承辦人") = dtHistory.Rows(0).Item("申請人") & ""
                dt2.Rows(0)("單位主管") = dtHistory.Rows(0)("單位主管") & ""
                dt2.Rows(0)("秘書室") = dtHistory.Rows(0)("秘書室") & ""
                dt2.Rows(0)("主計室") = dtHistory.Rows(0)("主計室") & ""
                dt2.Rows(0)("決行") = dtHistory.Rows(0)("決行") & ""
            End If
        End If
        ' Callers retrieve the tables by the keys "DT1" and "DT2"; DT2 is included even when it
        ' has no rows.
        Dim dtSort As SortedList = New SortedList
        dtSort.Add("DT1", dt)
        dtSort.Add("DT2", dt2)
        Return dtSort
    End Function

#End Region
End Class
