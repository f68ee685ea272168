' Builds the row sets behind several voucher and budget-book report forms. Each public method gets
' raw rows from ReportGen, or for GetGen03DT composes SQL text from ReportGen.GetGen03Sql and runs
' it through MsDb.GetDbTable. It then copies those rows into a new DataTable whose columns are
' named for the form's fields. The two budget-book methods share one pattern: rows are numbered
' into groups of five, each group's subtotal is written back after its last row, the grand total
' in Chinese numerals goes onto every row, and plan names come from GetPlanName. GetGen06DT and
' GetGen07DT instead map each source row to one output row, formatting dates and amounts along the
' way.
Imports System.Data
Imports System.Data.SqlClient
Imports Conn = ToolsFun.GlobalVars
Imports MsDb = ToolsFun.MsDbFun

Imports DB.Base.BIZ
Imports DB.AttItems.DAT

Partial Public Class ReportClass

    ''' <summary>
    ''' 總預算書用(主)_New 新增傳入參數 科目代號、用途代號 可以排序
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcmKidNum"></param>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmPassFlag"></param>
    ''' <param name="parWorkUnitNo"></param>
    ''' <param name="parBgtUnitNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parVisaStageFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGen03DTV1( _
                                       ByVal parAcmYear As Integer _
                                       , Optional ByVal parAcmNoPrv As Integer = 0 _
                                       , Optional ByVal parAcmNo1 As Integer = -1 _
                                       , Optional ByVal parAcpPayYear As Integer = 0 _
                                       , Optional ByVal parAcpPayNo As Integer = 0 _
                                       , Optional ByVal parAcmKidNum As String = Nothing _
                                       , Optional ByVal parAcmWordNum As String = Nothing _
                                       , Optional ByVal parAcmPassFlag As Integer = -1 _
                                       , Optional ByVal parWorkUnitNo As String = Nothing _
                                       , Optional ByVal parBgtUnitNo As String = Nothing _
                                       , Optional ByVal parSelectTxt As String = Nothing _
                                       , Optional ByVal parWhereTxt As String = Nothing _
                                       , Optional ByVal parOrderTxt As String = Nothing _
                                       , Optional ByVal parVisaStageFlag As String = "2" _
                                       ) As DataTable       '修改後新增欄位科目、用途、計畫主資料數

        '原始查詢資料
        Dim dt01 As DataTable
        ' This expression goes to ReportGen.GetGen03DT as its last argument. It prefers the V1
        ' plan and outlay codes and falls back to V's codes when V1's are null.
        Dim BlankPlanCode As String = " IsNull(V1.acvPlanCode, V.acvPlanCode) , IsNull(V1.acvOutlayCode, V.acvOutlayCode) "
        dt01 = ReportGen.GetGen03DT(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcmKidNum,
                                    parAcmPassFlag, parBgtUnitNo, parWorkUnitNo, parSelectTxt, parWhereTxt, BlankPlanCode)

        '臨時資料表
        Dim dtTmp As New DataTable
        ' Columns.Add with only a name creates String columns, so every value assigned below,
        ' including numbers, is stored as text.
        With dtTmp
            .Columns.Add("GroupNo")             '群組序號(流水號，五筆一組寫入一次)
            .Columns.Add("DataNo")              '資料序號(流水號，一組中的第幾筆)
            .Columns.Add("acmYear")             '原始年度
            .Columns.Add("acmMonth")
            .Columns.Add("acmWordNum")
            .Columns.Add("PlanName")
            .Columns.Add("OulName")
            .Columns.Add("acvMemo")
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvMoney")
            .Columns.Add("SubTotal")
            .Columns.Add("CTotalMoney")
            .Columns.Add("ETotalMoney")
            .Columns.Add("SubjectName")
            .Columns.Add("acpPayMonth")
            .Columns.Add("acpPayDay")
            .Columns.Add("acpPayDate")
        End With

        ' TotalMoney accumulates over all rows. SubTotal covers only the current group of five and
        ' is reset after each full group.
        Dim TotalMoney As Double = 0
        Dim SubTotal As Double = 0
        Dim GroupNo As Integer = 1
        Dim DataNo As Integer = 0
        Dim Row As DataRow

        Dim plist As DataTable

        '計畫
        Dim Plist_str As String

        For i = 0 To dt01.Rows.Count - 1
            DataNo += 1
            ' Appending an empty string turns DBNull into "", which Val reads as 0 instead of
            ' throwing; non-numeric text also gives 0 or only its leading number.
            SubTotal += Val(dt01.Rows(i).Item("acvMoney") & "")
            TotalMoney += Val(dt01.Rows(i).Item("acvMoney") & "")
            Row = dtTmp.NewRow

            Row.Item("GroupNo") = GroupNo
            Row.Item("DataNo") = DataNo
            Row.Item("acmYear") = dt01.Rows(i).Item("acmYear")
            Row.Item("acmMonth") = dt01.Rows(i).Item("acmMonth")
            Row.Item("acmWordNum") = dt01.Rows(i).Item("acmWordNum")

            '代入計畫名稱
            plist = GetPlanName(dt01.Rows(i).Item("acvOutlayYear"), dt01.Rows(i).Item("acvPlanCode"))
            ' GetPlanName returns every stored plan code that is a prefix of this row's code,
            ' shortest first, so the names stack one per line from the top-level plan down. The
            ' row's acvOutlayYear serves as the code version.
            Plist_str = ""
            For j = 0 To plist.Rows.Count - 1
                ' The line feed goes only between names, so a single match has no trailing
                ' separator and no match leaves PlanName empty.
                If Plist_str <> "" Then Plist_str = Plist_str & vbLf
                Plist_str = Plist_str & plist.Rows(j).Item("plnPlanName") & ""
            Next

            Row.Item("PlanName") = Plist_str

            Row.Item("OulName") = dt01.Rows(i).Item("OulName")
            Row.Item("acvMemo") = dt01.Rows(i).Item("acvMemo")
            Row.Item("acvPlanCode") = dt01.Rows(i).Item("acvPlanCode")
            Row.Item("acvOutlayCode") = dt01.Rows(i).Item("acvOutlayCode")

            ' Stored as the plain Val number, without the thousands formatting that GetGen03DT
            ' applies.
            Row.Item("acvMoney") = Val(dt01.Rows(i).Item("acvMoney") & "")

            Row.Item("acpPayMonth") = dt01.Rows(i).Item("acpPayMonth")
            Row.Item("acpPayDay") = dt01.Rows(i).Item("acpPayDay")
            ' The pay date is built from acmYear plus the pay month and day as the query returns
            ' them, so any padding comes from the source values.
            Row.Item("acpPayDate") = dt01.Rows(i).Item("acmYear") & "年" & dt01.Rows(i).Item("acpPayMonth") & "月" & dt01.Rows(i).Item("acpPayDay") & "日"

            ' The row is added before the subtotal check so that the back-fill loops, which index
            ' from the end of dtTmp, include it. With 7 source rows, rows 1–5 get GroupNo 1, and
            ' when DataNo reaches 5 all five receive their sum. Rows 6–7 get GroupNo 2, and on the
            ' last row the ElseIf branch writes their sum to just those two. If the last row
            ' completes a group of five, the first branch covers it.
            dtTmp.Rows.Add(Row)

            '每每5筆，群組設定為一筆
            If DataNo = 5 Then
                '回填小計欄位
                For sI = dtTmp.Rows.Count - 1 To dtTmp.Rows.Count - DataNo Step -1
                    ' Walks back over the last DataNo rows, always five here, and gives each the
                    ' same subtotal; "#,0" rounds and groups thousands, so 12345.6 shows as
                    ' 12,346.
                    dtTmp.Rows(sI).Item("SubTotal") = Format(SubTotal, "#,0")
                Next

                '重設小計
                DataNo = 0
                ' After this reset the next row starts at DataNo 1 under the incremented GroupNo.
                SubTotal = 0
                GroupNo += 1

            ElseIf i = dt01.Rows.Count - 1 Then
                '回填小計欄位
                For sI = dtTmp.Rows.Count - 1 To dtTmp.Rows.Count - DataNo Step -1
                    ' Only a partial final group reaches this branch, so the loop covers its 1 to
                    ' 4 rows.
                    dtTmp.Rows(sI).Item("SubTotal") = Format(SubTotal, "#,0")
                Next

            End If
        Next

        '最後回寫總金額
        For i = 0 To dtTmp.Rows.Count - 1
            ' Every row repeats the same grand total, converted by ReportFun.WNumToChtNum with 正
            ' appended. With no source rows the loops do nothing and an empty table is returned.
            dtTmp.Rows(i).Item("CTotalMoney") = ReportFun.WNumToChtNum(Val(TotalMoney & "")) + "正"
        Next

        Return dtTmp

    End Function

    '抓出計畫名稱
    Private Shared Function GetPlanName(ByVal parCodCodeVer As Integer, ByVal parPlnPlanCode As String) As DataTable
        ' The match runs opposite to a usual prefix search: the given code is the LIKE subject and
        ' each stored plnPlanCode plus % is the pattern. So a code such as 0102 matches stored
        ' codes 01 and 0102, ordered shortest first. Quotes in the code are doubled to keep it
        ' inside the literal, and the version is an Integer, so it needs no quoting.
        Dim StrSql As String = _
                    " Select plnPlanCode, plnPlanName" _
                  & " From codPlanCode" _
                  & " Where codCodeVer=" & parCodCodeVer & " And '" & Replace(parPlnPlanCode, "'", "''") & "' Like plnPlanCode + '%' " _
                  & " Order By plnPlanCode "

        ' An empty result is allowed; callers then build an empty PlanName.
        Return MsDb.GetDbTable(StrSql)
    End Function
    ''' <summary>
    ''' 總預算書用
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcmKidNum"></param>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmPassFlag"></param>
    ''' <param name="parWorkUnitNo"></param>
    ''' <param name="parBgtUnitNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parVisaStageFlag"></param>
    ''' <param name="parPrintFlag">出納印製傳 True，當傳此值時，會取申請資料的所有未付款資料</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGen03DT( _
                                       ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmNoPrv As Integer = 0 _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional ByVal parVisaStageFlag As String = "2" _
                                     , Optional ByVal parPrintFlag As Boolean = False _
                                     ) As DataTable

        '原始查詢資料
        Dim dt01 As DataTable
        Dim BlankStr As String = ""
        ' Select list for the first arm. Year and month prefer V1 over V, and the budget month
        ' falls back to the M1 or M month. Its nine columns, in this order, must line up with the
        ' print-flag arm below.
        Dim SelFld As String = " Select IsNull(V1.acmYear, V.acmYear) As acmYear, IsNull(IsNull(V1.acvBgtMonth, M1.acmMonth), IsNull(V.acvBgtMonth, M.acmMonth)) As acmMonth, P.acpMarkDate " & vbNewLine & _
        "      , PV.acvOutlayYear , O.oulOutlayCode, PV.acvPlanCode, PV.acvMemo, O.oulOutlayName As OulName, PV.acvMoney           "
        Dim SqlStr As String

        ' GetGen03SqlSql returns SQL text rather than data, so it can be nested as a derived table
        ' in the grouping query. This arm is narrowed by the pay year and pay number.
        SqlStr = ReportGen.GetGen03Sql(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, 0, parAcmWordNum,
                                       parAcmKidNum, parAcmPassFlag, parBgtUnitNo, parWorkUnitNo,
                                       0, 0, SelFld, Nothing, Nothing)

        ' Only the print flag adds a second arm, and it is attached before the grouping, so its
        ' amounts merge into the same summed rows.
        If parPrintFlag Then
            ' Same nine columns in the same order, as UNION ALL requires. Month, mark date and
            ' memo are Null, so these rows add money without supplying text to the grouped fields.
            SelFld = " Select IsNull(V1.acmYear, V.acmYear) As acmYear, Null As acmMonth, Null As acpMarkDate " & vbNewLine & _
 "      , PV.acvOutlayYear , O.oulOutlayCode, PV.acvPlanCode, Null As acvMemo, O.oulOutlayName As OulName, PV.acvMoney           "

            ' This arm passes zero pay year and pay number and no word number, and adds
            ' parWhereTxt, which changes which rows it selects. UNION ALL keeps duplicate rows, so
            ' all their amounts reach the Sum.
            SqlStr &= vbNewLine & " Union All " & vbNewLine & ReportGen.GetGen03Sql(parAcmYear, parAcmNoPrv, parAcmNo1, 0, 0, 0, Nothing,
                                                                                    parAcmKidNum, parAcmPassFlag, parBgtUnitNo, parWorkUnitNo,
                                                                                    0, 0, SelFld, parWhereTxt,
                                                                                    BlankStr)
        End If

        ' Wraps the query, unioned or not, as derived table DS and collapses it to one row per
        ' outlay year, plan code and outlay code, summing money. Max ignores nulls, so a first-arm
        ' row with month 5 and a print-arm row with Null give month 5. The Order By fixes the
        ' sequence that the groups of five follow.
        Dim StrSql As String = " Select  " & vbNewLine _
                    & "       Max(acmYear) As acmYear, Max(acmMonth) As acmMonth, Max(acpMarkDate) As acpMarkDate " & vbNewLine _
                    & "      , acvOutlayYear , oulOutlayCode, acvPlanCode, Max(acvMemo) As acvMemo, Max(OulName) As OulName " & vbNewLine _
                    & "       , Sum(acvMoney) As acvMoney " & vbNewLine _
                    & " From ( " & vbNewLine & SqlStr & vbNewLine & " ) DS " & vbNewLine _
                    & "       Group By acvOutlayYear, acvPlanCode, oulOutlayCode " & vbNewLine _
                    & "       Order By acvOutlayYear, acvPlanCode, oulOutlayCode "

        dt01 = MsDb.GetDbTable(StrSql)

        '臨時資料表
        Dim dtTmp As New DataTable
        With dtTmp
            .Columns.Add("GroupNo")             '群組序號(流水號，五筆一組寫入一次)
            .Columns.Add("DataNo")              '資料序號(流水號，一組中的第幾筆)
            .Columns.Add("acmYear")             '原始年度
            .Columns.Add("acmMonth")
            .Columns.Add("acmWordNum")
            .Columns.Add("PlanName")
            .Columns.Add("OulName")
            .Columns.Add("acvMemo")
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvMoney")
            .Columns.Add("SubTotal")
            .Columns.Add("CTotalMoney")
            .Columns.Add("ETotalMoney")
            .Columns.Add("SubjectName")
            .Columns.Add("acpPayMonth")
            .Columns.Add("acpPayDay")
            .Columns.Add("acpPayDate")
            ' Holds a caption built per row from the grouped year and month, giving this method
            ' one more column than GetGen03DTV1.
            .Columns.Add("DataYearMonth")
        End With

        Dim TotalMoney As Double = 0
        Dim SubTotal As Double = 0
        Dim GroupNo As Integer = 1
        Dim DataNo As Integer = 0
        Dim Row As DataRow

        Dim plist As DataTable
        Dim Plist_str As String
        For i = 0 To dt01.Rows.Count - 1
            DataNo += 1
            SubTotal += Val(dt01.Rows(i).Item("acvMoney") & "")
            TotalMoney += Val(dt01.Rows(i).Item("acvMoney") & "")
            Row = dtTmp.NewRow

            Row.Item("GroupNo") = GroupNo
            Row.Item("DataNo") = DataNo
            Row.Item("DataYearMonth") = "所屬年度月份：" & dt01.Rows(i).Item("acmYear") & "年度" & dt01.Rows(i).Item("acmMonth") & "月份"
            Row.Item("acmYear") = dt01.Rows(i).Item("acmYear")
            Row.Item("acmMonth") = dt01.Rows(i).Item("acmMonth")

            '代入計畫名稱
            plist = GetPlanName(dt01.Rows(i).Item("acvOutlayYear"), dt01.Rows(i).Item("acvPlanCode"))
            Plist_str = ""
            For j = 0 To plist.Rows.Count - 1
                If Plist_str <> "" Then Plist_str = Plist_str & vbLf
                Plist_str = Plist_str & plist.Rows(j).Item("plnPlanName")
            Next

            Row.Item("PlanName") = Plist_str

            Row.Item("OulName") = dt01.Rows(i).Item("OulName")
            Row.Item("acvMemo") = dt01.Rows(i).Item("acvMemo")
            Row.Item("acvPlanCode") = dt01.Rows(i).Item("acvPlanCode")
            ' The grouped query exposes the outlay code as oulOutlayCode, so it is read under that
            ' name and stored under acvOutlayCode.
            Row.Item("acvOutlayCode") = dt01.Rows(i).Item("oulOutlayCode")

            ' Stored as display text with separators and up to two decimals, e.g. 1234.5 becomes
            ' 1,234.5 and 1200 becomes 1,200. Subtotals and the total are still summed from the
            ' unformatted Val values.
            Row.Item("acvMoney") = Format(Val(dt01.Rows(i).Item("acvMoney") & ""), "#,0.##")

            ' Skipped when the grouped mark date is null, such as a group made only of print-flag
            ' rows, which leaves acpPayDate empty.
            If dt01.Rows(i).Item("acpMarkDate") & "" <> "" Then
                ' Formatting to zero-padded yyyy/MM/dd before splitting gives exactly three parts
                ' for a date value. The UBound check skips the date if the split yields any other
                ' count.
                Dim sArr() As String = Format(dt01.Rows(i).Item("acpMarkDate"), "yyyy/MM/dd").Split("/"c)

                If UBound(sArr) = 2 Then
                    ' Subtracting 1911 converts the Gregorian year to the Minguo-era year, e.g.
                    ' 2023/05/07 becomes 112年05月07日.
                    Row.Item("acpPayDate") = CDbl(sArr(0)) - 1911 & "年" & sArr(1) & "月" & sArr(2) & "日"
                End If

            End If

            dtTmp.Rows.Add(Row)

            '每每5筆，群組設定為一筆
            If DataNo = 5 Then
                '回填小計欄位
                For sI = dtTmp.Rows.Count - 1 To dtTmp.Rows.Count - DataNo Step -1
                    dtTmp.Rows(sI).Item("SubTotal") = Format(SubTotal, "#,0")
                Next

                '重設小計
                DataNo = 0
                SubTotal = 0
                GroupNo += 1

            ElseIf i = dt01.Rows.Count - 1 Then
                '回填小計欄位
                For sI = dtTmp.Rows.Count - 1 To dtTmp.Rows.Count - DataNo Step -1
                    dtTmp.Rows(sI).Item("SubTotal") = Format(SubTotal, "#,0")
                Next

            End If
        Next

        '最後回寫總金額
        For i = 0 To dtTmp.Rows.Count - 1
            ' Same grand total on every row as in GetGen03DTV1, but without the 正 suffix.
            dtTmp.Rows(i).Item("CTotalMoney") = ReportFun.WNumToChtNum(Val(TotalMoney & ""))
        Next

        Return dtTmp

    End Function


    ''' <summary>
    ''' 本會填製但未結案傳票黏貼處
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcmKidNum"></param>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmPassFlag"></param>
    ''' <param name="parWorkUnitNo"></param>
    ''' <param name="parBgtUnitNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parVisaStageFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGen06DT( _
                                       ByVal parAcmYear As Integer _
                                     , ByVal parAcmNoPrv As Integer _
                                     , ByVal parAcpPayYear As Integer _
                                     , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional ByVal parVisaStageFlag As String = "2" _
                                     ) As DataTable

        '原始查詢資料
        Dim dt01 As DataTable

        Dim BlankPlanCode As String = " IsNull(V1.acvPlanCode, V.acvPlanCode) , IsNull(V1.acvOutlayCode, V.acvOutlayCode) "
        ' The rows ReportGen.GetGen06DT returns already carry PlanName and OulName, so no
        ' GetPlanName lookup is done here. The visa stage argument is passed as the literal "2".
        dt01 = ReportGen.GetGen06DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1,
                                    parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo,
                                    parSelectTxt, parWhereTxt, BlankPlanCode, "2")

        '臨時資料表
        Dim dtTmp As New DataTable
        With dtTmp
            .Columns.Add("GroupNo")             '群組序號(流水號，五筆一組寫入一次)
            .Columns.Add("DataNo")              '資料序號(流水號，一組中的第幾筆)
            .Columns.Add("acmWordNum")
            .Columns.Add("acpMarkDate")
            .Columns.Add("acpMemo")
            .Columns.Add("acvMemo")
            .Columns.Add("PlanName")
            .Columns.Add("OulName")
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvMoney")
            .Columns.Add("CMoney")
            .Columns.Add("offSetDate")
        End With

        Dim TotalMoney As Double = 0
        Dim SubTotal As Double = 0
        Dim GroupNo As Integer = 1
        Dim DataNo As Integer = 0
        Dim Row As DataRow

        For sIdx As Integer = 0 To dt01.Rows.Count - 1
            Row = dtTmp.NewRow
            ' There is no five-row grouping here: each source row is its own group with DataNo 1,
            ' so the third row gets GroupNo 3.
            Row.Item("GroupNo") = sIdx + 1
            Row.Item("DataNo") = 1
            Row.Item("acmWordNum") = dt01.Rows(sIdx).Item("acmWordNum")
            ' The WDateToCDate result is split on slashes and its three parts are joined with
            ' 年/月/日. This relies on the result having three slash-separated parts, while an empty
            ' result leaves the date blank.
            Dim tDate As String = BaseBiz.WDateToCDate(dt01.Rows(sIdx).Item("acpMarkDate"))
            If tDate <> "" Then
                Row.Item("acpMarkDate") = tDate.Split("/"c)(0) & "年" & tDate.Split("/"c)(1) & "月" & tDate.Split("/"c)(2) & "日"
            Else
                Row.Item("acpMarkDate") = ""
            End If
            Row.Item("acpMemo") = dt01.Rows(sIdx).Item("acpMemo")
            Row.Item("acvMemo") = dt01.Rows(sIdx).Item("acvMemo")
            Row.Item("PlanName") = dt01.Rows(sIdx).Item("PlanName")
            Row.Item("OulName") = dt01.Rows(sIdx).Item("OulName")
            Row.Item("acvPlanCode") = dt01.Rows(sIdx).Item("acvPlanCode")
            Row.Item("acvOutlayCode") = dt01.Rows(sIdx).Item("acvOutlayCode")
            Row.Item("acvMoney") = dt01.Rows(sIdx).Item("acvMoney")

            ' Each row's own amount is spelled in Chinese numerals and wrapped as 新台幣…整; a null
            ' amount reads as 0 through Val.
            Row!CMoney = "新台幣" & ReportFun.WNumToChtNum(Val(dt01.Rows(sIdx).Item("acvMoney") & "")) & "整"

            ' Always written blank, so the form shows an empty offset date.
            Row!offSetDate = ""

            dtTmp.Rows.Add(Row)
        Next

        Return dtTmp

    End Function

    Public Shared Function GetGen07DT(ByVal parAcmYear As Integer _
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
                                 , Optional ByVal parBaseAcmKidNum As String = Nothing _
                                 ) As DataTable '加上原始申請檔號KEY主要是為了自動代入金額資料

        ' All filters are passed straight through to ReportGen.GetGen07DT. This method only
        ' reshapes the result and does no grouping or totals.
        Dim dt01 As DataTable = ReportGen.GetGen07DT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo _
                                                     , parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt _
                                                     , parOrderTxt, parVisaStageFlag, parBaseAcmKidNum)
        ' As in the other methods, these name-only columns are String columns.
        Dim Dt02 As New DataTable
        Dt02.Columns.Add("GroupNo")
        Dt02.Columns.Add("DataNo")
        Dt02.Columns.Add("SubjectTitle")
        Dt02.Columns.Add("acmMemo")
        Dt02.Columns.Add("acmWordNum")
        Dt02.Columns.Add("AcmMarkCDate")
        Dt02.Columns.Add("acvMemo")
        Dt02.Columns.Add("acdProdUnit")
        Dt02.Columns.Add("acdProdQry")
        Dt02.Columns.Add("acdProdPrice")
        Dt02.Columns.Add("acdMoney")
        Dt02.Columns.Add("acdMemo")
        Dt02.Columns.Add("acdProdRule")
        Dt02.Columns.Add("acmProdFactory")
        Dt02.Columns.Add("acdProdName")
        Dt02.Columns.Add("acvPlanCode")
        Dt02.Columns.Add("acvOutlayCode")

        Dim drGen07 As DataRow
        For i As Integer = 0 To dt01.Rows.Count - 1

            drGen07 = Dt02.NewRow
            ' Joins outlay name and plan name with a box-drawing dash, e.g. an outlay A and plan B
            ' give A─B.
            drGen07!SubjectTitle = dt01.Rows(i)!oulOutlayName & "─" & dt01.Rows(i)!plnPlanName
            drGen07!acmMemo = dt01.Rows(i)!acmMemo
            drGen07!acmWordNum = dt01.Rows(i)!acmWordNum
            ' The converted date is written only for a non-empty source date; otherwise the column
            ' stays DBNull.
            If dt01.Rows(i)!acmMarkDate & "" <> "" Then
                ' The column was added as AcmMarkCDate. DataRow lookup by name ignores case when
                ' no other column differs only by case, so acmMarkCDate reaches it.
                drGen07!acmMarkCDate = BaseBiz.WDateToCDate(dt01.Rows(i)!acmMarkDate & "")
            End If
            drGen07!acvMemo = dt01.Rows(i)!acvMemo

            drGen07!acdProdUnit = dt01.Rows(i)!acdProdUnit
            drGen07!acdProdQry = dt01.Rows(i)!acdProdQry
            drGen07!acdProdPrice = dt01.Rows(i)!acdProdPrice
            drGen07!acdMoney = dt01.Rows(i)!acdMoney

            drGen07!acdProdRule = dt01.Rows(i)!acdProdRule
            drGen07!acmProdFactory = dt01.Rows(i)!acmProdFactory
            drGen07!acdProdName = dt01.Rows(i)!acdProdName
            drGen07!acdMemo = dt01.Rows(i)!acdMemo

            drGen07!acvPlanCode = dt01.Rows(i)!acvPlanCode
            drGen07!acvOutlayCode = dt01.Rows(i)!acvOutlayCode

            ' One output row per source row, in the order ReportGen.GetGen07DT returned them.
            Dt02.Rows.Add(drGen07)
        Next

        Return Dt02
    End Function

End Class
