' Builds report data for accounting reports from SQL Server queries and hands it to an Excel
' export helper. PrintExcel takes the report name before its first dot, fetches that report's
' DataTable from a matching Get...DT method, and then either opens the workbook or shows a
' "nothing to print" message. The GEN06 section sums base-query rows by the first character of
' acvPlanCode into one report row per group. Note (附記) lookups keyed on the first base row add
' name/content column pairs, and helper methods add plan and outlay text by running more queries
' through MsDbFun. All methods are Shared and keep no state between calls.
Imports System.Data.SqlClient
Imports DB.Base.BIZ
Imports ToolsFun

Partial Public Class DALRIVIK

    ''' <summary>
    ''' 取得機關名稱
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAgentName(Optional parCn As SqlClient.SqlConnection = Nothing) As String
        ' Reads sysOrgName from the first row basBaseData returns. There is no Order By, so this
        ' relies on the table holding the single organisation row.
        Dim vsql As String
        ' The transaction is left as Nothing, so GetDbVal runs the query without one, on parCn
        ' when the caller supplies it.
        Dim vTrans As SqlTransaction = Nothing

        '------------------------------------------------------------
        vsql = "Select Top 1 sysOrgName From basBaseData"

        ' Concatenating with "" turns a Nothing result into an empty string, so callers always get
        ' a String.
        Return ToolsFun.MsDbFun.GetDbVal(vsql, Nothing, parCn, vTrans) & ""

    End Function

    ''' <summary>
    ''' 列印 Excel 奧援
    ''' </summary>
    ''' <param name="parReportName"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcpPayNo1"></param>
    ''' <param name="parAcmKidNum"></param>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmPassFlag"></param>
    ''' <param name="parMarkUnitNo"></param>
    ''' <param name="parWorkUnitNo"></param>
    ''' <param name="parBgtUnitNo"></param>
    ''' <param name="parPage1Qty"></param>
    ''' <param name="parPage2Qty"></param>
    ''' <param name="parRptStyle"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <remarks></remarks>
    Public Shared Sub PrintExcel(ByVal parReportName As String _
                                                                , ByVal parAcmYear As Integer _
                                                                , Optional ByVal parAcmNoPrv As Integer = 0 _
                                                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                                                , Optional ByVal parAcmNo2 As Integer = -1 _
                                                                , Optional ByVal parAcpPayYear As Integer = 0 _
                                                                , Optional ByVal parAcpPayNo As Integer = 0 _
                                                                , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                                                , Optional ByVal parAcmKidNum As String = Nothing _
                                                                , Optional ByVal parAcmWordNum As String = Nothing _
                                                                , Optional ByVal parAcmPassFlag As Integer = -1 _
                                                                , Optional ByVal parMarkUnitNo As String = Nothing _
                                                                , Optional ByVal parWorkUnitNo As String = Nothing _
                                                                , Optional ByVal parBgtUnitNo As String = Nothing _
                                                                , Optional ByVal parPage1Qty As Integer = 0 _
                                                                , Optional ByVal parPage2Qty As Integer = 0 _
                                                                , Optional ByVal parRptStyle As String = "0" _
                                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                                , Optional ByVal parVisaStageFlag As String = "2" _
                                                                , Optional ByVal parVisaStage As String = Nothing _
                                                                , Optional ByVal parPrintAddVisaData As String = "0")
        ' vDT receives the report rows for whichever report name matches below; it stays Nothing
        ' when no Case matches.
        Dim vDT As DataTable
        Dim vHT As SortedList

        ' Used as the sheet index argument only in the vHT branch further down; the vDT branch
        ' passes the literal "1".
        Dim vSheetIdx As String = "1" '奧援 2019/03/15
        ' ".xls" is appended only when a dot appears after the first character. For example,
        ' "Gen03" becomes "Gen03.xls" and "Gen03.xlsx" stays as it is, but ".abc" still gets
        ' ".xls" because IndexOf returns 0.
        Dim vFName As String = parReportName & IIf(parReportName.IndexOf(".") > 0, "", ".xls") '預設的報表檔案名稱
        Dim vTitleRow As String
        ' The report key is the lowercased text before the first dot, so "GEN01.xls", "gen01" and
        ' "Gen01.xlsx" all select the Gen01 case.
        Select Case LCase(parReportName).Split(".")(0) '以 parKind 值決定報表種類
            Case LCase("Gen01")
                '定期(非)定期會計報告--一般業務名目收付表 --5
                vTitleRow = " GroupNo "
                ' Arguments go to GetGen01DT by position, so their order must match its signature;
                ' parAcmNo1 is the seventh argument and Nothing the eighth.
                vDT = GetGen01DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, Nothing, parVisaStage, parPrintAddVisaData)

                '2019/03/15 奧援 決定要顯示 EXCEL 那一頁
                Dim vIDX1 As String = ""
                ' Stops at the first row whose acpEtcPayment is 1, which is enough to switch the
                ' workbook template. A null field becomes "" and Val gives 0, so the template does
                ' not switch.
                For vI1 As Integer = 0 To vDT.Rows.Count - 1
                    ' Val returns a Double, and the comparison with the string "1" converts it, so
                    ' a field holding "1" or 1 both match.
                    If Val(vDT.Rows(vI1)("acpEtcPayment") & "") = "1" Then
                        '奧援，要列印的下標 1 
                        vIDX1 = "1"
                        Exit For
                    End If
                Next
                ' Rebuilds the file name from the lowercased key, dropping any extension the
                ' caller gave. "Gen01.xlsx" becomes "gen01.xls", or "gen011.xls" when a row with
                ' acpEtcPayment 1 was found.
                vFName = LCase(parReportName).Split(".")(0) & vIDX1 & ".xls" '預設的報表檔案名稱
            Case LCase("Gen03")
                '定期(非)定期會計報告--本年度暫付、代收及保管款收付情形、還款截止期限表(院辦年度會報)(GEN03).xls" : Gen03
                '定期(非)定期會計報告--歷年累積代收及保管款情形表(帳載)﹝歷年未攤情形表﹞(院辦年度會報)(GEN033)
                '原算法未 帶入計畫名稱，要更新計畫名稱，又該筆資料已給使用，為了不相互影響另外增加一個 PrintPlanCode 來給列印使用 2021/12/16
                vDT = GetGen03DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, 5, Nothing)
                ' Rewrites 計畫名稱 in place before export so the sheet shows the alias, a line feed,
                ' the print code and then the name.
                For Each vDR As DataRow In vDT.Rows
                    ' Example: plnAliasNo "A1", PrintPlanCode "0123" and 計畫名稱 "X" give "A1", a
                    ' line feed, then "─0123X". With an empty PrintPlanCode both the dash and the
                    ' code are left out, giving "A1", a line feed, then "X".
                    vDR("計畫名稱") = vDR("plnAliasNo") & vbLf & IIf(vDR("PrintPlanCode") & "" <> "", "─", "") & vDR("PrintPlanCode") & vDR("計畫名稱")
                Next
                vTitleRow = " GroupNo "
            ' This case sets no vTitleRow, so ShowExcel receives Nothing for the title row
            ' argument.
            Case LCase("Gen031")
                '定期(非)定期會計報告--本年度暫付、代收及保管款收付情形、還款截止期限表(院辦年度會報)(GEN03).xls" : Gen03
                '定期(非)定期會計報告--歷年累積代收及保管款情形表(帳載)﹝歷年未攤情形表﹞(院辦年度會報)(GEN033)
                vDT = GetGen031DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, Nothing, parVisaStage)
        End Select

        ' An empty table produces a message instead of an empty workbook; a Nothing table falls
        ' through to the vHT check.
        If Not (vDT Is Nothing) Then
            If vDT.Rows.Count > 0 Then
                ' Only parRptStyle "2" sets the fourth ShowExcel argument to True; "0", the
                ' default, and any other value give False.
                ExcelHelper.ShowExcelObj.ShowExcel(vDT, vFName, vTitleRow, IIf(parRptStyle = "2", True, False), Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            Else
                ' Shows the message "找不到該筆資料列印。" to the user when the query returned no rows.
                ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
            End If
        Else : If Not (vHT Is Nothing) Then
                ' GetByIndex(0) takes the value with the lowest key in the sorted list, and only
                ' that table's row count decides whether anything prints.
                Dim vDT0 As DataTable = CType(vHT.GetByIndex(0), DataTable)
                If vDT0.Rows.Count > 0 Then
                    ' Differs from the vDT branch only in passing vSheetIdx as the sheet index.
                    ExcelHelper.ShowExcelObj.ShowExcel(vDT, vFName, vTitleRow, IIf(parRptStyle = "2", True, False), Nothing, True, Nothing, 1, 0, vSheetIdx, Nothing, Nothing, Nothing)
                Else
                    ToolsFun.WebMsgFun.Show("找不到該筆資料列印。")
                End If
            End If
        End If
    End Sub

#Region "代收款收付情形表(GEN06)"

    '代收款收付情形表(GEN06)「(分類帳)(GL_AC51)」 
    Public Shared Function GetGen06Sql(ByVal parAcmYear As Integer _
                                    , Optional ByVal parAcmNo As Integer = 0 _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcpPayYear As Integer = 0 _
                                    , Optional ByVal parAcpPayNo As Integer = 0 _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing) As String
        '依傳入參數取得 SQL 子查詢，可用於其它查詢用
        '代收款收付情形表(GEN06)「(分類帳)(GL_AC51)」 

        Return RptBaseSql.GetGen06BaseSql(parAcmYear _
                                          , parAcmNo _
                                          , parAcmWordNum _
                                          , parAcpPayYear _
                                          , parAcpPayNo _
                                          , parSelectTxt _
                                          , parWhereTxt _
                                          , parOrderTxt _
                                   )

    End Function

    ''' <summary>
    ''' 代收款收付情形表(GEN06) 
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGen06DT(ByVal parAcmYear As Integer _
                                                                , Optional ByVal parAcmNo As Integer = 0 _
                                                                , Optional ByVal parAcmWordNum As String = Nothing _
                                                                , Optional ByVal parAcpPayYear As Integer = 0 _
                                                                , Optional ByVal parAcpPayNo As Integer = 0 _
                                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                                , Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' vSQL is reused below, first for the base query and later as the select-list text for
        ' each note lookup.
        Dim vSQL As String
        Dim vOldDT, vAttDT_atk, vAttDT_atm, vAttDT_atd As DataTable
        Dim vDR, vDR1 As DataRow
        ' Columns are added by name only, so every column, including acpMoney, holds strings.
        Dim vDT As New DataTable '準備要設定給報表呈現用的資料集
        Dim vHtml2TxtStr As String = ""
        With vDT.Columns

            ' GroupNo holds the first character of acvPlanCode; there is one report row per
            ' distinct value.
            .Add("GroupNo")  'Key
            .Add("DataNo")  'Key
            .Add("acpMarkDate")
            .Add("acmWordNum")
            .Add("AgentName")
            .Add("ReportTitle")  '標題欄
            .Add("acpMemo")
            .Add("acpSubMemo")
            .Add("acpMoney")
            .Add("CMoney")
            .Add("acpReturnDate")
            .Add("PlanName2")
            .Add("OulName2")

            ' The first three note pairs always exist so the workbook template can reference them
            ' even when a record has fewer notes.
            .Add("附記名稱01")
            .Add("附記內容01")
            .Add("附記名稱02")
            .Add("附記內容02")
            .Add("附記名稱03")
            .Add("附記內容03")

        End With

        '取得 SQL 語法
        vSQL = GetGen06Sql(parAcmYear, parAcmNo, parAcmWordNum, parAcpPayYear, parAcpPayNo, , , Nothing)

        ' vOldDT holds the raw base rows; later its DefaultView is filtered and re-sorted per
        ' group.
        vOldDT = MsDbFun.GetDbTable(vSQL)
        ' vHT maps each group character to the summed acvMoney of its rows. Because SortedList
        ' orders its keys, report rows come out in ascending group order.
        Dim vHT As New SortedList, vAmount As Double
        Dim vGroupNo As String
        Dim vCodPlanTotalDT As New DataTable
        Dim vCodPlanType As String = ""
        With vCodPlanTotalDT.Columns
            .Add("PlanType")
            .Add("PlanTotalMoney")
        End With

        For vI As Integer = 0 To vOldDT.Rows.Count - 1
            ' Example: acvPlanCode "41020001" gives group "4".
            vGroupNo = Left(vOldDT.Rows(vI)("acvPlanCode"), 1)
            '針對計畫類別記錄加總
            Try
                ' The first row of a group stores its raw acvMoney. Later rows make Add throw on
                ' the duplicate key, and the Catch adds their amount to the stored total instead.
                vHT.Add(vGroupNo, vOldDT.Rows(vI)("acvMoney"))
            Catch ex As Exception
                ' Example: rows 4001 with 100 and 4002 with 50 both fall in group "4", whose
                ' stored total becomes 150.
                vHT.SetByIndex(vHT.IndexOfKey(vGroupNo), vHT.GetByIndex(vHT.IndexOfKey(vGroupNo)) + Val(vOldDT.Rows(vI)("acvMoney")))
            End Try

        Next

        ' The note lookups below read their keys from the first row of the base query, so an
        ' empty result returns the empty report table here.
        If vOldDT.Rows.Count = 0 Then
            Return vDT
        End If
        ' All note lookups use the keys of the first base row only, so every group row gets the
        ' same note values.
        Dim vF_No As Integer = vOldDT.Rows(0)("acmYear") '此支付資料的出缺勤主檔年度
        ' A non-zero acmNoPrv takes priority over acmNo. For example, acmNoPrv 0 and acmNo 15 give
        ' 15, while acmNoPrv 12 gives 12. IIf evaluates both branches before choosing.
        Dim vF_AcmNo As Integer = IIf(Val(vOldDT.Rows(0)("acmNoPrv") & "") = 0, vOldDT.Rows(0)("acmNo"), Val(vOldDT.Rows(0)("acmNoPrv") & "")) '此支付資料的出缺勤主檔號 For mark
        Dim vF_Year As Integer = vOldDT.Rows(0)("acpPayYear") '此資料的會計年度
        Dim vF_No_pay As Integer = vOldDT.Rows(0)("acpPayNo") '此資料的會計傳票號,

        '本資料所屬附記
        Dim vF_Kind As Integer = 0 '附記種類 For mark
        Dim vF_ItemKindNo As Integer = 0 '附記種類編號 For mark
        ' Passed as the select list, so this lookup returns one row per distinct note kind.
        vSQL = " Select Distinct atkCode, atkName "
        ' Each row of vAttDT_atk later becomes one 附記名稱/附記內容 column pair.
        vAttDT_atk = AttItems.DAT.ActPayAtt.GetSelectData(vF_No, vF_AcmNo, vF_Year, vF_No_pay, vF_Kind, Nothing, _
                        vF_ItemKindNo, vSQL)

        ' These repeat the first lookup's key values exactly, so all three lookups target the same
        ' payment record.
        Dim vF_No2 As Integer = vOldDT.Rows(0)("acmYear") '此支付資料的出缺勤主檔年度
        Dim vF_AcmNo2 As Integer = IIf(Val(vOldDT.Rows(0)("acmNoPrv") & "") = 0, vOldDT.Rows(0)("acmNo"), Val(vOldDT.Rows(0)("acmNoPrv") & "")) '此支付資料的出缺勤主檔號 For mark
        Dim vF_Year2 As Integer = vOldDT.Rows(0)("acpPayYear") '此資料的會計年度
        Dim vF_No_pay2 As Integer = vOldDT.Rows(0)("acpPayNo") '此資料的會計傳票號,

        '本資料所屬附記
        Dim vF_Kind2 As Integer = 0 '附記種類 For mark
        Dim vF_ItemKindNo2 As Integer = 0 '附記種類編號 For mark
        ' atkCode is included so each item row can be tied back to its note kind.
        vSQL = " Select Distinct atmCode, atmName, atkCode "
        vAttDT_atm = AttItems.DAT.ActPayAtt.GetSelectData(vF_No2, vF_AcmNo2, vF_Year2, vF_No_pay2, vF_Kind2, Nothing, _
                      vF_ItemKindNo2, vSQL)

        Dim vF_No3 As Integer = vOldDT.Rows(0)("acmYear") '此支付資料的出缺勤主檔年度
        Dim vF_AcmNo3 As Integer = IIf(Val(vOldDT.Rows(0)("acmNoPrv") & "") = 0, vOldDT.Rows(0)("acmNo"), Val(vOldDT.Rows(0)("acmNoPrv") & "")) '此支付資料的出缺勤主檔號 For mark
        Dim vF_Year3 As Integer = vOldDT.Rows(0)("acpPayYear") '此資料的會計年度
        Dim vF_No_pay3 As Integer = vOldDT.Rows(0)("acpPayNo") '此資料的會計傳票號,

        '本資料所屬附記
        Dim vF_Kind3 As Integer = 0 '附記種類 For mark
        Dim vF_ItemKindNo3 As Integer = 0 '附記種類編號 For mark
        ' atmCode ties each detail row, with its HTML text, to its item; HtmlToTxt uses these
        ' links.
        vSQL = " Select Distinct atdNo, atdNameHtml, atmCode "
        vAttDT_atd = AttItems.DAT.ActPayAtt.GetSelectData(vF_No3, vF_AcmNo3, vF_Year3, vF_No_pay3, vF_Kind3, Nothing, _
                      vF_ItemKindNo3, vSQL)

        ' Starts at index 3 because pairs 01 to 03 already exist. With five note kinds, this adds
        ' 附記名稱04/附記內容04 and 附記名稱05/附記內容05, since Format(4, "00") gives "04".
        For vK0 As Integer = 3 To vAttDT_atk.Rows.Count - 1
            vDT.Columns.Add("附記名稱" & Format((vK0 + 1), "00"))
            vDT.Columns.Add("附記內容" & Format((vK0 + 1), "00"))
        Next

        ' Iterates groups in the SortedList's key order, and this order becomes the row order of
        ' the report.
        For vI As Integer = 0 To vHT.Count - 1
            ' The filter stays on vOldDT.DefaultView, which GetAllLevelOulName also re-sorts for
            ' the same group.
            vOldDT.DefaultView.RowFilter = "acvPlanCode Like '" & vHT.GetKey(vI) & "%'"
            ' The group keys came from these same rows, so this guard normally passes; it only
            ' avoids indexing an empty view.
            If vOldDT.DefaultView.Count > 0 Then

                vDR = vDT.NewRow
                vDR("GroupNo") = vHT.GetKey(vI)
                ' Header fields come from the first row of the filtered view, so when rows in one
                ' group differ in these fields, only the first row's values appear.
                vDR("acpMarkDate") = BaseBiz.WDateToCDate(vOldDT.DefaultView(0)("acpMarkDate") & "")
                ' Example: acmWordNum "A", acmNo1 "7" and acpPayNo 12 give "A-7-12". A null acmNo1
                ' becomes 0 through Val.
                vDR("acmWordNum") = vOldDT.DefaultView(0)("acmWordNum") & "-" & Val(vOldDT.DefaultView(0)("acmNo1") & "") & "-" & vOldDT.DefaultView(0)("acpPayNo")
                vDR("AgentName") = vOldDT.DefaultView(0)("AgentName")
                ' Group "4" is titled 代收款 and every other group 暫付款; the comparison is on the
                ' string key.
                vDR("ReportTitle") = IIf(vDR("GroupNo") = "4", "代收款", "暫付款")
                vDR("acpMemo") = vOldDT.DefaultView(0)("acpMemo")
                vDR("acpSubMemo") = vOldDT.DefaultView(0)("acpSubMemo")
                ' Copies the summed total from vHT; it is stored as text because the column is
                ' untyped.
                vDR("acpMoney") = vHT.GetByIndex(vHT.IndexOfKey(vDR("GroupNo")))
                ' Val converts the stored text back to a number before the Chinese-numeral
                ' conversion.
                vDR("CMoney") = BaseBiz.WNumToChtNum(Val(vDR("acpMoney") & ""))
                vDR("acpReturnDate") = BaseBiz.WDateToCDate(vOldDT.DefaultView(0)("acpReturnDate") & "")
                ' Reruns the base query, with a Having filter restricting it to plan codes that
                ' start with this group's key.
                vDR("PlanName2") = GetGen06PlanData(parAcmYear, parAcmNo, parAcmWordNum, parAcpPayYear, parAcpPayNo, , " And acvPlanCode Like '" & vHT.GetKey(vI) & "%'", Nothing)
                ' Receives the filtered view, so the outlay text covers only this group's rows.
                vDR("OulName2") = GetAllLevelOulName(vOldDT.DefaultView)

                ' The 附記 columns 01 to 03 are always in vDT; further note kinds get their
                ' columns added before the group rows are built.
                For vK0 As Integer = 0 To vAttDT_atk.Rows.Count - 1
                    ' Column names use the two-digit index vK0 + 1, matching the pairs created
                    ' above; note kind 0 fills 附記名稱01.
                    vDR("附記名稱" & Format((vK0 + 1), "00")) = vAttDT_atk.Rows(vK0)("atkName") '附記名稱
                    vHtml2TxtStr = HtmlToTxt(vAttDT_atk.Rows(vK0)("atkCode"), vAttDT_atm, vAttDT_atd, "0") '先取以取明細內容第一行  '取 Html 附記文字
                    vDR("附記內容" & Format((vK0 + 1), "00")) = vHtml2TxtStr '附記內容
                Next

                ' A group row is added only after all its note columns are filled.
                vDT.Rows.Add(vDR)
            End If

        Next

        ' Returns one row per group, or an empty table with the fixed columns when the base query
        ' had no rows.
        Return vDT

    End Function

    Private Shared Function GetGen06PlanData(ByVal parAcmYear As Integer _
                                                                , Optional ByVal parAcmNo As Integer = 0 _
                                                                , Optional ByVal parAcmWordNum As String = Nothing _
                                                                , Optional ByVal parAcpPayYear As Integer = 0 _
                                                                , Optional ByVal parAcpPayNo As Integer = 0 _
                                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                                , Optional ByVal parOrderTxt As String = Nothing) As String
        ' Wraps the GEN06 base SQL, adds derived columns, and then groups by plan alias, plan code
        ' and outlay code.
        Dim vSQL As New System.Text.StringBuilder
        Dim vDT As DataTable
        With vSQL
            ' Max over the grouped rows collapses them to one AccKindFlag and one acvOutlayYear
            ' per plan and outlay pair.
            .AppendLine(" Select Distinct ")
            .AppendLine("           PlanAliasNo3, PlanCode3, acvPlanCode, acvOutlayCode, Max(AccKindFlag) As AccKindFlag, Max(acvOutlayYear) As acvOutlayYear ")
            .AppendLine("       From ( ")
            .AppendLine("               --===↓↓↓基底資料加上其他需要欄位===")
            .AppendLine("               Select Distinct ")
            .AppendLine("                   *  ")
            ' Rows with acvAccKind '2' are flagged with '*', which is appended to the plan code in
            ' the returned text.
            .AppendLine("                   , (Case When IsNull(acvAccKind,'')='2' Then '*' Else '' End ) As AccKindFlag ")
            .AppendLine("                   , (Select IsNull(plnAliasNo, plnPlanCode) As plnAliasNo ")
            .AppendLine("                               From codPlanCode PN Where PN.codCodeVer =DS.acvOutlayYear ")
            ' Picks the codPlanCode entry of the same code version whose plan code prefixes
            ' acvPlanCode and whose level range covers level 3. A null plnLevelEnd is treated as a
            ' single-level entry.
            .AppendLine("                                   And DS.acvPlanCode Like  PN.plnPlanCode + '%'  And 3 Between PN.plnLevel And IsNull(plnLevelEnd, plnLevel) ")
            .AppendLine("                       ) As PlanAliasNo3 ")
            .AppendLine("                   , (Select IsNull(plnAliasNo, plnPlanCode) As plnAliasNo ")
            .AppendLine("                               From codPlanCode PN Where PN.codCodeVer =DS.acvOutlayYear ")
            .AppendLine("                                   And DS.acvPlanCode Like  PN.plnPlanCode + '%'  And 3 Between PN.plnLevel And IsNull(plnLevelEnd, plnLevel) ")
            .AppendLine("                       ) As PlanCode3 ")
            .AppendLine("               From ( ")
            .Append(RptBaseSql.GetGen06BaseSql(parAcmYear _
                                          , parAcmNo _
                                          , parAcmWordNum _
                                          , parAcpPayYear _
                                          , parAcpPayNo _
                                          , Nothing _
                                          , Nothing _
                                          , Nothing))
            .AppendLine("                  ) DS ")
            .AppendLine("               --===↑↑↑基底資料加上其他需要欄位===")
            .AppendLine("      ) DS ")
            ' Grouping removes duplicate detail rows, so each plan and outlay pair counts once in
            ' the row-count test below.
            .AppendLine("    Group By PlanAliasNo3, PlanCode3, acvPlanCode, acvOutlayCode  ")
            ' "Having 1=1" lets callers pass a filter that begins with " And", as GetGen06DT does.
            .AppendLine("  Having 1=1 ")
            ' For strings, VB treats Nothing as "", so both Nothing and an empty filter are
            ' skipped. Otherwise the text is appended to the SQL as it is.
            If parWhereTxt <> Nothing Then
                .Append(parWhereTxt)
            End If
            .Append("  Order By ")
            ' Without caller ordering, rows sort by level-3 alias and then plan code.
            If parOrderTxt <> Nothing Then
                .Append(parOrderTxt)
            Else : .Append("    PlanAliasNo3, acvPlanCode ")
            End If
        End With

        vDT = MsDbFun.GetDbTable(vSQL.ToString())
        ' More than one plan and outlay pair returns the fixed text "詳支出科目分攤表" instead of listing
        ' plans.
        If vDT.Rows.Count > 1 Then
            Return "詳支出科目分攤表"
        Else
            ' With zero rows the loop does not run and the result is just a line feed.
            Dim vPlanNames As String = ""
            Dim vPlanCodes As String = ""
            Dim vPlanCode3 As String = ""
            Dim vAccKindFlag As String = ""
            For vI As Integer = 0 To vDT.Rows.Count - 1
                ' A new level-3 alias starts a new line in both the code text and the name text.
                If vPlanCode3 <> vDT.Rows(vI)("PlanAliasNo3") Then
                    If vPlanCodes <> "" Then
                        vPlanCodes &= vbLf
                    End If
                    ' Example: alias "P3", acvPlanCode "12345678" and flag "*" give "P3─5678*".
                    vPlanCodes &= vDT.Rows(vI)("PlanAliasNo3") & "─" & Right(vDT.Rows(vI)("acvPlanCode"), 4) & vDT.Rows(vI)("AccKindFlag")

                    vPlanCode3 = vDT.Rows(vI)("PlanAliasNo3")
                    ' vAccKindFlag holds the last acvPlanCode seen, not a flag, and is compared
                    ' against later rows under the same alias.
                    vAccKindFlag = vDT.Rows(vI)("acvPlanCode")

                    If vPlanNames <> "" Then
                        vPlanNames &= vbLf
                    End If
                    ' Names span levels 3 to 4 of the plan hierarchy, joined by "─".
                    vPlanNames &= GetAllLevelPlanName(vDT.Rows(vI)("acvOutlayYear"), vDT.Rows(vI)("acvPlanCode"), 3, 4)
                Else
                    '非 同 body 數列
                    If vAccKindFlag <> vDT.Rows(vI)("acvPlanCode") Then
                        If vPlanCodes <> "" Then
                            vPlanCodes &= ", "
                        End If
                        ' Further plan codes under the same alias are appended with ", " on the
                        ' same line.
                        vPlanCodes &= Right(vDT.Rows(vI)("acvPlanCode"), 4) & vDT.Rows(vI)("AccKindFlag")

                        vAccKindFlag = vDT.Rows(vI)("acvPlanCode")
                        If vPlanNames <> "" Then
                            vPlanNames &= ", "
                        End If
                        ' Only the level-4 name is added here, because the level-3 part is already
                        ' on the line.
                        vPlanNames &= GetAllLevelPlanName(vDT.Rows(vI)("acvOutlayYear"), vDT.Rows(vI)("acvPlanCode"), 4, 4)

                    End If
                End If
            Next
            ' Returns the code line(s), a line feed, and then the name line(s).
            Return vPlanCodes & vbLf & vPlanNames
        End If

    End Function

    ''' <summary>
    ''' Setting Sort changes the caller's view, here vOldDT.DefaultView, and the new order lasts
    ''' after this call returns.
    ''' </summary>
    Private Shared Function GetAllLevelOulName(ByVal parDV As DataView) As String
        parDV.Sort = "acvOutlayCode"
        Dim vOulNames As String = ""
        Dim vOulCode As String = ""
        Dim vOulCodePrv As String = ""

        ' A view with more than one row yields an empty string, so outlay text appears only for a
        ' single-row group.
        If parDV.Count > 1 Then
            Return ""
        End If

        For vI As Integer = 0 To parDV.Count - 1

            ' Skips consecutive rows that repeat the previous outlay code, which works because the
            ' view is sorted by that code.
            If vOulCodePrv <> parDV(vI)("acvOutlayCode") & "" Then
                If vOulNames <> "" Then
                    vOulNames &= vbCrLf
                End If
                ' Example: outlay code "0101" gives "0101 " followed by every level name of that
                ' code, joined by "─".
                vOulNames &= parDV(vI)("acvOutlayCode") & " " & GetOulAllLevelName(parDV(vI)("acvOutlayYear"), parDV(vI)("acvOutlayCode"), 0, 0, "─", Nothing, Nothing, Nothing)
                vOulCodePrv = parDV(vI)("acvOutlayCode")
            End If
        Next
        Return vOulNames
    End Function

    Private Shared Function GetAllLevelPlanName(ByVal parDV As DataView) As String
        ' Sorts the caller's view by acvPlanCode, and the sort stays on the view after return.
        parDV.Sort = "acvPlanCode"
        Dim vPlans As String = ""
        Dim vLastPlanCode3 As String = ""
        Dim vLastPlanCode As String = ""

        For vI As Integer = 0 To parDV.Count - 1
            ' The comparison is against acvOutlayCode, so each change of outlay code overwrites
            ' vPlans; the result reflects the last distinct outlay code in plan-code order.
            If vLastPlanCode <> parDV(vI)("acvOutlayCode") Then
                vPlans = GetOulAllLevelName(parDV(vI)("acvOutlayYear"), parDV(vI)("acvOutlayCode"), 2, 3, "─", Nothing, Nothing, Nothing)
                vLastPlanCode = parDV(vI)("acvOutlayCode")
            End If
        Next
        Return vPlans
    End Function

    Private Shared Function GetAllLevelPlanName(ByVal parDT As DataTable) As String

    End Function

    ''' <summary>
    ''' Joins plnPlanName of every hierarchy row in the level range, using parSplitFlag.
    ''' </summary>
    Private Shared Function GetAllLevelPlanName(ByVal parCodCodeVer As Integer _
                                                            ,
                                                            ByVal parPlanCode As String _
                                                            ,
                                                            Optional ByVal parMinevel As Integer = 0 _
                                                            ,
                                                            Optional ByVal parMaxLevel As Integer = 0 _
                                                            ,
                                                            Optional ByVal parSplitFlag As String = "─" _
                                                            ,
                                                            Optional ByVal parSelectTxt As String = Nothing _
                                                            ,
                                                            Optional ByVal parWhereTxt As String = Nothing _
                                                            ,
                                                            Optional ByVal parOrderTxt As String = Nothing _
                                                            ) As String
        Dim vDT As DataTable
        Dim vI As Integer
        Dim vName As String = ""

        ' Nothing is passed for select, where and order, so this method's own text parameters do
        ' not reach the query.
        vDT = GetAllLevelPlanNameDT(parCodCodeVer, parPlanCode, parMinevel, parMaxLevel, Nothing, Nothing, Nothing)
        ' Example: rows named "A" then "B" give "A─B"; no rows give an empty string.
        For vI = 0 To vDT.Rows.Count - 1
            If vName <> "" Then
                vName &= parSplitFlag
            End If
            vName &= vDT.Rows(vI)("plnPlanName")
        Next
        Return vName
    End Function

    ''' <summary>
    ''' Joins each level as plan code plus name, one level per line.
    ''' </summary>
    Private Shared Function GetAllLevelPlanName_NORVIREX(ByVal parCodCodeVer As Integer _
                                                                            ,
                                                                            ByVal parPlanCode As String _
                                                                            ,
                                                                            Optional ByVal parMinevel As Integer = 0 _
                                                                            ,
                                                                            Optional ByVal parMaxLevel As Integer = 0 _
                                                                            ,
                                                                            Optional ByVal parSplitFlag As String = "─" _
                                                                            ,
                                                                            Optional ByVal parSelectTxt As String = Nothing _
                                                                            ,
                                                                            Optional ByVal parWhereTxt As String = Nothing _
                                                                            ,
                                                                            Optional ByVal parOrderTxt As String = Nothing _
                                                                            ) As String

        '本函數專供 gen061.xls ，一個 計畫 包含二列 ，一列 計畫代號，一列 計畫名稱。

        Dim vDT As DataTable
        Dim vI As Integer
        Dim vName As String = ""

        ' Uses the same hierarchy lookup as GetAllLevelPlanName, so both produce their levels in
        ' the same row order.
        vDT = GetAllLevelPlanNameDT(parCodCodeVer, parPlanCode, parMinevel, parMaxLevel, Nothing, Nothing, Nothing)
        For vI = 0 To vDT.Rows.Count - 1
            If vName <> "" Then
                '前面有資料時，換行
                vName &= vbCrLf
            End If
            ' Example: rows ("01", "X") and ("0101", "Y") give "01X", a CRLF, then "0101Y".
            vName &= vDT.Rows(vI)("plnPlanCode") & vDT.Rows(vI)("plnPlanName")
        Next
        Return vName
    End Function

    ''' <summary>
    ''' 取得計畫層級名稱
    ''' </summary>
    ''' <param name="parCodCodeVer"></param>
    ''' <param name="parPlanCode"></param>
    ''' <param name="parMinevel"></param>
    ''' <param name="parMaxLevel"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetAllLevelPlanNameDT(ByVal parCodCodeVer As Integer _
                                                                                    ,
                                                                                    ByVal parPlanCode As String _
                                                                                    ,
                                                                                    Optional ByVal parMinevel As Integer = 0 _
                                                                                    ,
                                                                                    Optional ByVal parMaxLevel As Integer = 0 _
                                                                                    ,
                                                                                    Optional ByVal parSelectTxt As String = Nothing _
                                                                                    ,
                                                                                    Optional ByVal parWhereTxt As String = Nothing _
                                                                                    ,
                                                                                    Optional ByVal parOrderTxt As String = Nothing _
                                                                                    ) As DataTable
        '取得計畫層級名稱
        Dim vSQL As String
        ' The SQL builder receives only the code version, plan code and level range; select, where
        ' and order are passed as Nothing.
        vSQL = GetPlanAllLevelDataSQL(parCodCodeVer, parPlanCode, parMinevel, parMaxLevel, Nothing, Nothing, Nothing)
        ' Row order comes from the generated SQL, and both name-joining methods rely on it.
        Return MsDbFun.GetDbTable(vSQL)
    End Function

#End Region


End Class
