' Builds the datasets behind three printed forms: a taxi-fare claim, a direct-expense claim, and a
' repair or purchase request. GetGen09DT and GetGen10DT follow the same path. They take the header
' row from GetGen01DT, tick payment-option columns from the paid-from records, then add detail
' rows that start from that header. GetGen09DT also splits its rows into up to three tables for
' paging. GetCase02DT builds request rows from two ReportProd_DALRIVIK queries and adds approver
' names from FlowWebService history. The functions shown work only on local tables and keep no
' state between calls.
Imports DB.BaseSql.DAT
Imports System.Data.SqlClient
Imports ToolsFun.WebDateFun
Imports DB.Prod.DAT
Imports DB.AttItems.DAT
Imports DB.Base.BIZ
Imports UI.FlowWebService.Web
Imports MyLibrary
Imports BL.Act.WS
Partial Public Class DALRIVIK
    ''' <summary>
    ''' Returns one, two or three tables depending on how many taxi rows exist, plus a one-column
    ''' dt_Money table that is built but never added to the returned DataSet.
    ''' </summary>
    Public Shared Function GetGen09DT(parAcmYear As Integer, parAcmNo As Integer,
                                      parAcpPayYear As Integer, parAcpPayNo As Integer, parAcpPayNoPrv As Integer, Optional parAcmWordNum As String = Nothing,
                                      Optional parAcpPayNo1 As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parVisaStage As String = Nothing, Optional parPrintAddVisaFlag As String = "0") As DataSet
        Dim dt_Print As DataTable = GetGen01DT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, Nothing, parVisaStage, parPrintAddVisaFlag)
        Dim dt_actPayAttPaidFrom As DataTable = DB.Act.DAT.SQL.actPayAttPaidFrom.SelectData(Nothing, Nothing, Nothing, parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, Nothing, "")
        ' The extra WHERE text refers to @acmNo, so that parameter must be added to the command
        ' before GetDbTable runs it.
        Dim cm_actTaxi As SqlCommand = DB.Act.DAT.SQL.actTaxi.SelectExtCmd(Nothing, " AND A.acmNo = @acmNo", Nothing, parAcmYear, Nothing, Nothing)
        cm_actTaxi.Parameters.AddWithValue("@acmNo", parAcmNo)
        Dim dt_actTaxi As DataTable = ToolsFun.MsDbFun.GetDbTable(cm_actTaxi)
        Dim ds_Result As New DataSet
        Dim dt_Result As New DataTable
        Dim dt_Money As New DataTable
        ' Copying the header row assigns each column by name, so every column of dt_Print must
        ' also exist here, or the DataRow indexer throws.
        With dt_Result
            .Columns.Add("計畫科目")
            .Columns.Add("用途別科目")
            .Columns.Add("類型")
            .Columns.Add("D1")
            .Columns.Add("D2")
            .Columns.Add("D3")
            .Columns.Add("D4")
            .Columns.Add("D5")
            .Columns.Add("D6")
            .Columns.Add("D7")
            .Columns.Add("D8")
            .Columns.Add("D9")
            .Columns.Add("D10")
            .Columns.Add("所屬年度")
            .Columns.Add("電子支付號碼")
            .Columns.Add("動支編號")
            .Columns.Add("用途摘要")
            .Columns.Add("付款說明")
            .Columns.Add("acpEtcPayment")
            .Columns.Add("GroupNo")
            .Columns.Add("AgentName")
        End With
        ' Creates 11 pairs, 付款方式0 to 付款方式10 and 說明0 to 說明10, which are addressed by acpOption; an
        ' acpOption outside 0 to 10 has no matching column and throws.
        For i = 0 To 10
            dt_Result.Columns.Add("付款方式" & i)
            dt_Result.Columns.Add("說明" & i)
        Next
        ' Splitting on both comma and space with RemoveEmptyEntries turns the list into 11 clean
        ' column names.
        For Each item In "申請日期, 費用類別, 付款方式, 單位, 職稱, 姓名, 日期, 地點起訖, 事由, 車資, 核銷金額".Split({",", " "}, StringSplitOptions.RemoveEmptyEntries)
            dt_Result.Columns.Add(item)
        Next
        For Each item In "核銷金額".Split({",", " "}, StringSplitOptions.RemoveEmptyEntries)
            dt_Money.Columns.Add(item)
        Next
        ' R1 is a template that is never added to the table; it holds the shared header and
        ' payment values that each detail row starts from.
        Dim R1 As DataRow = dt_Result.NewRow
        Dim R2 As DataRow = Nothing
        If dt_Print IsNot Nothing AndAlso dt_Print.Rows.Count > 0 Then
            For Each dc As DataColumn In dt_Print.Columns
                R1(dc.ColumnName) = dt_Print.Rows(0)(dc.ColumnName)
            Next
        End If
        If dt_actPayAttPaidFrom IsNot Nothing AndAlso dt_actPayAttPaidFrom.Rows.Count > 0 Then
            For Each DR As DataRow In dt_actPayAttPaidFrom.Rows
                ' Marks the chosen payment option with a check glyph. If two paid-from rows have
                ' the same acpOption, the later row's acpWho overwrites the earlier one.
                R1("付款方式" & DR("acpOption")) = "ˇ"
                R1("說明" & DR("acpOption")) = DR("acpWho")
            Next
        End If
        ' A Decimal starts at 0, so j is 0 when there are no taxi rows; otherwise it holds the
        ' totamount of the last row, not a sum.
        Dim j As Decimal
        If dt_actTaxi IsNot Nothing AndAlso dt_actTaxi.Rows.Count > 0 Then
            For Each DR As DataRow In dt_actTaxi.Rows
                R2 = dt_Result.NewRow
                R2.SetValue(R1)
                Dim tmpdatestr As ObjectExt.YMD = StringExt.GetYMD(DR("Applydate").ToString)
                R2("申請日期") = $"{tmpdatestr.YYY} 年 {tmpdatestr.DateInfo.MM} 月 {tmpdatestr.DD} 日"
                R2("費用類別") = "計程車費"
                R2("付款方式") = DR("PaywayName")
                R2("單位") = DR("empDepName")
                R2("職稱") = DR("sGrade")
                R2("姓名") = DR("empName")
                tmpdatestr = StringExt.GetYMD(DR("subapplydate").ToString)
                R2("日期") = tmpdatestr.GetYYYYMMDDByConfig
                R2("地點起訖") = $"{DR("destinationS").ToString} - {DR("destinationE").ToString}"
                R2("事由") = DR("sReason")
                ' "#,0" adds thousands separators and no decimals, so an amount of 12345 prints as
                ' "12,345".
                R2("車資") = StringExt.GetDecimal(DR("amount").ToString).ToString("#,0")
                j = StringExt.GetDecimal(DR("totamount").ToString)
                R2("核銷金額") = j.ToString("#,0")
                dt_Result.Rows.Add(R2)
            Next
        End If
        ' dt_Money keeps j unformatted in its single row, while 核銷金額 in dt_Result is the formatted
        ' text.
        Dim R3 As DataRow = dt_Money.NewRow
        R3("核銷金額") = j
        dt_Money.Rows.Add(R3)
        ' With more than 20 rows, the rows are split into three tables: rows 0 to 4, rows 5 to 19,
        ' and rows 20 onward. For example, 23 rows become 5, 15 and 3.
        If dt_Result.Rows.Count > 20 Then
            Dim dt_Result2 As DataTable = dt_Result.Copy
            Dim dt_Result3 As DataTable = dt_Result.Copy
            ' Rows added with Rows.Add are in the Added state, so Delete removes them at once;
            ' deleting from the end backward keeps the remaining indexes valid.
            For i As Integer = dt_Result.Rows.Count - 1 To 5 Step -1
                dt_Result.Rows(i).Delete()
            Next
            For i As Integer = dt_Result2.Rows.Count - 1 To 20 Step -1
                dt_Result2.Rows(i).Delete()
            Next

            ' Each Delete removes the current first row immediately, so five deletions of Rows(0)
            ' drop the first five rows. Together with the trim above, dt_Result2 keeps rows 5 to
            ' 19.
            For i = 0 To 4
                dt_Result2.Rows(0).Delete()
            Next
            ' Dropping the first 20 rows leaves dt_Result3 with rows 20 onward.
            For i As Integer = 0 To 19
                dt_Result3.Rows(0).Delete()
            Next
            ' AcceptChanges marks the remaining rows as Unchanged before the tables are handed
            ' out.
            dt_Result.AcceptChanges()
            dt_Result2.AcceptChanges()
            dt_Result3.AcceptChanges()
            ds_Result.Tables.Add(dt_Result)
            ds_Result.Tables.Add(dt_Result2)
            ds_Result.Tables.Add(dt_Result3)
        ElseIf dt_Result.Rows.Count > 5 Then
            Dim dt_Result2 As DataTable = dt_Result.Copy
            For i As Integer = dt_Result.Rows.Count - 1 To 5 Step -1
                dt_Result.Rows(i).Delete()
            Next
            For i = 0 To 4
                dt_Result2.Rows(0).Delete()
            Next
            dt_Result.AcceptChanges()
            dt_Result2.AcceptChanges()
            ds_Result.Tables.Add(dt_Result)
            ds_Result.Tables.Add(dt_Result2)
        Else
            ds_Result.Tables.Add(dt_Result)
        End If
        Return ds_Result
    End Function

    ''' <summary>
    ''' Builds the same header and payment template as GetGen09DT, but emits at most one detail row
    ''' from the actFee query and always returns a single table.
    ''' </summary>
    Public Shared Function GetGen10DT(parAcmYear As Integer, parAcmNo As Integer,
                                      parAcpPayYear As Integer, parAcpPayNo As Integer, parAcpPayNoPrv As Integer, Optional parAcmWordNum As String = Nothing,
                                      Optional parAcpPayNo1 As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parVisaStage As String = Nothing,
                                      Optional parPrintAddVisaFlag As String = "0", Optional parType As String = "2") As DataSet
        Dim dt_Print As DataTable = GetGen01DT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, Nothing, parVisaStage, parPrintAddVisaFlag)
        Dim dt_actPayAttPaidFrom As DataTable = DB.Act.DAT.SQL.actPayAttPaidFrom.SelectData(Nothing, Nothing, Nothing, parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, Nothing, "")
        Dim cm_actFee As SqlCommand = DB.Act.DAT.SQL.actFee.SelectExtCmd(Nothing, " AND A.acmNo = @acmNo", Nothing, parAcmYear, Nothing, "")
        cm_actFee.Parameters.AddWithValue("@acmNo", parAcmNo)
        ' Despite its name, dt_actTaxi holds the actFee rows here.
        Dim dt_actTaxi As DataTable = ToolsFun.MsDbFun.GetDbTable(cm_actFee)
        Dim ds_Result As New DataSet
        Dim dt_Result As New DataTable
        With dt_Result
            .Columns.Add("計畫科目")
            .Columns.Add("用途別科目")
            .Columns.Add("類型")
            .Columns.Add("D1")
            .Columns.Add("D2")
            .Columns.Add("D3")
            .Columns.Add("D4")
            .Columns.Add("D5")
            .Columns.Add("D6")
            .Columns.Add("D7")
            .Columns.Add("D8")
            .Columns.Add("D9")
            .Columns.Add("D10")
            .Columns.Add("所屬年度")
            .Columns.Add("電子支付號碼")
            .Columns.Add("動支編號")
            .Columns.Add("用途摘要")
            .Columns.Add("付款說明")
            .Columns.Add("acpEtcPayment")
            .Columns.Add("GroupNo")
            .Columns.Add("AgentName")
        End With
        For i = 0 To 10
            dt_Result.Columns.Add("付款方式" & i)
            dt_Result.Columns.Add("說明" & i)
        Next
        ' Unlike the taxi form, this form has birth date and ID columns, and it has no trip date,
        ' route or fare columns.
        For Each item In "申請日期, 費用類別, 付款方式, 單位, 職稱, 姓名, 事由, 出生日期, 身份證號, 核銷金額".Split({",", " "}, StringSplitOptions.RemoveEmptyEntries)
            dt_Result.Columns.Add(item)
        Next
        Dim R1 As DataRow = dt_Result.NewRow
        Dim R2 As DataRow = Nothing
        If dt_Print IsNot Nothing AndAlso dt_Print.Rows.Count > 0 Then
            For Each dc As DataColumn In dt_Print.Columns
                R1(dc.ColumnName) = dt_Print.Rows(0)(dc.ColumnName)
            Next
        End If
        If dt_actPayAttPaidFrom IsNot Nothing AndAlso dt_actPayAttPaidFrom.Rows.Count > 0 Then
            For Each DR As DataRow In dt_actPayAttPaidFrom.Rows
                R1("付款方式" & DR("acpOption")) = "ˇ"
                R1("說明" & DR("acpOption")) = DR("acpWho")
            Next
        End If
        Dim j As Decimal
        If dt_actTaxi IsNot Nothing AndAlso dt_actTaxi.Rows.Count > 0 Then
            ' Only the first fee row is read; any further rows from the query are ignored.
            Dim DR As DataRow = dt_actTaxi.Rows(0)
            R2 = dt_Result.NewRow
            R2.SetValue(R1)
            Dim tmpdatestr As ObjectExt.YMD = StringExt.GetYMD(DR("Applydate").ToString)
            R2("申請日期") = $"{tmpdatestr.YYY} 年 {tmpdatestr.DateInfo.MM} 月 {tmpdatestr.DD} 日"
            R2("費用類別") = "直接核銷"
            R2("付款方式") = DR("PaywayName")
            R2("單位") = DR("empDepName")
            R2("職稱") = DR("sGrade")
            R2("姓名") = DR("empName")
            tmpdatestr = StringExt.GetYMD(DR("empBirthday").ToString)
            ' The birthday passes through GetYMD and then GetTaiwainDate before it is printed.
            R2("出生日期") = tmpdatestr.GetTaiwainDate
            R2("身份證號") = DR("empID")
            R2("事由") = DR("sReason")
            R2("核銷金額") = StringExt.GetDecimal(DR("totamount").ToString).ToString("#,0")
            dt_Result.Rows.Add(R2)
        End If
        ds_Result.Tables.Add(dt_Result)
        Return ds_Result
    End Function
    ''' <summary>
    ''' Returns one row per request record, with approver names filled only on the first row.
    ''' </summary>
    Public Shared Function GetCase02DT(parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcmNo As Integer = -1, Optional parAcmNo1 As Integer = -1, Optional parAcpPayYear As Integer = 0, _
                                  Optional parAcpPayNo As Integer = 0, Optional parAcpPayNo1 As Integer = 0, Optional parAcpPayNoPrv As Integer = 0, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, _
                                  Optional parVisaStage As String = Nothing, Optional IS_RALRITOR As String = Nothing) As DataTable
        Dim dt_Result As New DataTable
        With dt_Result
            .Columns.Add("事由")
            .Columns.Add("金額")
            .Columns.Add("經費來源")
            .Columns.Add("填寫日期")
            .Columns.Add("表單編號")
            .Columns.Add("申請人")
            .Columns.Add("請修單位")
            .Columns.Add("分機號碼")
            .Columns.Add("核銷欄位1")
            .Columns.Add("核銷欄位2")
            .Columns.Add("核銷欄位3")
            .Columns.Add("核銷欄位4")
            .Columns.Add("核銷欄位5")
            .Columns.Add("核銷欄位6")
            .Columns.Add("承辦人")
            .Columns.Add("單位主管")
            .Columns.Add("秘書室")
            .Columns.Add("主計室")
            .Columns.Add("決行")
        End With

        ' GetCase02DataDT supplies the request rows and GetCase02OulDataDT supplies the outlay
        ' (budget item) rows for the same keys.
        Dim dt As DataTable = ReportProd_DALRIVIK.GetCase02DataDT(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcpPayYear, _
                                                             parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, parVisaStage, Nothing)
        Dim dt_out As DataTable = ReportProd_DALRIVIK.GetCase02OulDataDT(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcpPayYear, _
                                                             parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, parVisaStage, Nothing)

        Dim ws As New UI.FlowWebService.Web.FlowWebService
        Dim dt_view As DataTable = ws.GetHistoryListData(parAcmYear, parAcmNo, parAcmNo1)


        ' Joins code plus name for each outlay row with CRLF. Two rows give "code1name1", a line
        ' break, then "code2name2", and that text is reused in every request row.
        Dim strOutlys As String = "" ' 計畫科目
        For Each dr As DataRow In dt_out.Rows
            If Not String.IsNullOrEmpty(strOutlys) Then strOutlys &= vbCrLf
            strOutlys &= dr("acvOutlayCode").ToString() & dr("oulOutlayName").ToString()
        Next

        If dt.Rows.Count > 0 Then
            With dt
                For i = 0 To .Rows.Count - 1
                    Dim NewRow = dt_Result.NewRow()
                    NewRow("事由") = .Rows(i)("事由") & ""
                    ' Val reads the leading number of the text. "#,#" gives 15000 as "15,000", and
                    ' gives an empty string for 0.
                    NewRow("金額") = "約需新台幣 " & Format(Val(.Rows(i)("請示金額") & ""), "#,#") & " 元整，請准於換修 (新購) 。"
                    Dim sfillin As String = ""
                    Dim sfillin_ymd As String = ""
                    sfillin = .Rows(i)("填寫日期") & ""
                    If sfillin <> "" Then
                        ' Expects a year/month/day text with at least three parts, or indexing
                        ' ss(1) and ss(2) throws. Only the year goes through GetWorkCYear.
                        Dim ss = sfillin.Split("/"c)
                        sfillin_ymd = GetWorkCYear(ss(0)) & "年" & ss(1) & "月" & ss(2) & "日"
                    End If
                    ' IS_RALRITOR is converted from String to Boolean; a true value labels the
                    ' source as 基金 and anything false as 公務, each followed by the year.
                    If IS_RALRITOR Then
                        NewRow("經費來源") = "基金-" & parAcmYear.ToString
                    Else
                        NewRow("經費來源") = "公務-" & parAcmYear.ToString
                    End If

                    NewRow("填寫日期") = sfillin_ymd
                    NewRow("表單編號") = .Rows(i)("表單編號") & ""
                    NewRow("申請人") = .Rows(i)("申請人") & ""
                    NewRow("請修單位") = .Rows(i)("請修單位") & ""
                    NewRow("分機號碼") = .Rows(i)("分機號碼") & ""

                    ' Only visa stages "P" and "PM" fill the 核銷 fields; for any other stage those
                    ' columns stay empty.
                    Select Case parVisaStage
                        Case "P", "PM"

                            NewRow("核銷欄位1") = "三、"
                            '處理核銷日
                            Dim smark As String = ""
                            Dim smark_ymd As String = ""
                            smark = .Rows(i)("核銷日") & ""
                            If smark <> "" Then
                                Dim ss = smark.Split("/"c)
                                smark_ymd = GetWorkCYear(ss(0)) & "年" & ss(1) & "月" & ss(2) & "日"
                            End If

                            NewRow("核銷欄位2") = "核銷日 : " & smark_ymd
                            NewRow("核銷欄位3") = "核銷金額 : " & Format(Val(.Rows(i)("核銷金額") & ""), "#,#")
                            NewRow("核銷欄位4") = "發票號碼 : "
                            NewRow("核銷欄位5") = "廠商名稱 : " & .Rows(i)("廠商名稱") & ""
                            NewRow("核銷欄位6") = "預算科目 : " & strOutlys
                    End Select
                    dt_Result.Rows.Add(NewRow)
                Next
            End With
        End If

        ' Approver names go only on the first result row, taken from the first history row, and
        ' only when both tables have rows.
        If dt_Result.Rows.Count > 0 Then
            '流程
            If dt_view.Rows.Count > 0 Then
                ' The history's 申請人 value is shown under 承辦人 on the form.
                dt_Result.Rows(0)("承辦人") = dt_view.Rows(0)("申請人") & ""
                dt_Result.Rows(0)("單位主管") = dt_view.Rows(0)("單位主管") & ""
                dt_Result.Rows(0)("秘書室") = dt_view.Rows(0)("秘書室") & ""
                dt_Result.Rows(0)("主計室") = dt_view.Rows(0)("主計室") & ""
                dt_Result.Rows(0)("決行") = dt_view.Rows(0)("決行") & ""
            End If
        End If

        Return dt_Result
    End Function
End Class
