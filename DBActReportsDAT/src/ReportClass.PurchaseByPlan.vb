' Builds the data for a per-plan itemized expense report. It first reads the plan and outlay
' subject rows to compose one multi-line subject heading, then reads the item detail rows and lays
' them out in fixed-size page groups, each closed by a subtotal row and a grand-total row. The
' first Page1Count items go into one table, and any remaining items go into a second table in
' groups of Page2Count-2 items; GroupNo counts pages across both tables and DataNo counts rows
' within a page. When both tables are filled, every grand-total row is rewritten with the sum over
' all items, and the tables are returned in a SortedList. A private helper fetches the names of
' the plans whose codes are prefixes of a given plan code.
Imports DB.Base.BIZ
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun


Partial Public Class ReportClass
    ''' <summary>
    ''' 概算自付明細表（行政用）依計畫別
    ''' </summary>
    Public Shared Function GetProd01DTV6(ByVal parAcmYear As Integer, Optional ByVal parAcmKidNum As String = vbNullString, Optional ByVal parAcmWordNum As String = vbNullString, _
                                         Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parMarkUnitNo As String = vbNullString, _
                                         Optional ByVal parWorkUnitNo As String = vbNullString, Optional ByVal parBgtUnitNo As String = vbNullString, _
                                         Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parSelectTxt As String = vbNullString, _
                                         Optional ByVal parWhereTxt As String = vbNullString, Optional ByVal parOrderTxt As String = vbNullString, _
                                         Optional ByVal parVisaStageFlag As String = "2", _
                                         Optional ByVal parPage1Qty As Integer = 5, Optional ByVal parPage2Qty As Integer = 20, _
                                         Optional ByVal parCn As SqlConnection = Nothing) As Collections.SortedList ''
        ' The subject query takes the same filter arguments as the detail query further down. Its
        ' rows need to arrive grouped by acvPlanCode, because the loop below starts a new plan
        ' block whenever a row's code differs from the previous row's.
        Dim DTC As DataTable = ReportProd.GetProdSubjectDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, _
                                                    parWorkUnitNo, parBgtUnitNo, parAcmNo1, _
                                                    parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        Dim m As Integer
        ' Preplncode and Preplnname describe the plan block being built, preoulcode holds that
        ' block's outlay lines, and FullSubjectName collects the blocks already finished.
        Dim Preplncode As String = ""
        Dim Preplnname As String = ""
        Dim preoulcode As String = ""
        Dim FullSubjectName As String = ""
        Dim preoulname As String = ""
        Dim OulYear As String = ""
        Dim PrePayFlag As String = ""
        Dim AccKindName As String = ""
        ' tel keeps the first non-empty Tel value met among the subject rows.
        Dim tel As String = ""

        With DTC
            For m = 0 To .Rows.Count - 1
                ' AccKindName, OulYear and PrePayFlag are overwritten on every row, so after the
                ' loop they hold the last subject row's values. An acvPrePayFlag of "1" gives the
                ' 預付費用 label, and any other value gives an empty string.
                AccKindName = .Rows(m).Item("accKindName") & ""
                OulYear = .Rows(m).Item("acvOutlayYear") & ""
                PrePayFlag = IIf(.Rows(m).Item("acvPrePayFlag") & "" = "1", "預付費用", "")

                ' The first row seeds the current plan, and only this first plan gets the
                ' L1PlanName line above its own name. Since Preplncode now equals the row's code,
                ' the row falls into the same-plan branch below, which adds its outlay line.
                If m = 0 Then
                    Preplncode = .Rows(m).Item("acvPlanCode") & ""
                    If CStr((.Rows(m).Item("L1PlanName") & "")) <> "" Then
                        Preplnname = .Rows(m).Item("L1PlanName") & Chr(13)
                    Else
                        Preplnname = ""
                    End If

                    Preplnname = Preplnname & .Rows(m).Item("plnPlanName") & ""
                End If

                ' Same plan as the current block, so this row's outlay is added as a further line.
                ' The Chr(13) separator goes in only when lines already exist, so the first line
                ' has no leading break.
                If Preplncode = .Rows(m).Item("acvPlanCode") & "" Then
                    If preoulcode <> vbNullString Then
                        preoulcode = preoulcode & Chr(13)
                    End If
                    If CStr((.Rows(m).Item("oulOutlayName") & "")) <> "" Then
                        ' A level 1 outlay is indented by one ideographic space (U+3000) and a
                        ' level 2 outlay by two; any other level gets no indent.
                        If .Rows(m).Item("oulLevel") = 1 Then
                            preoulcode = preoulcode & ChrW(12288)
                        ElseIf .Rows(m).Item("oulLevel") = 2 Then
                            preoulcode = preoulcode & ChrW(12288) & ChrW(12288)
                        End If
                        preoulcode = preoulcode & .Rows(m).Item("oulOutlayName") & ""
                    End If
                Else
                    ' A change of plan appends the group just finished.
                    If m > 0 Then
                        ' Finished blocks are joined by one carriage return, and inside a block
                        ' the plan name and its outlay lines are CR-separated too.
                        If FullSubjectName <> "" Then
                            FullSubjectName = FullSubjectName & Chr(13)
                        End If
                        FullSubjectName = FullSubjectName & Preplnname & Chr(13) & preoulcode
                    End If
                    Preplncode = .Rows(m).Item("acvPlanCode") & ""
                    ' A block started here holds plnPlanName only, without the L1PlanName line the
                    ' first block gets.
                    Preplnname = .Rows(m).Item("plnPlanName") & ""
                    preoulcode = ""
                    If CStr((.Rows(m).Item("oulOutlayName") & "")) <> "" Then
                        If .Rows(m).Item("oulLevel") = 1 Then
                            preoulcode = preoulcode & ChrW(12288)
                        ElseIf .Rows(m).Item("oulLevel") = 2 Then
                            preoulcode = preoulcode & ChrW(12288) & ChrW(12288)
                        End If
                        preoulcode = preoulcode & .Rows(m).Item("oulOutlayName") & ""
                    End If
                End If
                ' The last row flushes the open block, because no later plan change will. Example:
                ' plans A, A, B give "A CR out1 CR out2 CR B CR out3". With no subject rows the
                ' heading stays empty.
                If m = DTC.Rows.Count - 1 Then
                    If FullSubjectName <> "" Then
                        FullSubjectName = FullSubjectName & Chr(13)
                    End If
                    FullSubjectName = FullSubjectName & Preplnname & Chr(13) & preoulcode
                End If

                If tel = "" Then
                    tel = .Rows(m).Item("Tel") & ""
                End If
            Next
        End With

        '第2份報表-第一頁
        Dim newTB As New DataTable
        ' newTB receives the first page. The second table has the same column layout, so rows from
        ' either table carry the same fields.
        With newTB
            .Columns.Add("acmWordNum") '' XXXX年XXXX號   '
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
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvOutlayYear")
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("AccKindName")         '' 款
            .Columns.Add("DataDate")
            .Columns.Add("acmMemo")
            .Columns.Add("Tel")
            .Columns.Add("acvPrePayFlag")  '辦公室領用自購 (預付)
        End With
        '第2份報表-第二頁

        Dim newTB_PG2 As New DataTable
        ' newTB_PG2 receives every item past the first Page1Count, page after page.
        With newTB_PG2
            .Columns.Add("acmWordNum") '' XXXX年XXXX號    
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
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvOutlayYear")
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("AccKindName")  '' 款 
            .Columns.Add("DataDate")
            .Columns.Add("acmMemo")
            .Columns.Add("Tel")
            .Columns.Add("acvPrePayFlag")  '辦公室領用自購 (預付)
        End With
        ' The item detail rows are fetched with the same filters as the subject rows above.
        Dim DT As DataTable = ReportProd.GetProdDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, _
                                            parWorkUnitNo, parBgtUnitNo, parAcmNo1, _
                                            parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        ' Page supplies GroupNo. It starts at 1 for the first page and keeps counting into the
        ' second table.
        Dim Page As Integer = 1
        Dim Page1Count As Integer
        Dim Page2Count As Integer
        Dim Page2RWN As Integer
        ' SumTotal accumulates acdMoney over every item in both tables. Sum is the subtotal of the
        ' page being filled and is reset whenever a page is closed.
        Dim SumTotal As Double = 0
        Dim Sum As Double = 0
        Dim Sum1 As Double = 0
        Dim Sum2 As Double = 0
        Dim SumNumA As Integer = 0
        Dim SumNumB As Integer = 0
        Dim AcdAddRWNum As Integer
        Dim intN As Integer
        ' A page size of zero falls back to 5 or 20. Any other value, including a negative one, is
        ' used as given.
        If parPage1Qty = 0 Then
            Page1Count = 5
        Else
            Page1Count = parPage1Qty
        End If
        If parPage2Qty = 0 Then
            Page2Count = 20
        Else
            Page2Count = parPage2Qty
        End If

        With DT
            ' All items fit on the first page, so everything goes into newTB as a single group.
            If .Rows.Count <= Page1Count Then
                For m = 0 To .Rows.Count - 1
                    Dim newRow As DataRow = newTB.NewRow()
                    ' DataNo numbers the item rows of a page from 1.
                    AcdAddRWNum += 1
                    newRow.Item("GroupNo") = Page
                    newRow.Item("DataNo") = AcdAddRWNum
                    ' Val of an empty string is 0, so a missing amount adds nothing, and Val reads
                    ' only the leading number in the text.
                    SumTotal += Val(.Rows(m).Item("acdMoney") & "")

                    Sum += Val(.Rows(m).Item("acdMoney") & "")
                    Sum1 += Val(.Rows(m).Item("acdProdMoneyFac1") & "")
                    Sum2 += Val(.Rows(m).Item("acdProdMoneyFac2") & "")

                    ' These values come from the subject pass, so they are the same on every item
                    ' row.
                    newRow.Item("acvOutlayYear") = OulYear
                    newRow.Item("acvPrePayFlag") = PrePayFlag
                    newRow.Item("acmWordNum") = .Rows(m).Item("acmWordNum")
                    newRow.Item("WorkDepName") = .Rows(m).Item("WorkDepName")
                    newRow.Item("BgtDepName") = .Rows(m).Item("BgtDepName")
                    ' The converted date is split on "/" and its first three parts are placed as
                    ' year, month and day. For example, "112/3/5" becomes 中華民國112年3月5日. The text
                    ' must therefore hold at least three parts, and an empty result leaves the
                    ' field blank.
                    Dim strmarkdate As String = BaseBiz.WDateToCDate(.Rows(m).Item("acmMarkDate") & "")
                    If If(strmarkdate, "") <> "" Then
                        newRow.Item("acmMarkDate") = "中華民國" + strmarkdate.Split("/")(0) + "年" + strmarkdate.Split("/")(1) + "月" + strmarkdate.Split("/")(2) + "日"
                    Else
                        newRow.Item("acmMarkDate") = ""
                    End If

                    ' Only carriage returns are removed from the memo; line feeds stay.
                    newRow.Item("acmMemo") = .Rows(m).Item("acmMemo").ToString.Replace(vbCr, "")
                    newRow.Item("accKindName") = AccKindName
                    newRow.Item("FullSubjectName") = FullSubjectName
                    newRow.Item("acmProdFactory") = .Rows(m).Item("acmProdFactory")
                    newRow.Item("acdProdName") = .Rows(m).Item("acdProdName")
                    newRow.Item("acdProdRule") = .Rows(m).Item("acdProdRule")
                    newRow.Item("acdProdQry") = .Rows(m).Item("acdProdQry")
                    newRow.Item("acdProdUnit") = .Rows(m).Item("acdProdUnit")
                    ' The "#,0.##" format groups thousands and keeps up to two decimals, so 1234.5
                    ' shows as "1,234.5" and 1000 as "1,000".
                    newRow.Item("acdProdPrice") = Format(Val(.Rows(m).Item("acdProdPrice") & ""), "#,0.##")
                    newRow.Item("acdMoney") = Format(Val(.Rows(m).Item("acdMoney") & ""), "#,0.##")
                    newRow.Item("acdMemo") = .Rows(m).Item("acdMemo").ToString.Replace(vbCr, "")
                    newRow.Item("Tel") = tel

                    newTB.Rows.Add(newRow)

                    ' On the last item the page is padded with blank rows up to Page1Count, so the
                    ' page always shows that many item lines. The subtotal and total rows then
                    ' take DataNo equal to Page1Count. Example: 3 items with Page1Count 5 add
                    ' blanks 4 and 5. With no detail rows this loop never runs and newTB stays
                    ' empty.
                    If m = DT.Rows.Count - 1 Then
                        If AcdAddRWNum < Page1Count Then
                            For intN = AcdAddRWNum + 1 To Page1Count
                                AcdAddRWNum += 1
                                newRow = newTB.NewRow()
                                newRow.Item("GroupNo") = Page
                                newRow.Item("DataNo") = AcdAddRWNum
                                newRow.Item("acdProdName") = ""
                                newRow.Item("acdMoney") = ""
                                newTB.Rows.Add(newRow)
                            Next
                        End If
                        newRow = newTB.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum
                        newRow.Item("acdProdName") = "小計"
                        newRow.Item("acdMoney") = Format(Sum, "#,0.##")
                        newTB.Rows.Add(newRow) '小計

                        newRow = newTB.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum
                        newRow.Item("acdProdName") = "總計"
                        ' This branch has a single page, so Sum equals SumTotal here. The final
                        ' pass overwrites the value anyway.
                        newRow.Item("acdMoney") = Format(Sum, "#,0.##")
                        newTB.Rows.Add(newRow) '總計

                        Sum = 0
                        Page = Page + 1
                        AcdAddRWNum = 0
                    End If
                Next
            Else
                ' There are more items than the first page holds, so the first Page1Count items
                ' fill newTB completely and need no padding.
                For m = 0 To Page1Count - 1
                    Dim newRow As DataRow = newTB.NewRow()
                    AcdAddRWNum += 1
                    newRow.Item("GroupNo") = Page
                    newRow.Item("DataNo") = AcdAddRWNum

                    SumTotal += Val(.Rows(m).Item("acdMoney") & "")
                    Sum += Val(.Rows(m).Item("acdMoney") & "")

                    Sum1 += Val(.Rows(m).Item("acdProdMoneyFac1") & "")
                    Sum2 += Val(.Rows(m).Item("acdProdMoneyFac2") & "")

                    newRow.Item("acvOutlayYear") = OulYear
                    newRow.Item("acvPrePayFlag") = PrePayFlag
                    newRow.Item("acmWordNum") = .Rows(m).Item("acmWordNum")
                    newRow.Item("WorkDepName") = .Rows(m).Item("WorkDepName")
                    newRow.Item("BgtDepName") = .Rows(m).Item("BgtDepName")
                    Dim strmarkdate As String = BaseBiz.WDateToCDate(.Rows(m).Item("acmMarkDate") & "")
                    If If(strmarkdate, "") <> "" Then
                        newRow.Item("acmMarkDate") = "中華民國" + strmarkdate.Split("/")(0) + "年" + strmarkdate.Split("/")(1) + "月" + strmarkdate.Split("/")(2) + "日"
                    Else
                        newRow.Item("acmMarkDate") = ""
                    End If

                    newRow.Item("acmMemo") = .Rows(m).Item("acmMemo").ToString.Replace(vbCr, "")
                    newRow.Item("accKindName") = AccKindName
                    newRow.Item("FullSubjectName") = FullSubjectName
                    newRow.Item("acmProdFactory") = .Rows(m).Item("acmProdFactory")
                    newRow.Item("acdProdName") = .Rows(m).Item("acdProdName")
                    newRow.Item("acdProdRule") = .Rows(m).Item("acdProdRule")
                    newRow.Item("acdProdQry") = .Rows(m).Item("acdProdQry")
                    newRow.Item("acdProdUnit") = .Rows(m).Item("acdProdUnit")
                    newRow.Item("acdProdPrice") = Format(Val(.Rows(m).Item("acdProdPrice") & ""), "#,0.##")
                    newRow.Item("acdMoney") = Format(Val(.Rows(m).Item("acdMoney") & ""), "#,0.##")
                    newRow.Item("acdMemo") = .Rows(m).Item("acdMemo").ToString.Replace(vbCr, "")
                    newRow.Item("Tel") = tel

                    newTB.Rows.Add(newRow)

                    ' Here the closing rows take DataNo Page1Count+1, one past the last item,
                    ' whereas the padded branch above reuses the last DataNo.
                    If m = Page1Count - 1 Then
                        newRow = newTB.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum + 1
                        newRow.Item("acdProdName") = "小計"
                        newRow.Item("acdMoney") = Format(Sum, "#,0.##")
                        newTB.Rows.Add(newRow) '小計

                        newRow = newTB.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum + 1
                        newRow.Item("acdProdName") = "總計"
                        ' This is the running total so far. It is replaced by the total over all
                        ' items after both tables are built.
                        newRow.Item("acdMoney") = Format(SumTotal, "#,0.##")
                        newTB.Rows.Add(newRow) '總計

                        Sum = 0
                        Page = Page + 1
                        AcdAddRWNum = 0
                    End If
                Next

                Page2RWN = (DT.Rows.Count - Page1Count) \ Page1Count - 2
                SumNumA = (DT.Rows.Count - Page1Count) Mod Page1Count - 2
                ' The second table starts its own row numbering and page subtotal from zero.
                Sum = 0
                AcdAddRWNum = 0
                ' The remaining items fill groups of Page2Count-2 item rows each, which leaves two
                ' lines per page for the subtotal and grand-total rows.
                For m = Page1Count To .Rows.Count - 1
                    SumNumB = SumNumB + 1
                    Dim newRow As DataRow = newTB_PG2.NewRow()
                    AcdAddRWNum += 1
                    newRow.Item("GroupNo") = Page
                    newRow.Item("DataNo") = AcdAddRWNum

                    SumTotal += Val(.Rows(m).Item("acdMoney") & "")
                    Sum += Val(.Rows(m).Item("acdMoney") & "")
                    Sum1 += Val(.Rows(m).Item("acdProdMoneyFac1") & "")
                    Sum2 += Val(.Rows(m).Item("acdProdMoneyFac2") & "")

                    newRow.Item("acvOutlayYear") = OulYear
                    newRow.Item("acvPrePayFlag") = PrePayFlag
                    newRow.Item("acmWordNum") = .Rows(m).Item("acmWordNum")
                    newRow.Item("WorkDepName") = .Rows(m).Item("WorkDepName")
                    newRow.Item("BgtDepName") = .Rows(m).Item("BgtDepName")
                    Dim strmarkdate As String = BaseBiz.WDateToCDate(.Rows(m).Item("acmMarkDate") & "")
                    If If(strmarkdate, "") <> "" Then
                        newRow.Item("acmMarkDate") = "中華民國" + strmarkdate.Split("/")(0) + "年" + strmarkdate.Split("/")(1) + "月" + strmarkdate.Split("/")(2) + "日"
                    Else
                        newRow.Item("acmMarkDate") = ""
                    End If

                    newRow.Item("acmMemo") = .Rows(m).Item("acmMemo").ToString.Replace(vbCr, "")
                    newRow.Item("accKindName") = AccKindName
                    newRow.Item("FullSubjectName") = FullSubjectName
                    ' Unlike the first page, acmProdFactory is not copied, so that column stays
                    ' empty in newTB_PG2.
                    newRow.Item("acdProdName") = .Rows(m).Item("acdProdName")
                    newRow.Item("acdProdRule") = .Rows(m).Item("acdProdRule")
                    newRow.Item("acdProdQry") = .Rows(m).Item("acdProdQry")
                    newRow.Item("acdProdUnit") = .Rows(m).Item("acdProdUnit")
                    newRow.Item("acdProdPrice") = Format(Val(.Rows(m).Item("acdProdPrice") & ""), "#,0.##")
                    newRow.Item("acdMoney") = Format(Val(.Rows(m).Item("acdMoney") & ""), "#,0.##")
                    newRow.Item("acdMemo") = .Rows(m).Item("acdMemo").ToString.Replace(vbCr, "")
                    newRow.Item("Tel") = tel

                    newTB_PG2.Rows.Add(newRow)

                    ' A full group is closed at once unless this item is the last one. In that
                    ' case the block below closes it, so the final page gets only one pair of
                    ' total rows. Example: Page1Count 5, Page2Count 20 and 30 items put items 6 to
                    ' 23 in group 2, with its totals at DataNo 19.
                    If AcdAddRWNum = Page2Count - 2 And m <> .Rows.Count - 1 Then
                        newRow = newTB_PG2.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum + 1
                        newRow.Item("acdProdName") = "小計"
                        newRow.Item("acdMoney") = Format(Sum, "#,0.##")
                        newTB_PG2.Rows.Add(newRow) '小計

                        newRow = newTB_PG2.NewRow()
                        newRow.Item("GroupNo") = Page
                        newRow.Item("DataNo") = AcdAddRWNum + 1
                        newRow.Item("acdProdName") = "總計"
                        newRow.Item("acdMoney") = Format(SumTotal, "#,0.##")
                        newTB_PG2.Rows.Add(newRow) '總計

                        Sum = 0
                        Page = Page + 1
                        AcdAddRWNum = 0
                    End If

                    ' The last item pads its group with blank rows up to Page2Count-2 and then
                    ' closes it. Continuing the example, group 3 holds items 24 to 30, gets blanks
                    ' 8 to 18 and has its totals at DataNo 19. If the last item exactly fills the
                    ' group, no blanks are added.
                    If m = .Rows.Count - 1 Then
                        If AcdAddRWNum <= Page2Count - 2 Then
                            For intN = AcdAddRWNum + 1 To Page2Count - 2
                                AcdAddRWNum += 1
                                newRow = newTB_PG2.NewRow()
                                newRow.Item("GroupNo") = Page
                                newRow.Item("DataNo") = AcdAddRWNum
                                newRow.Item("acdProdName") = ""
                                newTB_PG2.Rows.Add(newRow)
                            Next
                            newRow = newTB_PG2.NewRow()
                            newRow.Item("GroupNo") = Page
                            newRow.Item("DataNo") = AcdAddRWNum + 1
                            newRow.Item("acdProdName") = "小計"
                            newRow.Item("acdMoney") = Format(Sum, "#,0.##")
                            newTB_PG2.Rows.Add(newRow) '小計

                            newRow = newTB_PG2.NewRow()
                            newRow.Item("GroupNo") = Page
                            newRow.Item("DataNo") = AcdAddRWNum + 1
                            newRow.Item("acdProdName") = "總計"
                            newRow.Item("acdMoney") = Format(SumTotal, "#,0.##")
                            newTB_PG2.Rows.Add(newRow) '總計
                            Sum = 0
                            Page = Page + 1
                            AcdAddRWNum = 0
                        End If
                    End If
                Next
            End If
        End With
        ' Every 總計 row in both tables gets the final SumTotal, so each page shows the total over
        ' all items rather than the running amount written when that page closed. Changing
        ' acdMoney leaves acdProdName unchanged, so the rows stay in the filtered view while the
        ' loop runs. The filter remains set on each table's DefaultView when the tables are
        ' returned.
        newTB.DefaultView.RowFilter = " acdProdName='總計' "
        For intN = 0 To newTB.DefaultView.Count - 1
            newTB.DefaultView(intN).Item("acdMoney") = Format(SumTotal, "#,0.##")
        Next
        newTB_PG2.DefaultView.RowFilter = " acdProdName='總計' "
        For intN = 0 To newTB_PG2.DefaultView.Count - 1
            newTB_PG2.DefaultView(intN).Item("acdMoney") = Format(SumTotal, "#,0.##")
        Next


        ' Callers read the first page under key "DT" and the later pages under "DT1".
        Dim SList As New Collections.SortedList()
        SList.Add("DT", newTB)
        SList.Add("DT1", newTB_PG2)
        Return SList
    End Function
    ''' <summary>
    ''' Returns plnPlanName for every plan of the given code version whose plnPlanCode is a prefix
    ''' of parPlanCode, ordered by code. For example, "0102" matches the stored codes "01" and
    ''' "0102". Single quotes in the plan code are doubled before the code is placed in the SQL
    ''' text, and the numeric year is inserted directly. The query runs through MsDbFun.GetDbTable
    ''' rather than on a passed connection.
    ''' </summary>
    Private Shared Function GetAllPlanName(ByVal parOulYear As Integer, ByVal parPlanCode As String) As DataTable
        Dim strSQL As String = " Select plnPlanName From codPlanCode Where codCodeVer=" & parOulYear & _
            " And '" & (parPlanCode & "").Replace("'", "''") & "' Like plnPlanCode +'%' Order By plnPlanCode "
        Return MsDbFun.GetDbTable(strSQL)
    End Function

End Class
