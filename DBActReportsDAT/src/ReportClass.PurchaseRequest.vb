' Builds the data for a printed purchase request as two DataTables, returned in a SortedList under
' the keys "DT" and "DT1". GetProd01DTV5 first reads subject rows to compose one multi-line
' funding heading, a contact number and header values that every item row repeats. It then reads
' the item rows and lays them out in numbered slots, where GroupNo marks a page and DataNo a line
' on that page. The first six items go to DT; any further items go to DT1 in pages of up to 19
' lines, with 小計 subtotal rows and a final 總計 row. Both queries take the same filter arguments, so
' the two result sets describe the same selection.
Imports System.Data.SqlClient
Imports DB.Base.BIZ.BaseBiz

Partial Public Class ReportClass

    ''' <summary>
    ''' Both ReportProd queries receive these filters unchanged, with Nothing passed in the slot
    ''' between parVisaStageFlag and parCn. parVisaStageFlag defaults to "2", and the integer
    ''' filters default to -1.
    ''' </summary>
    Public Shared Function GetProd01DTV5(ByVal parAcmYear As Integer, Optional ByVal parAcmKidNum As String = Nothing, _
                                         Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, _
                                         Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
                                         Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parAcmNo1 As Integer = -1, _
                                         Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "2", _
                                         Optional ByVal parCn As SqlConnection = Nothing) As System.Collections.SortedList
        ' Subject rows are read only to build the heading text. They are grouped by acvPlanCode in
        ' the order the query returns them, so consecutive plan codes A, B, A produce three
        ' blocks, not two.
        Dim vDataDT As DataTable = ReportProd.GetProdSubjectDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        Dim vi As Integer
        Dim vNewRow As DataRow
        ' Holds the outlay lines of the plan currently being read, joined by vbCr. It is flushed
        ' into vFullSubjectName when the plan code changes and again on the last row.
        Dim vOutlayName As String = ""
        Dim vPlanCode As String = ""
        Dim vPlanName As String = ""
        Dim vAcmMemo As String = ""
        ' The final heading is made of plan blocks separated by vbCr, and each block is the plan
        ' name, then vbCr, then that plan's outlay lines.
        Dim vFullSubjectName As String = ""
        Dim vAccKindName As String = ""
        Dim vYearNo As String = ""
        Dim vDataDT1 As DataTable
        Dim vData1DT As DataTable
        Dim vData1DT_1 As DataTable
        ' vAcdMoney is never reset, so it ends as the sum of all item rows and feeds the
        ' multi-page 總計. vAcdMoneyTotal is the per-page sum and is cleared after each 小計 or 總計.
        Dim vAcdMoney As Double
        Dim vAcdMoneyFac1 As Double
        Dim vAcdMoneyFac2 As Double
        Dim vFullSubjectName1 As String = ""
        Dim vTel As String = ""
        Dim vAcdMoneyTotal As Double
        Dim vi_2 As Integer
        ' vPageGroupNo numbers pages from 1 and vPageDataNo numbers lines within the current page.
        ' Both are written into every output row, including blank, 小計 and 總計 rows.
        Dim vPageGroupNo As Integer
        Dim vPageDataNo As Integer

        For vi = 0 To vDataDT.Rows.Count - 1 '在計算項稱與內容
            ' accKindName, acvOutlayYear and the prepaid label are overwritten on each pass, so
            ' the last subject row supplies the values copied to every output row.
            vAccKindName = vDataDT.Rows(vi)("accKindName") & ""
            vYearNo = vDataDT.Rows(vi)("acvOutlayYear") & ""
            ' An acvPrePayFlag of "1" becomes the label 預付費用; any other value, including DBNull,
            ' gives an empty string.
            vFullSubjectName1 = IIf(vDataDT.Rows(vi)("acvPrePayFlag") & "" = "1", "預付費用", "")
            ' Seeding the current plan from row 0 makes the first row take the same-plan branch
            ' below, not the flush branch.
            If vi = 0 Then
                vPlanCode = vDataDT.Rows(vi)("acvPlanCode") & ""
                vPlanName = vDataDT.Rows(vi)("plnPlanName") & ""
            End If
            If vPlanCode = vDataDT.Rows(vi)("acvPlanCode") & "" Then
                ' VB compares a String with Nothing as if it were an empty string, so the
                ' separator is added only once vOutlayName already holds text.
                If vOutlayName <> Nothing Then vOutlayName &= vbCr
                If vDataDT.Rows(vi)("oulOutlayName") & "" <> "" Then
                    ' Level 1 names get one full-width space of indent and level 2 names get two;
                    ' names at any other level get no indent.
                    If vDataDT.Rows(vi)("oulLevel") = 1 Then
                        vOutlayName &= "　"
                    ElseIf vDataDT.Rows(vi)("oulLevel") = 2 Then
                        vOutlayName &= "　　"
                    End If
                    vOutlayName &= vDataDT.Rows(vi)("oulOutlayName") & ""
                End If
            Else
                ' On a plan change, the finished block is appended before the plan code, plan name
                ' and outlay lines are reset to the new row.
                If vi > 0 Then
                    If vFullSubjectName <> "" Then
                        vFullSubjectName &= vbCr
                    End If
                    vFullSubjectName &= vPlanName & vbCr & vOutlayName
                End If
                vPlanCode = vDataDT.Rows(vi)("acvPlanCode") & ""
                vPlanName = vDataDT.Rows(vi)("plnPlanName") & ""
                vOutlayName = ""
                If vDataDT.Rows(vi)("oulOutlayName") & "" <> "" Then
                    If vDataDT.Rows(vi)("oulLevel") = 1 Then
                        vOutlayName &= "　"
                    ElseIf vDataDT.Rows(vi)("oulLevel") = 2 Then
                        vOutlayName &= "　　"
                    End If
                    vOutlayName &= vDataDT.Rows(vi)("oulOutlayName") & ""
                End If
            End If
            ' The last row flushes the open block, whichever branch ran. For example, plan rows A,
            ' A, B end as A's name, A's two outlay lines, B's name and B's outlay line, all joined
            ' by vbCr. An empty subject table leaves the heading empty.
            If vi = vDataDT.Rows.Count - 1 Then
                If vFullSubjectName <> "" Then
                    vFullSubjectName &= vbCr
                End If
                vFullSubjectName &= vPlanName & vbCr & vOutlayName
            End If
            ' The contact number comes from the first subject row that has a non-empty Tel.
            If vTel = "" Then
                vTel = vDataDT.Rows(vi)("Tel") & ""
            End If
        Next

        ' Columns added by name only are String columns, so GroupNo, DataNo and the amounts are
        ' stored as text.
        vDataDT1 = New DataTable
        With vDataDT1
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
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvOutlayYear")
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("AccKindName")
            .Columns.Add("DataDate")
            .Columns.Add("acmMemo")
            .Columns.Add("Tel")
            .Columns.Add("acvPrePayFlag")
        End With

        ' vData1DT has the same 31 columns. It receives the items after the sixth plus their
        ' padding, 小計 and 總計 rows, so it stays empty when there are six items or fewer.
        vData1DT = New DataTable
        With vData1DT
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
            .Columns.Add("acvPlanCode")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvOutlayYear")
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("AccKindName")
            .Columns.Add("DataDate")
            .Columns.Add("acmMemo")
            .Columns.Add("Tel")
            .Columns.Add("acvPrePayFlag")
        End With


        ' Item rows drive the page layout, and they are printed in the order the query returns
        ' them.
        vData1DT_1 = ReportProd.GetProdDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, _
                                           parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, _
                                           parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        vAcdMoneyTotal = 0 '計算總價

        vi_2 = 0 '計算進入資料庫的筆數
        vPageGroupNo = 1
        vPageDataNo = 0

        ' Six or fewer items fit on one page of DT. With zero items the loop body never runs, so
        ' DT gets no rows at all, not even padding or a 總計.
        If vData1DT_1.Rows.Count <= 6 Then

            For vi = 0 To vData1DT_1.Rows.Count - 1
                vNewRow = vDataDT1.NewRow

                vPageDataNo += 1

                vNewRow("GroupNo") = vPageGroupNo
                vNewRow("DataNo") = vPageDataNo


                ' Val on the text form turns a DBNull or blank amount into 0 instead of throwing.
                vAcdMoney += Val(vData1DT_1.Rows(vi)("acdMoney") & "")
                vAcdMoneyTotal += Val(vData1DT_1.Rows(vi)("acdMoney") & "") '計算總價
                vAcdMoneyFac1 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac1") & "")
                vAcdMoneyFac2 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac2") & "")

                vNewRow("acvOutlayYear") = vYearNo
                ' The year and prepaid label from the subject pass are repeated on every item row.
                vNewRow("acvPrePayFlag") = vFullSubjectName1

                '抬頭
                vNewRow("acmWordNum") = vData1DT_1.Rows(vi)("acmWordNum")
                vNewRow("WorkDepName") = vData1DT_1.Rows(vi)("WorkDepName")
                vNewRow("BgtDepName") = vData1DT_1.Rows(vi)("BgtDepName")
                ' WDateToCDate's result is split on "/" into three parts, so a value such as
                ' 112/3/5 prints as 中華民國112年3月5日. The If(vChDate, "") test treats a Nothing result
                ' as blank.
                Dim vChDate As String = WDateToCDate(vData1DT_1.Rows(vi)("acmMarkDate") & "")
                If If(vChDate, "") <> "" Then
                    vNewRow("acmMarkDate") = "中華民國" & vChDate.Split("/")(0) & "年" & vChDate.Split("/")(1) & "月" & vChDate.Split("/")(2) & "日"
                Else
                    vNewRow("acmMarkDate") = ""
                End If

                ' Carriage returns are stripped from the memo text, and a DBNull memo becomes an
                ' empty string through ToString.
                vNewRow("acmMemo") = vData1DT_1.Rows(vi)("acmMemo").ToString.Replace(vbCr, "")

                ' This key differs in case from the AccKindName column. DataRow lookup by name
                ' falls back to a case-insensitive match, so the value still fills that column.
                vNewRow("accKindName") = vAccKindName
                vNewRow("FullSubjectName") = vFullSubjectName '計算項目
                vNewRow("acmProdFactory") = vData1DT_1.Rows(vi)("acmProdFactory") '廠商

                vNewRow("acdProdName") = vData1DT_1.Rows(vi)("acdProdName") '品名
                vNewRow("acdProdRule") = vData1DT_1.Rows(vi)("acdProdRule") '規格
                vNewRow("acdProdQry") = vData1DT_1.Rows(vi)("acdProdQry") '數量
                vNewRow("acdProdUnit") = vData1DT_1.Rows(vi)("acdProdUnit") '單位
                vNewRow("acdProdPrice") = vData1DT_1.Rows(vi)("acdProdPrice") '單價
                vNewRow("acdMoney") = vData1DT_1.Rows(vi)("acdMoney") '金額
                vNewRow("acdMemo") = vData1DT_1.Rows(vi)("acdMemo").ToString.Replace(vbCr, "") '備註

                vNewRow("Tel") = vTel '聯絡電話


                vDataDT1.Rows.Add(vNewRow)
                If vi = vData1DT_1.Rows.Count - 1 Then
                    ' After the last item, blank rows fill DataNo up to 6. With 4 items, the blank
                    ' rows take DataNo 5 and 6.
                    If vPageDataNo < 6 Then
                        For x As Integer = vPageDataNo + 1 To 6
                            vPageDataNo += 1
                            vNewRow = vDataDT1.NewRow
                            vNewRow("GroupNo") = vPageGroupNo
                            vNewRow("DataNo") = vPageDataNo

                            vNewRow("acdProdName") = ""
                            vNewRow("acdMoney") = ""

                            vDataDT1.Rows.Add(vNewRow)
                        Next
                    End If
                    ' The 總計 row uses vPageDataNo without adding one, so it carries DataNo 6 like
                    ' the last slot. Its amount, vAcdMoneyTotal, equals the sum of all items in
                    ' this branch.
                    vNewRow = vDataDT1.NewRow
                    vNewRow("GroupNo") = vPageGroupNo
                    vNewRow("DataNo") = vPageDataNo
                    vNewRow("acdProdName") = "總計"
                    vNewRow("acdMoney") = vAcdMoneyTotal
                    vDataDT1.Rows.Add(vNewRow)
                    vAcdMoneyTotal = 0
                    vPageGroupNo += 1
                    vPageDataNo = 0

                End If
            Next
        Else

            ' With more than six items, indices 0 to 5 fill the first page of DT, and the sixth
            ' item closes that page.
            For vi = 0 To 5
                vNewRow = vDataDT1.NewRow

                vPageDataNo += 1

                vNewRow("GroupNo") = vPageGroupNo
                vNewRow("DataNo") = vPageDataNo


                vAcdMoney += Val(vData1DT_1.Rows(vi)("acdMoney") & "")
                vAcdMoneyTotal += Val(vData1DT_1.Rows(vi)("acdMoney") & "") '計算總價
                vAcdMoneyFac1 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac1") & "")
                vAcdMoneyFac2 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac2") & "")

                vNewRow("acvOutlayYear") = vYearNo
                vNewRow("acvPrePayFlag") = vFullSubjectName1

                '抬頭
                vNewRow("acmWordNum") = vData1DT_1.Rows(vi)("acmWordNum")
                vNewRow("WorkDepName") = vData1DT_1.Rows(vi)("WorkDepName")
                vNewRow("BgtDepName") = vData1DT_1.Rows(vi)("BgtDepName")
                Dim vChDate As String = WDateToCDate(vData1DT_1.Rows(vi)("acmMarkDate") & "")
                If If(vChDate, "") <> "" Then
                    vNewRow("acmMarkDate") = "中華民國" & vChDate.Split("/")(0) & "年" & vChDate.Split("/")(1) & "月" & vChDate.Split("/")(2) & "日"
                Else
                    vNewRow("acmMarkDate") = ""
                End If

                vNewRow("acmMemo") = vData1DT_1.Rows(vi)("acmMemo").ToString.Replace(vbCr, "")

                vNewRow("accKindName") = vAccKindName
                vNewRow("FullSubjectName") = vFullSubjectName '計算項目
                vNewRow("acmProdFactory") = vData1DT_1.Rows(vi)("acmProdFactory") '廠商

                vNewRow("acdProdName") = vData1DT_1.Rows(vi)("acdProdName") '品名
                vNewRow("acdProdRule") = vData1DT_1.Rows(vi)("acdProdRule") '規格
                vNewRow("acdProdQry") = vData1DT_1.Rows(vi)("acdProdQry") '數量
                vNewRow("acdProdUnit") = vData1DT_1.Rows(vi)("acdProdUnit") '單位
                vNewRow("acdProdPrice") = vData1DT_1.Rows(vi)("acdProdPrice") '單價
                vNewRow("acdMoney") = vData1DT_1.Rows(vi)("acdMoney") '金額
                vNewRow("acdMemo") = vData1DT_1.Rows(vi)("acdMemo").ToString.Replace(vbCr, "") '備註

                vNewRow("Tel") = vTel '聯絡電話


                vDataDT1.Rows.Add(vNewRow)
                If vi = 5 Then

                    ' The first-page subtotal goes into DT at DataNo 7. The page sum then restarts
                    ' and GroupNo moves to 2 for the continuation pages.
                    vNewRow = vDataDT1.NewRow
                    vNewRow("GroupNo") = vPageGroupNo
                    vNewRow("DataNo") = vPageDataNo + 1
                    vNewRow("acdProdName") = "小計"
                    vNewRow("acdMoney") = vAcdMoneyTotal
                    vDataDT1.Rows.Add(vNewRow)
                    vAcdMoneyTotal = 0
                    vPageGroupNo += 1
                    vPageDataNo = 0
                End If
            Next

            Dim vi_3 As Integer

            vi_3 = (vData1DT_1.Rows.Count - 6) \ 19
            Dim vi_4 As Integer

            vi_4 = (vData1DT_1.Rows.Count - 6) Mod 19


            ' These resets repeat what the 小計 step just did, so the continuation pages start with
            ' DataNo 1 and an empty page sum.
            vAcdMoneyTotal = 0
            vPageDataNo = 0

            ' Continuation items, from index 6 on, go into DT1 with up to 19 lines per GroupNo.
            ' Unlike the first page, these rows leave acmProdFactory unset.
            For vi = 6 To vData1DT_1.Rows.Count - 1

                vi_2 = vi_2 + 1
                vNewRow = vData1DT.NewRow
                vPageDataNo += 1
                vNewRow("GroupNo") = vPageGroupNo
                vNewRow("DataNo") = vPageDataNo


                vAcdMoney += Val(vData1DT_1.Rows(vi)("acdMoney") & "")
                vAcdMoneyTotal += Val(vData1DT_1.Rows(vi)("acdMoney") & "") '計算總價
                vAcdMoneyFac1 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac1") & "")
                vAcdMoneyFac2 += Val(vData1DT_1.Rows(vi)("acdProdMoneyFac2") & "")

                vNewRow("acvOutlayYear") = vYearNo
                vNewRow("acvPrePayFlag") = vFullSubjectName1

                '抬頭
                vNewRow("acmWordNum") = vData1DT_1.Rows(vi)("acmWordNum")
                vNewRow("WorkDepName") = vData1DT_1.Rows(vi)("WorkDepName")
                vNewRow("BgtDepName") = vData1DT_1.Rows(vi)("BgtDepName")
                Dim vChDate As String = WDateToCDate(vData1DT_1.Rows(vi)("acmMarkDate") & "")
                If If(vChDate, "") <> "" Then
                    vNewRow("acmMarkDate") = "中華民國" & vChDate.Split("/")(0) & "年" & vChDate.Split("/")(1) & "月" & vChDate.Split("/")(2) & "日"
                Else
                    vNewRow("acmMarkDate") = ""
                End If

                vNewRow("acmMemo") = vData1DT_1.Rows(vi)("acmMemo").ToString.Replace(vbCr, "")

                vNewRow("accKindName") = vAccKindName
                vNewRow("FullSubjectName") = vFullSubjectName '計算項目


                vNewRow("acdProdName") = vData1DT_1.Rows(vi)("acdProdName") '品名
                vNewRow("acdProdRule") = vData1DT_1.Rows(vi)("acdProdRule") '規格
                vNewRow("acdProdQry") = vData1DT_1.Rows(vi)("acdProdQry") '數量
                vNewRow("acdProdUnit") = vData1DT_1.Rows(vi)("acdProdUnit") '單位
                vNewRow("acdProdPrice") = vData1DT_1.Rows(vi)("acdProdPrice") '單價
                vNewRow("acdMoney") = vData1DT_1.Rows(vi)("acdMoney") '金額
                vNewRow("acdMemo") = vData1DT_1.Rows(vi)("acdMemo").ToString.Replace(vbCr, "") '備註

                vNewRow("Tel") = vTel '聯絡電話


                vData1DT.Rows.Add(vNewRow)

                ' A page that reaches 19 lines gets a 小計 at DataNo 20, and the next item opens a
                ' new GroupNo. The guard compares against the total item count, which is at least
                ' 25 whenever 19 continuation lines exist, so it holds each time this point is
                ' reached.
                If vPageDataNo = 19 Then
                    If Not vPageDataNo + 1 > vData1DT_1.Rows.Count - 1 Then
                        vNewRow = vDataDT1.NewRow
                        vNewRow("GroupNo") = vPageGroupNo
                        vNewRow("DataNo") = vPageDataNo + 1
                        vNewRow("acdProdName") = "小計"
                        vNewRow("acdMoney") = vAcdMoneyTotal
                        vDataDT1.Rows.Add(vNewRow)
                        vAcdMoneyTotal = 0
                        vPageGroupNo += 1
                        vPageDataNo = 0

                    End If
                End If


                ' The last item closes the layout. vPageDataNo is at most 18 here, because a page
                ' that reached 19 lines was reset to 0 just above.
                If vi = vData1DT_1.Rows.Count - 1 Then

                    If vPageDataNo <= 19 Then
                        ' Pads the last page to 18 rows so its subtotal lands on DataNo 19. If the
                        ' continuation rows are an exact multiple of 19, vPageDataNo is already 0
                        ' here. The padding and 小計 are then skipped.
                        If vPageDataNo > 0 Then
                        For x As Integer = vPageDataNo + 1 To 18
                            vPageDataNo += 1
                            vNewRow = vData1DT.NewRow
                            vNewRow("GroupNo") = vPageGroupNo
                            vNewRow("DataNo") = vPageDataNo

                            vNewRow("acdProdName") = ""

                            vData1DT.Rows.Add(vNewRow)
                        Next
                        vNewRow = vData1DT.NewRow
                        vNewRow("GroupNo") = vPageGroupNo
                        vNewRow("DataNo") = vPageDataNo + 1
                        vNewRow("acdProdName") = "小計"
                        vNewRow("acdMoney") = vAcdMoneyTotal
                        vData1DT.Rows.Add(vNewRow)
                        vAcdMoneyTotal = 0
                        vPageGroupNo += 1
                        vPageDataNo = 0
                        End If

                        ' The 總計 row holds vAcdMoney, the sum over every item including the first
                        ' six, and sits alone in its own GroupNo at DataNo 1. With 30 items, DT
                        ' gets items 1 to 6 and a 小計 in group 1. Group 2 holds items 7 to 25 with
                        ' their 小計. Group 3 holds items 26 to 30, 13 blank rows and a 小計 at DataNo
                        ' 19. Group 4 holds the 總計.
                        vNewRow = vData1DT.NewRow
                        vNewRow("GroupNo") = vPageGroupNo
                        vNewRow("DataNo") = vPageDataNo + 1
                        vNewRow("acdProdName") = "總計"
                        vNewRow("acdMoney") = vAcdMoney
                        vData1DT.Rows.Add(vNewRow)
                        vAcdMoneyTotal = 0
                        vPageGroupNo += 1
                        vPageDataNo = 0


                    Else

                        vPageGroupNo += 1
                        vNewRow = vData1DT.NewRow
                        vNewRow("GroupNo") = vPageGroupNo
                        vNewRow("DataNo") = vPageDataNo + 1
                        vNewRow("acdProdName") = "總計"
                        vNewRow("acdMoney") = vAcdMoney
                        vData1DT.Rows.Add(vNewRow)
                        vAcdMoneyTotal = 0
                        vPageGroupNo += 1
                        vPageDataNo = 0

                    End If
                End If
            Next
        End If



        '合併
        Dim vReturnData As New SortedList

        ' Callers read the first page under "DT" and the continuation pages under "DT1", and both
        ' keys are added on every call.
        vReturnData.Add("DT", vDataDT1)
        vReturnData.Add("DT1", vData1DT)
        Return vReturnData
    End Function

End Class
