' Builds the two data tables behind a printed purchase detail report. It reads detail rows and
' subject rows through ReportProd with the same filters, folds the subject rows into one plan and
' outlay heading text, then lays the detail rows out in fixed-size pages. The first six detail
' rows fill resDT as page one. Later rows fill resDT1 in pages of up to nineteen items, with 小計
' and 總計 lines and blank filler rows placed at set DataNo slots. Running totals, the page counter
' and the slot counter are shared across the whole detail loop, so row order alone decides where
' pages break.
Imports DB.Base.BIZ
Imports System.Data.SqlClient


Partial Public Class ReportClass


#Region "印製採購明細表"


    ''' <summary>
    ''' Every filter parameter goes unchanged to both ReportProd queries, with Nothing in the slot
    ''' before the connection. The result is a SortedList whose DT entry holds page one and whose
    ''' DT1 entry holds every later page. With no detail rows, both tables come back with columns
    ''' but no rows.
    ''' </summary>
    Public Shared Function GetProd01DT(ByVal parAcmYear As Integer _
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
                           , Optional ByVal parCn As SqlConnection = Nothing) As SortedList


        '設定每列(為一公文)內有多少個項目
        Const maxCount As Integer = 6
        '呼叫明細資料
        Dim DT As DataTable = ReportProd.GetProdDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)
        '呼叫抓科目名稱
        Dim DT1 As DataTable = ReportProd.GetProdSubjectDataDT(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, parCn)

        ' oulCount counts every detail row read so far and is never reset. Once it passes maxCount
        ' (6), rows go to resDT1 instead of resDT.
        Dim oulCount As Integer = 0 '項目數量
        Dim PlanCodeTmp As String = "" '資本(業務)計劃編號備存用
        Dim PlanNameTmp As String = "" '資本(業務)計劃名稱備存用
        Dim StrOulName As String = ""
        Dim StrAll As String = ""
        Dim StrAccKindName As String = "" '科目類別(經常門、資本門)
        Dim StrAcvOutlayYear As String = ""  '分年辦理年期
        Dim StrPayFlag As String = "" '預付費用Flag

        ' Only the last DT1 row's kind name, outlay year and prepay flag survive this loop, and
        ' those three values are stamped on every output row. An empty DT1 leaves them, and
        ' StrAll, as empty strings.
        For i As Integer = 0 To DT1.Rows.Count - 1

            StrAccKindName = DT1.Rows(i)("accKindName") & ""  '科目類別(經常門、資本門)
            StrAcvOutlayYear = DT1.Rows(i)("acvOutlayYear") & ""  '分年辦理年期
            ' An acvPrePayFlag of "1" gives the text 預付費用. Any other value gives an empty string,
            ' including a null, which & "" turns into "".
            StrPayFlag = IIf(DT1.Rows(i)("acvPrePayFlag") & "" = "1", "預付費用", "")  '預付費用Flag

            ' The first row seeds the current plan, so the comparison below treats it as part of
            ' that plan rather than as a plan change.
            If i = 0 Then
                PlanCodeTmp = DT1.Rows(i)("acvPlanCode") & ""
                PlanNameTmp = DT1.Rows(i)("plnPlanName") & ""
            End If

            ' PlanCodeTmp and PlanNameTmp hold the current plan. Names of rows with the
            ' same plan code are joined with vbCr. A row with another code appends PlanNameTmp and
            ' the collected names to StrAll, then starts the new plan with its own name.
            If PlanCodeTmp = DT1.Rows(i)("acvPlanCode") & "" Then
                If StrOulName <> "" Then
                    StrOulName += vbCr
                End If
                StrOulName += DT1.Rows(i)("oulOutlayName") & ""
            Else
                ' Example: rows (P1, A, x), (P1, A, y), (P2, B, z) give StrAll = A, x, y, B, z
                ' joined by vbCr. The switch to P2 flushes plan A here, and the check at the last
                ' row flushes plan B.
                StrAll += PlanNameTmp & vbCr & StrOulName & vbCr
                PlanCodeTmp = DT1.Rows(i)("acvPlanCode") & ""
                PlanNameTmp = DT1.Rows(i)("plnPlanName") & ""
                StrOulName = DT1.Rows(i)("oulOutlayName") & ""
            End If
            ' The final plan group is never closed by a code change, so it is appended here
            ' without a trailing vbCr. With a single DT1 row, StrAll is just that row's plan name
            ' and outlay name.
            If i = DT1.Rows.Count - 1 Then
                StrAll += PlanNameTmp & vbCr & StrOulName
            End If

        Next


        ' Columns.Add with only a name makes String columns, so numbers assigned later are stored
        ' as their text form.
        Dim resDT As New DataTable  '存放報表資料庫
        With resDT.Columns 'item
            .Add("acmWordNum")    '文號
            .Add("WorkDepName")   '業務單位
            .Add("BgtDepName")    '預算單位
            .Add("acmMarkDate")   '日期
            .Add("acmNeedDate")   '所需日期
            .Add("FullSubjectName")   '科目(含 業務計畫/出諸資金)
            .Add("PlanName")  '資本(業務)計劃
            .Add("OulName")  '計畫項目
            .Add("acdProdName")  '項目名稱
            .Add("acdProdQry")  '數量
            .Add("acdMoney") '金額
            .Add("acdProdRule") '規格
            .Add("acdProdUnit") '單位
            .Add("acdProdPrice") '單價
            .Add("acdMemo") '備註
            .Add("acmProdFactory") '製造廠商
            .Add("acmProdFactory1")    '製造廠商1
            .Add("acmProdFactory2")    '製造廠商2
            .Add("acdProdMoneyFac")  '廠商總計
            .Add("acdProdMoneyFac1") '廠商金額1
            .Add("acdProdMoneyFac2") '廠商金額2

            .Add("acvPlanCode") '計畫代碼
            .Add("acvOutlayCode") '項目代碼
            .Add("acvOutlayYear")  '分年辦理年期
            .Add("GroupNo") '頁數
            .Add("DataNo") '數量
            .Add("AccKindName") '科目類別
            .Add("DataDate") '製表日期
            .Add("acmMemo") '公文摘要
            .Add("acvPrePayFlag")  '預付費用Flag

        End With

        ' This column list must match resDT's. The same row-filling code below writes into
        ' whichever table the row belongs to, so a column missing from either table would fail at
        ' assignment.
        Dim resDT1 As New DataTable  '存放報表資料庫
        With resDT1.Columns 'item
            .Add("acmWordNum")    '文號
            .Add("WorkDepName")   '業務單位
            .Add("BgtDepName")    '預算單位
            .Add("acmMarkDate")   '日期
            .Add("acmNeedDate")   '所需日期
            .Add("FullSubjectName")   '科目(含 業務計畫/出諸資金)
            .Add("PlanName")  '資本(業務)計劃
            .Add("OulName")  '計畫項目
            .Add("acdProdName")  '項目名稱
            .Add("acdProdQry")  '數量
            .Add("acdMoney") '金額
            .Add("acdProdRule") '規格
            .Add("acdProdUnit") '單位
            .Add("acdProdPrice") '單價
            .Add("acdMemo") '備註
            .Add("acmProdFactory") '製造廠商
            .Add("acmProdFactory1")    '製造廠商1
            .Add("acmProdFactory2")    '製造廠商2
            .Add("acdProdMoneyFac")  '廠商總計
            .Add("acdProdMoneyFac1") '廠商金額1
            .Add("acdProdMoneyFac2") '廠商金額2

            .Add("acvPlanCode") '計畫代碼
            .Add("acvOutlayCode") '項目代碼
            .Add("acvOutlayYear")  '分年辦理年期
            .Add("GroupNo") '頁數
            .Add("DataNo") '數量
            .Add("AccKindName") '科目類別
            .Add("DataDate") '製表日期
            .Add("acmMemo") '公文摘要
            .Add("acvPrePayFlag")  '預付費用Flag

        End With


        ' total runs over all detail rows and is never reset. subtotal is cleared at each page
        ' break. subtotal1 and subtotal2 are never cleared, so each row's factory amounts are
        ' cumulative over the whole report, not per page.
        Dim total As Double = 0     '金額總計
        Dim subtotal As Double = 0     '小計
        Dim subtotal1 As Double = 0     '廠商金額1累計
        Dim subtotal2 As Double = 0     '廠商金額2累計
        ' AccCount is the page number written to GroupNo, starting at 1. ItemSet is the slot
        ' within the current page written to DataNo, and is reset to 0 at each page break.
        Dim AccCount As Integer = 1     '每一公文之總頁數
        Dim ItemSet As Integer = 0     '各項目之編號

        For i As Integer = 0 To DT.Rows.Count - 1
            oulCount = oulCount + 1 '紀錄筆數
            Dim resDR As DataRow  '明細資料欄
            ' Detail rows one to six land in resDT. From the seventh on, they land in resDT1,
            ' where ItemSet restarts at 1.
            If oulCount > maxCount Then
                resDR = resDT1.NewRow()
            Else
                resDR = resDT.NewRow()
            End If


            ' Val yields 0 for an empty cell or for text with no leading number, so blank money
            ' cells add nothing to the totals.
            total = total + Val(DT.Rows(i)("acdMoney") & "") '金額總計
            subtotal = subtotal + Val(DT.Rows(i)("acdMoney") & "") '小計
            subtotal1 = subtotal1 + Val(DT.Rows(i)("acdProdMoneyFac1") & "") '廠商金額1累計
            subtotal2 = subtotal2 + Val(DT.Rows(i)("acdProdMoneyFac2") & "") '廠商金額2累計
            ItemSet = ItemSet + 1
            resDR("GroupNo") = AccCount '紀錄頁數
            resDR("DataNo") = ItemSet '紀錄項目數量
            resDR("acvOutlayYear") = StrAcvOutlayYear    '分年辦理年期
            resDR("acvPrePayFlag") = StrPayFlag '預付費用Flag
            resDR("acmWordNum") = DT.Rows(i)("acmWordNum") '文號
            resDR("WorkDepName") = DT.Rows(i)("WorkDepName")   '業務單位
            resDR("BgtDepName") = DT.Rows(i)("BgtDepName")  '預算單位

            ' The converted date is split on "/" and its first three parts are taken as year,
            ' month and day of the 中華民國 text, so a non-empty result needs at least three parts. A
            ' Nothing or empty result leaves the date blank.
            Dim tmpDate As String = BaseBiz.WDateToCDate(DT.Rows(i)("acmMarkDate") & "")   '日期

            If If(tmpDate, "") <> "" Then
                resDR("acmMarkDate") = "中華民國" & tmpDate.Split("/")(0) & "年" & tmpDate.Split("/")(1) & "月" & tmpDate.Split("/")(2) & "日"
            Else
                resDR("acmMarkDate") = ""
            End If

            ' Carriage returns are removed from the memo and from the item note below. Line feeds
            ' are kept.
            resDR("acmMemo") = DT.Rows(i)("acmMemo").ToString.Replace(vbCr, "") '公文摘要
            resDR("accKindName") = StrAccKindName '科目類別
            resDR("FullSubjectName") = StrAll  '科目

            resDR("acdProdName") = DT.Rows(i)("acdProdName")     '項目名稱
            resDR("acdProdRule") = DT.Rows(i)("acdProdRule")      '規格
            resDR("acdProdQry") = DT.Rows(i)("acdProdQry")       '數量
            resDR("acdProdUnit") = DT.Rows(i)("acdProdUnit")  '單位
            resDR("acdProdPrice") = DT.Rows(i)("acdProdPrice")  '單價
            resDR("acdMoney") = DT.Rows(i)("acdMoney")   '金額
            resDR("acdMemo") = DT.Rows(i)("acdMemo").ToString.Replace(vbCr, "")  '備註

            resDR("acmProdFactory") = DT.Rows(i)("acmProdFactory")   '廠商
            ' The factory text shows the name with the cumulative subtotal1. For example, a
            ' running 12345 prints as the name, a full-width space, then NT$12,345-. With no name
            ' and no positive cumulative amount, only the "1." prefix is written. Factory 2
            ' follows the same rule with subtotal2.
            If (DT.Rows(i)("acmProdFactory1") & "") <> "" Or (subtotal1 > 0) Then
                resDR("acmProdFactory1") = "1." & DT.Rows(i)("acmProdFactory1") & "　NT$" & Format(subtotal1, "#,0") & "-"  '製造廠商
            Else
                resDR("acmProdFactory1") = "1."
            End If
            If (DT.Rows(i)("acmProdFactory2") & "") <> "" Or (subtotal2 > 0) Then
                resDR("acmProdFactory2") = "2." & DT.Rows(i)("acmProdFactory2") & "　NT$" & Format(subtotal2, "#,0") & "-"  '製造廠商
            Else
                resDR("acmProdFactory2") = "2."
            End If

            ' These three columns carry running totals up to and including this row, not this
            ' row's own amounts.
            resDR("acdProdMoneyFac") = total '項目總金額
            resDR("acdProdMoneyFac1") = subtotal1 '項目金額1
            resDR("acdProdMoneyFac2") = subtotal2 '項目金額2

            ' On later pages, a last row closes its page with 小計 at slot 19 and 總計 at slot 20,
            ' after blanks where needed. When more rows follow, the page keeps filling through
            ' slot 19 and then gets 小計 at slot 20.
            If oulCount > maxCount Then
                resDT1.Rows.Add(resDR) '將資料加入表格
                ' Slot 18 closes the page only when this is the last detail row. Otherwise nothing
                ' extra is added and the next row takes slot 19.
                If ItemSet = 18 Then
                    '最後一筆
                    If i = DT.Rows.Count - 1 Then
                        '小計欄
                        resDR = resDT1.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        resDR("DataNo") = ItemSet + 1  '項目編號
                        resDR("acdProdName") = "小計"
                        resDR("acdMoney") = subtotal  '小計
                        resDT1.Rows.Add(resDR) '將資料加入表格

                        '總計欄
                        resDR = resDT1.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        resDR("DataNo") = ItemSet + 2  '項目編號
                        resDR("acdProdName") = "總計"
                        resDR("acdMoney") = total  '總計
                        resDT1.Rows.Add(resDR) '將資料加入表格

                        subtotal = 0  '小計歸0
                        AccCount = AccCount + 1 '頁數編號
                        ItemSet = 0  '項目編號歸0
                    End If
                ElseIf ItemSet = 19 Then
                    '小計欄
                    resDR = resDT1.NewRow()
                    ' Slot 19 always ends the page with 小計 at DataNo 20. For example, the 25th
                    ' detail row overall is the nineteenth row on page two.
                    resDR("GroupNo") = AccCount  '頁數編號
                    resDR("DataNo") = ItemSet + 1  '項目編號
                    resDR("acdProdName") = "小計"
                    resDR("acdMoney") = subtotal  '小計
                    resDT1.Rows.Add(resDR) '將資料加入表格

                    '最後一筆
                    If i = DT.Rows.Count - 1 Then
                        ' When slot 19 is also the last row, the grand total moves to a fresh
                        ' page. That page gets twenty blank rows at DataNo 1 to 20 and then 總計 at
                        ' DataNo 21. AccCount is incremented again after this block.
                        AccCount = AccCount + 1  '頁數編號
                        ItemSet = 0  '項目編號歸0

                        ' j runs from 0 to 19, twenty passes, so ItemSet ends at 20 and 總計 takes
                        ' 21.
                        For j As Integer = 0 To 19  '全頁數量
                            ItemSet = ItemSet + 1

                            '空白欄
                            resDR = resDT1.NewRow()
                            resDR("GroupNo") = AccCount  '頁數編號
                            resDR("DataNo") = j + 1  '項目編號
                            resDR("acdProdName") = ""
                            resDR("acdMoney") = ""
                            resDT1.Rows.Add(resDR) '將資料加入表格
                        Next

                        '總計欄
                        resDR = resDT1.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        resDR("DataNo") = ItemSet + 1  '項目編號
                        resDR("acdProdName") = "總計"
                        resDR("acdMoney") = total  '總計
                        resDT1.Rows.Add(resDR) '將資料加入表格
                    End If

                    ' This reset runs for slot 19 whether or not the row was the last one, so the
                    ' next detail row starts a new page at slot 1.
                    subtotal = 0  '小計歸0
                    AccCount = AccCount + 1  '頁數編號
                    ItemSet = 0  '項目編號歸0
                Else
                    '最後一筆
                    If i = DT.Rows.Count - 1 Then

                        ' Blanks fill the slots after the last item through 18. When ItemSet
                        ' reaches 19 the loop exits before adding a row, which leaves 19 for 小計.
                        ' Example: 10 detail rows put rows 7 to 10 in slots 1 to 4, blanks in 5 to
                        ' 18, 小計 at 19 and 總計 at 20.
                        For j As Integer = 0 To 18  '全頁數量
                            ItemSet = ItemSet + 1
                            If ItemSet = 19 Then
                                Exit For
                            End If

                            '空白欄
                            resDR = resDT1.NewRow()
                            resDR("GroupNo") = AccCount  '頁數編號
                            resDR("DataNo") = ItemSet  '項目編號
                            resDR("acdProdName") = ""
                            resDR("acdMoney") = ""
                            resDT1.Rows.Add(resDR) '將資料加入表格
                        Next

                        '小計欄
                        resDR = resDT1.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        resDR("DataNo") = ItemSet  '項目編號
                        resDR("acdProdName") = "小計"
                        resDR("acdMoney") = subtotal  '小計
                        resDT1.Rows.Add(resDR) '將資料加入表格

                        '總計欄
                        resDR = resDT1.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        resDR("DataNo") = ItemSet + 1  '項目編號
                        resDR("acdProdName") = "總計"
                        resDR("acdMoney") = total  '總計
                        resDT1.Rows.Add(resDR) '將資料加入表格

                        subtotal = 0  '小計歸0
                        AccCount = AccCount + 1  '頁數編號
                        ItemSet = 0  '項目編號歸0
                    End If

                End If
            Else

                ' Page one has fixed slots: items take DataNo 1 to 6 and slot 7 holds the closing
                ' line.
                resDT.Rows.Add(resDR) '將資料加入表格
                ' After six items the first page closes with 小計 at DataNo 7. When DT has exactly
                ' six rows, 總計 is written at DataNo 7 instead.
                If oulCount = maxCount AndAlso i <> DT.Rows.Count - 1 Then
                    resDR = resDT.NewRow()
                    resDR("GroupNo") = AccCount  '頁數編號
                    resDR("DataNo") = ItemSet + 1  '項目編號
                    resDR("acdProdName") = "小計"
                    resDR("acdMoney") = subtotal  '小計
                    resDT.Rows.Add(resDR) '將資料加入表格
                    subtotal = 0  '小計歸0
                    AccCount = AccCount + 1  '頁數編號
                    ItemSet = 0  '項目編號歸0
                Else

                    '最後一筆
                    If i = DT.Rows.Count - 1 Then
                        ' This branch runs only when DT has at most six rows. Blanks fill the
                        ' slots after the last item up to 6, and the exit leaves ItemSet at 7 for
                        ' 總計. Example: three rows give items in slots 1 to 3, blanks in 4 to 6 and
                        ' 總計 at 7.
                        For j As Integer = ItemSet + 1 To 7
                            ItemSet = ItemSet + 1
                            If ItemSet = 7 Then
                                Exit For
                            End If

                            '空白欄
                            resDR = resDT.NewRow()
                            resDR("GroupNo") = AccCount  '頁數編號
                            resDR("DataNo") = ItemSet  '項目編號
                            resDR("acdProdName") = ""
                            resDR("acdMoney") = ""
                            resDT.Rows.Add(resDR) '將資料加入表格
                        Next


                        '總計欄
                        resDR = resDT.NewRow()
                        resDR("GroupNo") = AccCount  '頁數編號
                        ' ItemSet is 7 here in every case, because the loop above always exits on
                        ' reaching 7.
                        resDR("DataNo") = ItemSet  '項目編號
                        resDR("acdProdName") = "總計"
                        ' No page break has happened before this point, so subtotal still equals
                        ' total when 總計 is written.
                        resDR("acdMoney") = subtotal  '總計
                        resDT.Rows.Add(resDR) '將資料加入表格

                        subtotal = 0  '小計歸0
                        AccCount = AccCount + 1  '頁數編號
                        ItemSet = 0  '項目編號歸0
                    End If
                End If
            End If
        Next


        ' Callers read page one under the key DT and every later page under the key DT1.
        Dim SL As New SortedList '新增SortedList
        SL.Add("DT", resDT) '回傳值放入SortedList
        SL.Add("DT1", resDT1) '回傳值放入SortedList
        Return SL

    End Function

#End Region


End Class
