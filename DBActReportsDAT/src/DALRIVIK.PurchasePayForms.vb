' Builds the one-row DataTables behind two purchase reports: a purchase request and a payment
' request. Each report method gets item rows and header rows from ReportProd_DALRIVIK. It folds
' the item rows into multi-line text for plans, outlay categories, specifications and usage notes,
' and sums quantity and amount. It then copies the header fields from the first row. The payment
' form turns each outlay code into its chain of ancestor names by querying codOutlayCode through
' GetOulDataDT and joining those names with GetAllLevelOulName. With no source rows, the caller
' gets the columns and no data row.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

Partial Public Class DALRIVIK

#Region "DALRIVIK 報表 Comp Sections (Part3)"
    ''' <summary>
    ''' Purchase request form: returns a table with at most one row, which summarizes every item row
    ''' of the request chosen by year, number and the optional filters; parPage1Qty, parPage2Qty and
    ''' parRptStype are not read in this body.
    ''' </summary>
    Public Shared Function GetPord01DTV1(ByVal parAcmYear As Integer, _
                                         ByVal parAcmNo As Integer, _
                                         Optional ByVal parAcmKidNum As String = Nothing, _
                                         Optional ByVal parAcmWordNum As String = Nothing, _
                                         Optional ByVal parAcmPassFlag As Integer = -1, _
                                         Optional ByVal parMarkUnitNo As String = Nothing, _
                                         Optional ByVal parWorkUnitNo As String = Nothing, _
                                         Optional ByVal parBgtUnitNo As String = Nothing, _
                                         Optional ByVal parAcmNo1 As Integer = -1, _
                                         Optional ByVal parPage1Qty As Integer = 6, _
                                         Optional ByVal parPage2Qty As Integer = 42, _
                                         Optional ByVal parRptStype As String = "0", _
                                         Optional ByVal parSelectTxt As String = Nothing, _
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, _
                                         Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        '採購申請單 (Pord01)
        Dim retDT As New DataTable

        ' Columns added by name only are String columns, so the numeric totals assigned later are
        ' stored as their text form.
        With retDT
            .Columns.Add("請辦單位")
            .Columns.Add("請辦日期")
            .Columns.Add("需要日期")
            .Columns.Add("業務計畫")
            .Columns.Add("用途別")
            .Columns.Add("名稱")
            .Columns.Add("規格")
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
        End With

        Dim ProdDT As DataTable
        ' Each returned row is one item line; the header fields (unit, dates, quotes, agent) are
        ' read from the first row only, on the expectation that they repeat on every row.
        ProdDT = ReportProd_DALRIVIK.GetProdDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, _
                                              parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, _
                                              parSelectTxt, parWhereTxt, parOrderTxt, "2", Nothing, parCn, parAcmNo)
        ' With no item rows nothing is added, and the caller gets an empty table that still has
        ' the full column set.
        If ProdDT.Rows.Count > 0 Then
            Dim strPlanName As String
            Dim strOulName As String
            Dim strOulCode As String

            Dim strProdSpec As String

            Dim strProdDesc As String

            Dim intQty As Integer = 0
            Dim dblPrice As Double = 0

            Dim strMemo2 As String

            Dim i As Integer
            Dim strData(ProdDT.Rows.Count - 1) As String
            With ProdDT
                For i = 0 To .Rows.Count - 1
                    ' A plan name is added only when acvPlanCode differs from the previous row's,
                    ' so codes must arrive grouped to avoid repeats; an uninitialized String
                    ' compares equal to "", so leading rows with an empty code add nothing.
                    If strMemo2 <> .Rows(i)("acvPlanCode") & "" Then
                        If strPlanName <> "" Then
                            strPlanName += vbLf
                        End If
                        strPlanName += ReportProd_DALRIVIK.GetPordRptPlanName(.Rows(i)("acvOutlayYear"), _
                                                    .Rows(i)("acvPlanCode"), _
                                                    Nothing, "-")

                        strMemo2 = .Rows(i)("acvPlanCode") & ""
                    End If

                    ' Each new outlay code adds "code name" plus a trailing line feed; for example
                    ' codes A, A, B yield two lines, each ending in vbLf.
                    If strOulCode <> .Rows(i)("acvOutlayCode") & "" Then
                        strOulName &= .Rows(i)("acvOutlayCode") & "" & " " & .Rows(i)("oulOutlayName") & "" & vbLf
                        strOulCode = .Rows(i)("acvOutlayCode") & ""
                    End If

                    ' The "#,#" format groups thousands but prints nothing for a zero value,
                    ' whereas the quote lines below use "#,0" and keep the 0.
                    strProdSpec = strProdSpec & .Rows(i)("acdProdName") & "　規格：" & .Rows(i)("acdProdRule") & "　數量：" _
                                            & .Rows(i)("acdProdQry") & "" & " " & .Rows(i)("acdProdUnit") & "" _
                                            & "　單價：" & Format(Val(.Rows(i)("acdProdPrice") & ""), "#,#") _
                                            & "　小計：" & Format(Val(.Rows(i)("acdMoney") & ""), "#,#") & vbCrLf

                    ' Val returns a Double, and adding it to an Integer rounds the sum, so
                    ' fractional quantities are not kept; for example quantities "2" and "3" give
                    ' 5.
                    intQty = intQty + Val(.Rows(i)("acdProdQry") & "")
                    dblPrice = dblPrice + Val(.Rows(i)("acdMoney") & "")

                    ' strData has one slot per item row, and a memo is stored in the slot of its
                    ' own row index only if no slot yet holds the same text.
                    Dim strMemoR As String = .Rows(i)("acdMemo") & ""
                    Dim blnSave As Boolean = False

                    ' Empty slots compare as "", so an empty memo matches them and is never
                    ' stored; a repeated memo hits its earlier copy and exits with blnSave False.
                    For j As Integer = 0 To strData.Length - 1
                        If strMemoR <> strData(j) & "" Then
                            blnSave = True
                        Else
                            blnSave = False
                            Exit For
                        End If
                    Next
                    If blnSave = True Then
                        strData(i) = strMemoR
                    End If

                Next

                ' Every slot is written, including empty ones, so memos "A","A","B" give strData
                ' {"A",Nothing,"B"} and the text "A", blank line, "B", each line ending in vbCrLf.
                For i = 0 To strData.Length - 1
                    strProdDesc = strProdDesc & strData(i) & vbCrLf
                Next

                Dim r As DataRow
                r = retDT.NewRow
                r("請辦單位") = .Rows(0)("WorkDepName") & ""
                r("請辦日期") = .Rows(0)("acmMarkDate") & ""
                r("需要日期") = .Rows(0)("acmRequireDate") & ""
                r("業務計畫") = strPlanName
                r("用途別") = strOulName
                r("名稱") = .Rows(0)("acmSubMemo") & ""
                r("規格") = strProdSpec
                r("用途說明") = strProdDesc
                r("採購方式") = .Rows(0)("acmProdMethod") & ""
                r("估價情形1") = .Rows(0)("acmProdFactory1") & "　$" & Format(Val(.Rows(0)("acmProdMoney1") & ""), "#,0")
                ' The second quote is filled only when a second vendor is named; otherwise the
                ' cell stays DBNull.
                If .Rows(0)("acmProdFactory2") & "" <> "" Then
                    r("估價情形2") = .Rows(0)("acmProdFactory2") & "　$" & Format(Val(.Rows(0)("acmProdMoney2") & ""), "#,0")
                End If
                r("辦理結果") = .Rows(0)("acmProdResult") & ""
                r("動支編號") = .Rows(0)("acmWordNum") & ""
                r("AgentName") = .Rows(0)("AgentName") & ""
                r("請購數量") = intQty
                r("預估金額") = dblPrice
                r("acmEtcPayment") = .Rows(0)("acmEtcPayment") & ""

                retDT.Rows.Add(r)
            End With
        End If

        ' The caller receives either no rows or one summary row.
        Return retDT

    End Function
#End Region


    '付款申請單
    Public Shared Function GetAcpPayPord01DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                             ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
                                             Optional ByVal parAcpPayNo1 As Integer = 0, _
                                             Optional ByVal parAcmNo1 As Integer = -1, _
                                             Optional ByVal parAcmKidNum As String = Nothing, _
                                             Optional ByVal parAcmWordNum As String = Nothing, _
                                             Optional ByVal parAcmPassFlag As Integer = -1, _
                                             Optional ByVal parMarkUnitNo As String = Nothing, _
                                             Optional ByVal parWorkUnitNo As String = Nothing, _
                                             Optional ByVal parBgtUnitNo As String = Nothing, _
                                             Optional ByVal parAcmNo2 As Integer = -1, _
                                             Optional ByVal parPage1Qty As Integer = 6, _
                                             Optional ByVal parPage2Qty As Integer = 42, _
                                             Optional ByVal parRptStype As String = "0", _
                                             Optional ByVal parSelectTxt As String = Nothing, _
                                             Optional ByVal parWhereTxt As String = Nothing, _
                                             Optional ByVal parOrderTxt As String = Nothing, _
                                             Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        '採購申請單 (Pord01)
        Dim retDT As New DataTable

        '宣告 dataTable 欄位
        With retDT
            ' Payment request form: the same 17-column layout as GetPord01DTV1, but the items come
            ' from the payment-linked query and the outlay names are expanded through every level
            ' of the code hierarchy.
            .Columns.Add("請辦單位")
            .Columns.Add("請辦日期")
            .Columns.Add("需要日期")
            .Columns.Add("業務計畫")
            .Columns.Add("用途別")
            .Columns.Add("名稱")
            .Columns.Add("規格")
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
        End With

        '請購數量、預估金額 設定
        Dim intI As Integer
        Dim strProdDesc As String = ""
        Dim intQty As Integer = 0
        Dim dblPrice As Double = 0
        Dim strMemo As String = ""

        '請購物品資料
        Dim PordDT As DataTable
        ' The item query is keyed on both the request (year, number) and the payment (year,
        ' number, sub-number), and it runs before any check on the header data.
        PordDT = ReportProd_DALRIVIK.GetAcpPayProd01ProdData(parAcmYear, parAcmWordNum, parAcmNo, _
                                                        parAcmNo1, parAcmNo2, parAcpPayYear, _
                                                        parAcpPayNo, parAcpPayNo1, _
                                                        Nothing, Nothing, Nothing)

        ' The table is named because SelectDistinct takes a table name; the distinct result is
        ' read below only for its acdMemo column, giving each memo text once.
        PordDT.TableName = "PordData"
        Dim dsHelper As New DB.Base.BIZ.DataSetHelper
        Dim PordDataProdDT As DataTable
        PordDataProdDT = dsHelper.SelectDistinct("PordData", PordDT, "acdMemo")

        If PordDT.Rows.Count > 0 Then
            '設定 規格 內容
            With PordDT
                ' Item lines here are joined by vbLf with no trailing break, unlike the trailing
                ' vbCrLf used by GetPord01DTV1.
                For intI = 0 To .Rows.Count - 1
                    If strProdDesc <> "" Then
                        strProdDesc = strProdDesc & vbLf
                    End If

                    strProdDesc = strProdDesc & .Rows(intI)("acdProdName") & "　規格：" & .Rows(intI)("acdProdRule") & "　數量：" _
                                    & .Rows(intI)("acdProdQry") & "" & " " & .Rows(intI)("acdProdUnit") & "" _
                                    & "　單價：" & Format(Val(.Rows(intI)("acdProdPrice") & ""), "#,#") _
                                    & "　小計：" & Format(Val(.Rows(intI)("acdMoney") & ""), "#,#")

                    ' Same Val-to-Integer rounding of the quantity total as in the purchase form.
                    intQty = intQty + Val(.Rows(intI)("acdProdQry") & "")
                    dblPrice = dblPrice + Val(.Rows(intI)("acdMoney") & "")

                Next

                '設定 用途說明 內容
                With PordDataProdDT
                    ' Empty memos are skipped, so the usage notes contain only non-blank, distinct
                    ' memo lines joined by vbLf.
                    For intI = 0 To .Rows.Count - 1
                        If .Rows(intI)("acdMemo") & "" <> "" Then
                            If strMemo <> "" Then
                                strMemo = strMemo & vbLf
                            End If
                            strMemo = strMemo & .Rows(intI)("acdMemo") & ""
                        End If
                    Next
                End With

            End With
        End If


        '內容資料來自
        Dim strPlanCode As String = ""
        Dim strPlanName As String = ""
        Dim strOulCode As String = ""
        Dim strOulName As String = ""

        '請購資料
        Dim AcmData As DataTable
        ' Header rows come from a separate query; its row count alone decides whether a result row
        ' is produced, even when item text was built above.
        AcmData = ReportProd_DALRIVIK.GetAcpPayProd01VisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, _
                                                         parAcpPayNo1, parAcmKidNum, parAcmWordNum, _
                                                         parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, _
                                                         parBgtUnitNo, parAcmNo1, _
                                                         parSelectTxt, parWhereTxt, parOrderTxt)

        With AcmData
            For intI = 0 To .Rows.Count - 1
                ' As in the purchase form, a plan is added only when the code changes from the
                ' previous row.
                If strPlanCode <> .Rows(intI)("acvPlanCode") & "" Then
                    If strPlanName <> "" Then
                        strPlanName += vbLf
                    End If
                    strPlanName += ReportProd_DALRIVIK.GetPordRptPlanName(.Rows(intI)("acvOutlayYear"), _
                                                .Rows(intI)("acvPlanCode"), _
                                                Nothing, "-")

                    strPlanCode = .Rows(intI)("acvPlanCode") & ""
                End If

                ' Each change of outlay code runs a database query, so interleaved codes such as
                ' A, B, A query A twice and list its name twice.
                If strOulCode <> .Rows(intI)("acvOutlayCode") & "" Then

                    ' Gets every codOutlayCode entry whose code is a prefix of this code, which is
                    ' the code and its ancestors for that year.
                    Dim dtC As DataTable = GetOulDataDT(.Rows(intI)("acvOutlayYear"), .Rows(intI)("acvOutlayCode"))
                    If strOulName <> "" Then
                        strOulName += vbLf
                    End If
                    ' With no level list, every ancestor name is joined top-down with "-", for
                    ' example "A-B-C" for a three-level code.
                    strOulName += GetAllLevelOulName(dtC, Nothing, "-")

                    strOulCode = .Rows(intI)("acvOutlayCode") & ""
                End If
            Next
        End With

        ' Without header rows, the item text and totals built above are thrown away and the table
        ' is returned without a row.
        If AcmData.Rows.Count > 0 Then
        Dim r As DataRow
        r = retDT.NewRow

        ' The row is added only when AcmData holds at least one row, so Rows(0) is present.
        With AcmData
            r("請辦單位") = .Rows(0)("WorkDepName") & ""
            r("請辦日期") = .Rows(0)("acmMarkDate") & ""
            r("需要日期") = .Rows(0)("acmRequireDate") & ""
            r("業務計畫") = strPlanName
            r("用途別") = strOulName
            r("名稱") = .Rows(0)("acmSubMemo") & ""
            r("規格") = strProdDesc
            r("用途說明") = strMemo
            r("採購方式") = .Rows(0)("acmProdMethod") & ""
            r("估價情形1") = .Rows(0)("acmProdFactory1") & "　$" & Format(Val(AcmData.Rows(0)("acmProdMoney1") & ""), "#,0")
            ' As in the purchase form, the second quote stays DBNull when no second vendor is
            ' named.
            If AcmData.Rows(0)("acmProdFactory2") & "" <> "" Then
                r("估價情形2") = AcmData.Rows(0)("acmProdFactory2") & "　$" & Format(Val(AcmData.Rows(0)("acmProdMoney2") & ""), "#,0")
            End If
            r("辦理結果") = .Rows(0)("acmProdResult") & ""
            r("動支編號") = .Rows(0)("acmWordNum") & ""
            r("AgentName") = .Rows(0)("AgentName") & ""
            r("請購數量") = intQty
            r("預估金額") = dblPrice
            '金額列印
            r("acmEtcPayment") = .Rows(0)("acmEtcPayment") & ""

        End With
        retDT.Rows.Add(r)
        End If

        Return retDT

    End Function

    '傳回該預算編號資料表
    Private Shared Function GetOulDataDT(ByVal parOulYear As Integer, _
                               Optional ByVal parOulCode As String = Nothing, _
                               Optional ByVal parOulLevel As Integer = 0) As DataTable
        ' Year and level are integers concatenated straight into the SQL; only the code is a
        ' string value, and it is quoted below.
        Dim sqlTxt As String = " Select oulOutlayCode, oulOutlayName From codOutlayCode O " & _
                              " Where O.codCodeVer=" & parOulYear
        ' Comparing a String to Nothing treats Nothing as "", so both Nothing and an empty code
        ' skip the prefix filter and return the whole year's table.
        If parOulCode <> Nothing Then
            ' The given code is matched against each stored code plus a wildcard; for "0312" this
            ' matches "03", "031" and "0312", and doubling the quotes keeps the literal intact.
            sqlTxt += " And '" & parOulCode.Replace("'", "''") & "' Like oulOutlayCode +'%' "
        End If
        ' A positive level keeps only entries at that depth or above.
        If parOulLevel > 0 Then
            sqlTxt += " And oulLevel  <= " & parOulLevel
        End If

        ' The returned table has two columns: oulOutlayCode and oulOutlayName.
        Return GetDbTable(sqlTxt, Nothing, Nothing, Nothing, -1)
    End Function

    '傳回由指定層級間的名稱合併
    Private Shared Function GetAllLevelOulName(ByVal parDT As DataTable, _
                                               Optional ByVal parLevel As List(Of Integer) = Nothing, _
                                               Optional ByVal parSeperator As String = "-") As String
        '利用計算符組合，特別注意第 99層，因為它是 to 99 的關係，所以要算到 99 為止，而其上一層，就是要輸出的...

        Dim intTo As Integer = -1
        ' With no level list, intTo stays -1, so the loop below takes every row.
        If parLevel IsNot Nothing Then
            '取有的最小索引值
            Dim lvl = parLevel.Take(parLevel.Count).ToList
            ' Negative levels count from the deepest row: Count + level + 1, floored at 0; with 4
            ' rows, -1 becomes 4 and -2 becomes 3; the loop runs over the copy lvl because the
            ' list itself is changed.
            If parLevel.Count > 0 Then
                For Each xLevel As Integer In lvl
                    If xLevel < 0 Then
                        ' The caller's list is changed in place, both here and by Sort below.
                        parLevel.Item(parLevel.IndexOf(xLevel)) = If(((parDT.Rows.Count + xLevel + 1) < 0), 0, (parDT.Rows.Count + xLevel + 1))
                    End If
                Next
            End If
            parLevel.Sort()
            ' Level 99 means "through the end": the level just before it in sorted order marks
            ' where the open range starts.
            Dim idxs = parLevel.Where(Function(xInt) xInt = 99)
            If idxs.Count > 0 Then
                ' For {2, 99}, intTo becomes 2 and then 1 after the decrement, so every row from
                ' index 2 onward is taken, and level 2 itself comes in through Contains.
                Dim idx As Integer = parLevel.IndexOf(idxs.First)
                If parLevel.Count > 1 Then
                    intTo = parLevel.Item(idx - 1)
                Else
                    intTo = 0
                End If
            Else
                ' With no 99, intTo ends at 98, so only the listed levels are taken unless the
                ' table has more than 99 rows.
                intTo = 99
            End If
            ' intTo is a zero-based index limit, so rows with index greater than intTo are taken.
            intTo = intTo - 1
        End If

        '有所定層級之科目名稱
        Dim strName As String = ""
        Dim i As Integer
        ' Sorting by code puts ancestors before descendants, because each ancestor's code is a
        ' prefix of the longer codes below it; the position i+1 is then treated as the level
        ' number.
        parDT.DefaultView.Sort = " oulOutlayCode Asc "
        With parDT.DefaultView
            For i = 0 To .Count - 1
                ' A row is taken when its 1-based position is in the list or it lies past the
                ' open-range limit.
                If (parLevel IsNot Nothing AndAlso parLevel.Contains(i + 1)) _
                    OrElse i > intTo Then
                    If strName <> "" Then
                        strName = strName & parSeperator
                    End If
                    strName = strName & .Item(i)("oulOutlayName") & ""
                End If
            Next
        End With

        ' Returns "" when the table is empty or no level matches.
        Return strName
    End Function

    '傳回由指定層級間的代碼與名稱合併
    Private Shared Function GetAllLevelOulName_NORVIREX(ByVal parDT As DataTable, _
                                               Optional ByVal parLevel As List(Of Integer) = Nothing, _
                                               Optional ByVal parSeperator As String = "-") As String
        '利用計算符組合，特別注意第 99層，因為它是 to 99 的關係，所以要算到 99 為止，而其上一層，就是要輸出的...

        Dim intTo As Integer = -1
        ' The level list is resolved exactly as in GetAllLevelOulName, including the in-place
        ' changes to the caller's list.
        If parLevel IsNot Nothing Then
            '取有的最小索引值
            Dim lvl = parLevel.Take(parLevel.Count).ToList
            If parLevel.Count > 0 Then
                For Each xLevel As Integer In lvl
                    If xLevel < 0 Then
                        parLevel.Item(parLevel.IndexOf(xLevel)) = If(((parDT.Rows.Count + xLevel + 1) < 0), 0, (parDT.Rows.Count + xLevel + 1))
                    End If
                Next
            End If
            parLevel.Sort()
            Dim idxs = parLevel.Where(Function(xInt) xInt = 99)
            If idxs.Count > 0 Then
                Dim idx As Integer = parLevel.IndexOf(idxs.First)
                If parLevel.Count > 1 Then
                    intTo = parLevel.Item(idx - 1)
                Else
                    intTo = 0
                End If
            Else
                intTo = 99
            End If
            intTo = intTo - 1
        End If

        '有所定層級之科目名稱
        Dim strName As String = ""
        Dim i As Integer
        parDT.DefaultView.Sort = " oulOutlayCode Asc "
        With parDT.DefaultView
            For i = 0 To .Count - 1
                If (parLevel IsNot Nothing AndAlso parLevel.Contains(i + 1)) _
                    OrElse i > intTo Then
                    If strName <> "" Then
                        strName = strName & parSeperator
                    End If
                    ' Differs from GetAllLevelOulName only here: each part is the code written
                    ' directly before the name, with no space, for example "03A-031B".
                    strName = strName & .Item(i)("oulOutlayCode") & .Item(i)("oulOutlayName") & ""
                End If
            Next
        End With

        ' Parts are joined with parSeperator, with no separator before the first part.
        Return strName
    End Function

End Class
