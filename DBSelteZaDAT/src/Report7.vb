' Builds the rows of a subsidy report as one DataTable: category header rows, detail rows, "小計"
' rows per pay-name group, a "年總計" row per outlay year and a final "總計" row, each with a DataNo
' key whose string order encodes the layout. ShowRpt07 loads the category tree for the report year
' and the detail rows (LoadDataSetRpt07 running the text from GetDataSql). It then walks the tree
' by descending code, calling SaveData for leaf categories and InsertSubTotal for parents, so each
' parent can sum the header rows its children already wrote. SaveData and InsertSubTotal add
' top-level sums into class fields that ShowRpt07 clears and reads back, so one instance should
' run one report at a time. GetAllMemoDT and UpdateCodReportMemo join the year's memo entries into
' one note text; UpdateCodReportMemo stores it in codReportMemo, where the report SQL reads it as
' FootMemo.
Imports ToolsFun
Imports ToolsFun.StrFun
Public Class Report7
    ''' <summary>
    ''' Grand totals across every year pass. ShowRpt07 clears them, level-one SaveData and
    ''' InsertSubTotal calls add to them, and the final "總計" row reads them.
    ''' </summary>
    Private dblMyTotalPay, dblMyTotalRealPay, dblMyTotalTempPay, dblMyTotalKeep, dblMyTotalAll, dblMyTotalReturn As Double
    ''' <summary>
    ''' Totals for the year now being walked. ShowRpt07 clears them before each year pass and copies
    ''' them into that year's "年總計" row.
    ''' </summary>
    Private dblMyTotalYearPay, dblMyTotalRealYearPay, dblMyTotalTempYearPay, dblMyTotalYearKeep, dblMyTotalYearAll, dblMyTotalYearReturn As Double
    Public Function ShowRpt07(Optional parAcmYear As Integer = 0, Optional parBDate As String = vbNullString, Optional parEDate As String = vbNullString,
                              Optional parOulCode As String = vbNullString, Optional parOulYear As Integer = 0, Optional parAcmWordNum As String = vbNullString,
                              Optional parAcmBgtDepCode As String = vbNullString, Optional parAcmWorkDepCode As String = vbNullString,
                              Optional parPlanCode As String = vbNullString, Optional parMoneyKind As String = vbNullString,
                              Optional parPayName As String = vbNullString, Optional parPassFlag As String = vbNullString, Optional parAcmWorkUserNo As String = vbNullString) As DataTable
        ' Every column is added without a type, so each holds strings. Amounts written later are
        ' stored as text, which is why InsertSubTotal reads them back through Val. SaveData,
        ' InsertSubTotal and the total rows below all write by these exact names.
        Dim myDT As New DataTable
        Dim myDRTotal As DataRow
        myDT.Columns.Add("DataNo")
        myDT.Columns.Add("DataDate")
        myDT.Columns.Add("OulName")
        myDT.Columns.Add("Memo")
        myDT.Columns.Add("PlanName")
        myDT.Columns.Add("Pay")
        myDT.Columns.Add("RealPay")
        myDT.Columns.Add("TempPay")
        myDT.Columns.Add("KeepMoney")
        myDT.Columns.Add("TotalMoney")
        myDT.Columns.Add("ReturnMoney")
        myDT.Columns.Add("MarkDate")
        myDT.Columns.Add("ReturnDate")
        myDT.Columns.Add("acmWordNum")
        myDT.Columns.Add("WorkDepName")
        myDT.Columns.Add("subsidy_y")
        myDT.Columns.Add("subsidy_n")
        myDT.Columns.Add("finish_y")
        myDT.Columns.Add("finish_n")
        myDT.Columns.Add("bgt_y")
        myDT.Columns.Add("bgt_n")
        myDT.Columns.Add("unfinishmemo")
        myDT.Columns.Add("check_y")
        myDT.Columns.Add("check_n")
        myDT.Columns.Add("Memo1")
        myDT.Columns.Add("ColorVal")
        myDT.Columns.Add("FootMemo")
        myDT.Columns.Add("oulYear")
        myDT.Columns.Add("acmSubsidyCode")
        ' SaveData and InsertSubTotal add into these class fields. Clearing them here keeps a
        ' second call on the same instance from starting with the previous report's sums.
        dblMyTotalPay = 0
        dblMyTotalRealPay = 0
        dblMyTotalTempPay = 0
        dblMyTotalKeep = 0
        dblMyTotalAll = 0
        dblMyTotalReturn = 0
        Dim myBll As New VelneMex.DAT.BLLSubsidy

        '製作目錄
        Dim strSql As String = "  Select    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
                               "       ,(Select TOP 1 SubCatCode From codSubsidyCatName S   " & vbCrLf & _
                               "                           Where S.codCodeVer = codCodeVer   " & vbCrLf & _
                               "                               And S.subcatcode LIKE subcatcode + '_%') AS EndLevelCode " & vbCrLf

        ' Loads the category tree for code version parAcmYear. EndLevelCode is the highest code
        ' that begins with this row's code plus at least one more character; the '_%' pattern
        ' keeps a row from matching itself. Only its emptiness is used below, where it marks a
        ' leaf. Descending code order puts children such as 0601 before their parent 06.
        Dim dtOCatalog As DataTable = MSDBFun.GetDbTable(" Select    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
                               "           ,(Select TOP 1 SubCatCode From codSubsidyCatName S  " & vbCrLf & _
                               "                   Where(S.codCodeVer = a.codCodeVer) " & vbCrLf & _
                               "                           And s.subcatcode LIKE  a.subcatcode + '_%' order by subcatcode desc) AS EndLevelCode  " & vbCrLf & _
                               "   FROM codSubsidyCatName a where(codcodever =  " & parAcmYear & " )  " & vbCrLf & _
                               "   Order By a.SubCatCode Desc " & vbCrLf)
        Dim dsRead As DataTable
        ' Without an outlay code the load still gets the prefix "04". LoadDataSetRpt07 appends "%"
        ' to it, turning it into acvOutlayCode LIKE '04%'. A caller's code is matched as a prefix
        ' in the same way.
        If parOulCode <> vbNullString Then
            dsRead = LoadDataSetRpt07(parAcmYear, parBDate, parEDate, parOulCode, parOulYear,
                                      parAcmWorkDepCode, parAcmBgtDepCode, parAcmWordNum,
                                      parPlanCode, parMoneyKind, parPayName, parPassFlag, parAcmWorkUserNo)
        Else
            dsRead = LoadDataSetRpt07(parAcmYear, parBDate, parEDate, "04", parOulYear,
                                      parAcmWorkDepCode, parAcmBgtDepCode, parAcmWordNum,
                                      parPlanCode, parMoneyKind, parPayName, parPassFlag, parAcmWorkUserNo)
        End If

        ' Gathers the outlay years present in the data. Each year gets its own pass over the whole
        ' category tree, because SaveData and InsertSubTotal filter to one year at a time.
        Dim dtYear As DataTable = (New Base.BIZ.DataSetHelper).SelectDistinct(dsRead.TableName, dsRead, "acvOutlayYear")
        ' Ascending order makes the last view row the highest year. That year is processed first,
        ' with empty categories included. The other years follow, lowest first.
        dtYear.DefaultView.Sort = " acvOutlayYear "
        Dim intColorValue As Integer
        ' With no data rows the year passes are skipped. The table then holds only the grand total
        ' row, with zero sums and no FootMemo.
        If dtYear.DefaultView.Count > 0 Then
            ' Only level-one categories fill the year totals, and their sums already include their
            ' children's. Each amount is therefore counted once.
            dblMyTotalYearPay = 0
            dblMyTotalRealYearPay = 0
            dblMyTotalTempYearPay = 0
            dblMyTotalYearKeep = 0
            dblMyTotalYearAll = 0
            dblMyTotalYearReturn = 0
            Dim intJ As Integer
            Dim intK As Integer

            ' Thanks to the descending code order, by the time InsertSubTotal runs for a parent,
            ' its children's header rows are already in myDT to be summed.
            For intJ = 0 To dtOCatalog.Rows.Count - 1
                ' Levels 1, 2 and 3 each get their own ColorVal. Any other level keeps the
                ' previous row's value, or 0 on the first row.
                Select Case dtOCatalog.Rows(intJ).Item("SubCatLevel")
                    Case 1
                        intColorValue = &HF '白色
                    Case 2
                        intColorValue = &H24
                    Case 3
                        intColorValue = &H28
                End Select
                ' A category with no deeper codes gets its data rows from SaveData; a null
                ' EndLevelCode becomes "" through & "". Any other category gets one summing row
                ' from InsertSubTotal. Both receive the highest year and a total flag that is True
                ' only at level 1. Both also get a six-character DataNo segment: the code padded
                ' with zeros and cut to six, e.g. "06" → "060000", "0601" → "060100". The final
                ' True asks for a header row even when the category has no data.
                If (dtOCatalog.Rows(intJ).Item("EndLevelCode") & "") = "" Then
                    '存入排序三項次
                    myDT = SaveData(dsRead, "", myDT,
                                    dtOCatalog.Rows(intJ).Item("SubCatCode"),
                                    dtOCatalog.Rows(intJ).Item("SubCatName"),
                                    IIf(dtOCatalog.Rows(intJ).Item("SubCatLevel") = 1, True, False),
                                    intColorValue, dtYear.DefaultView(dtYear.DefaultView.Count - 1).Item("acvOutlayYear"), parAcmYear,
                                    Left(dtOCatalog.Rows(intJ).Item("SubCatCode") & "0000", 6), True)
                Else
                    '存入排序五科目的小計
                    myDT = InsertSubTotal(Left(dtOCatalog.Rows(intJ).Item("SubCatCode") & "0000", 6), myDT,
                                          dtOCatalog.Rows(intJ).Item("SubCatCode"),
                                          dtOCatalog.Rows(intJ).Item("SubCatName"),
                                          IIf(dtOCatalog.Rows(intJ).Item("SubCatLevel") = 1, True, False),
                                          intColorValue, dtYear.DefaultView(dtYear.DefaultView.Count - 1).Item("acvOutlayYear"), parAcmYear, True)
                End If
            Next
            '存入排序八年度的總計
            myDRTotal = myDT.NewRow
            ' The key is a three-character prefix plus ten "z" characters. Under a string sort on
            ' DataNo it therefore follows every key with that prefix, since those continue with
            ' digits. The prefix comes from the parOulYear argument: "000" when it equals
            ' parAcmYear, otherwise its value padded to three digits, e.g. 5 → "005", 112 → "112".
            myDRTotal("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & _
                                  "zzzzzzzzzz"
            ' Copies the DataDate text of whatever row sits at index 0. SaveData and
            ' InsertSubTotal insert at the top, so this is the most recently written header. The
            ' working-year text is used only when the table is still empty.
            If myDT.Rows.Count > 0 Then
                myDRTotal("DataDate") = myDT.Rows(0).Item("DataDate")
            Else
                myDRTotal("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
            End If
            ' Labels the row with the highest year followed by "年總計".
            myDRTotal("OulName") = dtYear.DefaultView(dtYear.DefaultView.Count - 1).Item("acvOutlayYear") & "年總計"
            ' These sums hold only what this pass's level-one calls added.
            myDRTotal("Pay") = dblMyTotalYearPay
            myDRTotal("RealPay") = dblMyTotalRealYearPay
            myDRTotal("TempPay") = dblMyTotalTempYearPay
            myDRTotal("KeepMoney") = dblMyTotalYearKeep
            myDRTotal("TotalMoney") = dblMyTotalYearAll
            myDRTotal("ReturnMoney") = dblMyTotalYearReturn
            ' Same ColorVal as level-one category rows.
            myDRTotal("ColorVal") = &HF
            ' dtYear has rows, and they come from dsRead, so dsRead has a first row to take the
            ' footnote from. Rows is read rather than DefaultView, because SaveData leaves that
            ' view filtered to its last category.
            myDRTotal("FootMemo") = dsRead.Rows(0).Item("FootMemo")
            myDT.Rows.Add(myDRTotal)

            ' Each remaining year, lowest first, goes through the same steps: reset the year sums,
            ' walk the tree for that year, then close with its own year total row.
            If dtYear.DefaultView.Count > 1 Then
                For intK = 0 To dtYear.DefaultView.Count - 2
                    dblMyTotalYearPay = 0
                    dblMyTotalRealYearPay = 0
                    dblMyTotalTempYearPay = 0
                    dblMyTotalYearKeep = 0
                    dblMyTotalYearAll = 0
                    dblMyTotalYearReturn = 0

                    intJ = 0
                    intColorValue = 0

                    ' Same traversal, but for the year at intK and with the final argument False,
                    ' so categories without data in that year add no header row. Level-one calls
                    ' still add into the grand total fields, which therefore span all years.
                    For intJ = 0 To dtOCatalog.Rows.Count - 1
                        Select Case dtOCatalog.Rows(intJ).Item("SubCatLevel")
                            Case 1
                                intColorValue = &HF
                            Case 2
                                intColorValue = &H24
                            Case 3
                                intColorValue = &H28
                        End Select
                        If (dtOCatalog.Rows(intJ).Item("EndLevelCode") & "") = "" Then
                            myDT = SaveData(dsRead, "", myDT,
                                            dtOCatalog.Rows(intJ).Item("SubCatCode"),
                                            dtOCatalog.Rows(intJ).Item("SubCatName"),
                                            IIf(dtOCatalog.Rows(intJ).Item("SubCatLevel") = 1, True, False),
                                            intColorValue, dtYear.DefaultView(intK).Item("acvOutlayYear"), parAcmYear,
                                            Left(dtOCatalog.Rows(intJ).Item("SubCatCode") & "0000", 6), False)
                        Else
                            myDT = InsertSubTotal(Left(dtOCatalog.Rows(intJ).Item("SubCatCode") & "0000", 6), myDT,
                                                  dtOCatalog.Rows(intJ).Item("SubCatCode"),
                                                  dtOCatalog.Rows(intJ).Item("SubCatName"),
                                                  IIf(dtOCatalog.Rows(intJ).Item("SubCatLevel") = 1, True, False),
                                                  intColorValue, dtYear.DefaultView(intK).Item("acvOutlayYear"), parAcmYear, False)
                        End If
                    Next
                    myDRTotal = myDT.NewRow
                    ' Here the prefix comes from the year being totalled: "000" when it equals
                    ' parAcmYear, otherwise the year padded to three digits.
                    myDRTotal("DataNo") = IIf(dtYear.DefaultView(intK).Item("acvOutlayYear") = parAcmYear, "000", Format(Val(dtYear.DefaultView(intK).Item("acvOutlayYear") & ""), "00#")) & _
                                          "zzzzzzzzzz"
                    If myDT.Rows.Count > 0 Then
                        myDRTotal("DataDate") = myDT.Rows(0).Item("DataDate")
                    Else
                        myDRTotal("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                    End If
                    myDRTotal("OulName") = dtYear.DefaultView(intK).Item("acvOutlayYear") & "年總計"
                    myDRTotal("Pay") = dblMyTotalYearPay
                    myDRTotal("RealPay") = dblMyTotalRealYearPay
                    myDRTotal("TempPay") = dblMyTotalTempYearPay
                    myDRTotal("KeepMoney") = dblMyTotalYearKeep
                    myDRTotal("TotalMoney") = dblMyTotalYearAll
                    myDRTotal("ReturnMoney") = dblMyTotalYearReturn
                    myDRTotal("ColorVal") = &HF
                    ' The footnote still comes from dsRead's first row, whatever the year.
                    myDRTotal("FootMemo") = dsRead.Rows(0).Item("FootMemo")
                    myDT.Rows.Add(myDRTotal)
                Next
            End If
        End If
        '存入排序十一總計
        myDRTotal = myDT.NewRow
        ' Twelve "z" characters with no digit prefix. Under a string sort on DataNo this key
        ' follows every year total and every other key.
        myDRTotal("DataNo") = "zzzzzzzzzzzz"
        If myDT.Rows.Count > 0 Then
            myDRTotal("DataDate") = myDT.Rows(0).Item("DataDate")
        Else
            myDRTotal("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
        End If
        ' The grand total covers every level-one category of every year pass, because only flagged
        ' calls add to these fields.
        myDRTotal("OulName") = "總計"
        myDRTotal("Pay") = dblMyTotalPay
        myDRTotal("RealPay") = dblMyTotalRealPay
        myDRTotal("TempPay") = dblMyTotalTempPay
        myDRTotal("KeepMoney") = dblMyTotalKeep
        myDRTotal("TotalMoney") = dblMyTotalAll
        myDRTotal("ReturnMoney") = dblMyTotalReturn
        myDRTotal("ColorVal") = &HF
        ' When the query returned nothing, there is no footnote to copy and FootMemo stays empty.
        If dsRead.Rows.Count > 0 Then
            myDRTotal("FootMemo") = dsRead.Rows(0).Item("FootMemo")
        End If
        myDT.Rows.Add(myDRTotal)
        Return myDT
    End Function

    ''' <summary>
    ''' Writes one category's rows for one year into parAimDT. These are a detail row per source
    ''' row, a "小計" row whenever the pay name or year changes and after the last row, and a header
    ''' row carrying the category sums and code. parDT's DefaultView is filtered and sorted here and
    ''' left that way, and its acmPayName values are rewritten in place. parTotalFlag adds the
    ''' category sums to the class year and grand totals.
    ''' </summary>
    Public Function SaveData(ByVal parDT As DataTable, ByVal parOulCode As String, ByRef parAimDT As DataTable, ByVal parCatalogNo As String, ByVal parCatalogName As String,
                             Optional ByVal parTotalFlag As Boolean = False, Optional ByVal parColorValue As String = vbNullString,
                             Optional parOulYear As Integer = 0, Optional ByVal parAcmYear As Integer = 0,
                             Optional ByVal parDataNo As String = vbNullString, Optional ByVal parAddZeroDataFlag As Boolean = False) As DataTable
        Dim mydr As DataRow
        Dim i As Integer
        Dim strFilter As String
        ' Three sets of running sums are kept. dblMoney and its siblings cover the current
        ' pay-name group, the dblYear set covers the current outlay year, and the dblSubtotal set
        ' covers the whole category, feeding the header row and the class totals.
        Dim dblSubtotalMoney, dblSubtotalKeepMoney, dblSubtotalRealMoney, dblSubtotalTempMoney, dblSubtotalReturnMoney, dblSubtotalAll As Double
        Dim dblMoney As Double = 0
        Dim dblRealMoney As Double = 0
        Dim dblTempMoney As Double = 0
        Dim dblKeepMoney As Double = 0
        Dim dblTotalMoney As Double = 0
        Dim dblReturnMoney As Double = 0
        Dim dblYearMoney As Double = 0
        Dim dblYearRealMoney As Double = 0
        Dim dblYearTempMoney As Double = 0
        Dim dblYearKeepMoney As Double = 0
        Dim dblYearTotalMoney As Double = 0
        Dim dblYearReturnMoney As Double = 0
        Dim strYear As String = vbNullString
        ' Matches the category code exactly. A null acmSubsidyCode is treated as "", so uncoded
        ' rows never match a real category.
        strFilter = "  IsNull(acmSubsidyCode,'') =  '" & parCatalogNo & "'"

        ' A positive parOulYear narrows the rows to that outlay year. With 0, every year of the
        ' category is walked, and the year-change branch below separates them.
        If parOulYear > 0 Then
            strFilter = strFilter & " And acvOutlayYear =" & parOulYear
        End If

        Dim intDataNo As Integer
        ' The RowFilter and Sort set on parDT.DefaultView stay in place after the call, for every
        ' reader of that view.
        With parDT.DefaultView
            .RowFilter = strFilter
            ' Sorting by year descending, then pay name, keeps each pay name's rows contiguous
            ' within a year. The group-change test below depends on that.
            .Sort = " acvOutlayYear Desc, AcmPayName, acvPlanCode, 摘要 "
            Dim strPayName As String = ""
            dblYearMoney = 0
            dblYearRealMoney = 0
            dblYearTempMoney = 0
            dblYearKeepMoney = 0
            dblYearTotalMoney = 0
            dblYearReturnMoney = 0
            Dim strOulName As String = ""
            ' With no matching rows the loop is skipped, though the header row below may still be
            ' written with zeros.
            If parDT.DefaultView.Count > 0 Then
                For i = 0 To .Count - 1
                    '為新的一年
                    If strYear <> .Item(i)("acvOutlayYear") & "" AndAlso i > 0 Then
                        '先塞入上一年度小計
                        mydr = parAimDT.NewRow
                        intDataNo = intDataNo + 1
                        ' Detail and subtotal keys are: prefix, six-character category segment,
                        ' then a running number padded to three digits. intDataNo is raised before
                        ' use and then formatted with +1, so a call's first row gets "002". For
                        ' example, prefix "000" and segment "060100" give "000060100002". Past 999
                        ' the number takes four digits and the key gains a character.
                        mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                        If .Count > 0 Then
                            ' The date text is built from the first filtered row's acmYear through
                            ' WNumToCNum, wrapped in "中華民國" and "年度".
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                        Else
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                        End If
                        ' strOulName is never set to anything but "", so the label is just "小計".
                        mydr("OulName") = strOulName & "小計"
                        mydr("FootMemo") = .Item(0)("FootMemo")
                        mydr("Pay") = dblMoney
                        mydr("RealPay") = dblRealMoney
                        mydr("TempPay") = dblTempMoney
                        mydr("KeepMoney") = dblKeepMoney
                        mydr("TotalMoney") = dblTotalMoney
                        mydr("ReturnMoney") = dblReturnMoney
                        mydr("oulYear") = .Item(0)("acvOutlayYear")
                        parAimDT.Rows.Add(mydr)
                        ' Only the group sums restart here; the year and category sums carry on.
                        dblMoney = 0
                        dblRealMoney = 0
                        dblTempMoney = 0
                        dblKeepMoney = 0
                        dblTotalMoney = 0
                        dblReturnMoney = 0

                        ' Recording the new row's pay name here keeps the pay-name test below from
                        ' emitting a second, empty subtotal for the same row.
                        strPayName = .Item(i)("acmPayName") & ""

                        '存入表頭
                        mydr = parAimDT.NewRow
                        intDataNo = intDataNo + 1
                        mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                        If .Count > 0 Then
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                        Else
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                        End If
                        mydr("OulName") = strYear & "年度合計"
                        mydr("Pay") = dblYearMoney
                        mydr("RealPay") = dblYearRealMoney
                        mydr("TempPay") = dblYearTempMoney
                        mydr("KeepMoney") = dblYearKeepMoney
                        mydr("TotalMoney") = dblYearTotalMoney
                        mydr("ReturnMoney") = dblYearReturnMoney
                        If parDT.Rows.Count > 0 Then
                            mydr("FootMemo") = parDT.Rows(0).Item("FootMemo")
                        End If
                        mydr("oulYear") = .Item(i)("acvOutlayYear")
                        ' strYear moves to the new year and the year sums restart, so the new
                        ' year's sums exclude the previous year's.
                        strYear = .Item(i)("acvOutlayYear")
                        '清空
                        dblYearMoney = 0
                        dblYearRealMoney = 0
                        dblYearTempMoney = 0
                        dblYearKeepMoney = 0
                        dblYearTotalMoney = 0
                        dblYearReturnMoney = 0
                    Else
                        ' First row, or same year: only the year text is refreshed.
                        strYear = .Item(i)("acvOutlayYear") & ""
                    End If
                    ' Writes the pay name back into parDT with strOulName ("" here) in front.
                    ' Through & "", a DBNull pay name becomes an empty string in the source row.
                    .Item(i)("acmPayName") = strOulName & .Item(i)("acmPayName") & ""
                    ' After the first row, a pay name that differs from the previous one closes
                    ' that group. A "小計" row with the group sums is added, and the next group
                    ' starts from zero.
                    If (strPayName <> .Item(i)("acmPayName") & "") And i > 0 Then
                        '科目換了，先存小計
                        mydr = parAimDT.NewRow
                        intDataNo = intDataNo + 1
                        mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                        If .Count > 0 Then
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                        Else
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                        End If
                        mydr("OulName") = strOulName & "小計"
                        mydr("FootMemo") = .Item(0)("FootMemo")
                        mydr("Pay") = dblMoney
                        mydr("RealPay") = dblRealMoney
                        mydr("TempPay") = dblTempMoney
                        mydr("KeepMoney") = dblKeepMoney
                        mydr("TotalMoney") = dblTotalMoney
                        mydr("ReturnMoney") = dblReturnMoney
                        mydr("oulYear") = .Item(0)("acvOutlayYear")
                        parAimDT.Rows.Add(mydr)
                        dblMoney = 0
                        dblRealMoney = 0
                        dblTempMoney = 0
                        dblKeepMoney = 0
                        dblTotalMoney = 0
                        dblReturnMoney = 0

                        '記一下科目
                        strPayName = .Item(i)("acmPayName") & ""
                    Else
                        ' First row or same pay name: the name is kept for the next comparison.
                        strPayName = .Item(i)("acmPayName") & ""
                    End If
                    ' Val turns the "" produced from DBNull & "" into 0, so missing amounts add
                    ' nothing. Each source row feeds all three sets of sums.
                    dblMoney = dblMoney + Val(.Item(i)("已撥數") & "")
                    dblRealMoney = dblRealMoney + Val(.Item(i)("實支金額") & "")
                    dblTempMoney = dblTempMoney + Val(.Item(i)("暫付金額") & "")
                    dblKeepMoney = dblKeepMoney + Val(.Item(i)("保留金額") & "")
                    ' The total is disbursed plus reserved, e.g. 已撥數 300 and 保留金額 200 add 500.
                    dblTotalMoney = dblTotalMoney + Val(.Item(i)("已撥數") & "") + Val(.Item(i)("保留金額") & "")
                    dblReturnMoney = dblReturnMoney + Val(.Item(i)("繳回款") & "")

                    dblYearMoney = dblYearMoney + Val(.Item(i)("已撥數") & "")
                    dblYearRealMoney = dblYearRealMoney + Val(.Item(i)("實支金額") & "")
                    dblYearTempMoney = dblYearTempMoney + Val(.Item(i)("暫付金額") & "")
                    dblYearKeepMoney = dblYearKeepMoney + Val(.Item(i)("保留金額") & "")
                    dblYearTotalMoney = dblYearTotalMoney + Val(.Item(i)("已撥數") & "") + Val(.Item(i)("保留金額") & "")
                    dblYearReturnMoney = dblYearReturnMoney + Val(.Item(i)("繳回款") & "")

                    dblSubtotalMoney = dblSubtotalMoney + Val(.Item(i)("已撥數") & "")
                    dblSubtotalRealMoney = dblSubtotalRealMoney + Val(.Item(i)("實支金額") & "")
                    dblSubtotalTempMoney = dblSubtotalTempMoney + Val(.Item(i)("暫付金額") & "")
                    dblSubtotalKeepMoney = dblSubtotalKeepMoney + Val(.Item(i)("保留金額") & "")
                    dblSubtotalAll = dblSubtotalAll + Val(.Item(i)("已撥數") & "") + Val(.Item(i)("保留金額") & "")
                    dblSubtotalReturnMoney = dblSubtotalReturnMoney + Val(.Item(i)("繳回款") & "")

                    mydr = parAimDT.NewRow
                    intDataNo = intDataNo + 1
                    mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                    ' Unlike the subtotal rows, the detail row takes its date from its own
                    ' acmYear.
                    mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(i)("acmYear")) & "年度"
                    If IsDBNull(.Item(i)("acmPayName")) Then
                        mydr("OulName") = ""
                    Else
                        mydr("OulName") = .Item(i)("acmPayName") & ""
                    End If
                    mydr("Memo") = .Item(i)("摘要")
                    mydr("PlanName") = .Item(i)("工作計畫")
                    mydr("Pay") = Val(.Item(i)("已撥數") & "")
                    mydr("RealPay") = Val(.Item(i)("實支金額") & "")
                    mydr("TempPay") = Val(.Item(i)("暫付金額") & "")
                    ' KeepMoney is copied without Val, so a null 保留金額 stays null in this column.
                    ' TotalMoney below reads it through & "" and Val and counts it as 0: Pay 300
                    ' with a null KeepMoney gives TotalMoney 300.
                    mydr("KeepMoney") = .Item(i)("保留金額")
                    mydr("TotalMoney") = Val(mydr("Pay") & "") + Val(mydr("KeepMoney") & "")
                    mydr("ReturnMoney") = Val(.Item(i)("繳回款") & "")
                    mydr("MarkDate") = .Item(i)("acmMarkDate")
                    mydr("ReturnDate") = .Item(i)("繳回日期")
                    mydr("FootMemo") = .Item(i)("FootMemo")
                    mydr("acmWordNum") = .Item(i)("acmWordNum") & ""
                    mydr("WorkDepName") = .Item(i)("WorkDepName") & ""
                    mydr("oulYear") = .Item(i)("acvOutlayYear")
                    ' When the source leaves both subsidy marks empty, the row defaults to "V" in
                    ' subsidy_y. A value in either column is copied as it is.
                    If .Item(i)("subsidy_y") & "" = "" AndAlso .Item(i)("subsidy_n") & "" = "" Then
                        mydr("subsidy_y") = "V"
                        mydr("subsidy_n") = ""
                    Else
                        mydr("subsidy_y") = .Item(i)("subsidy_y")
                        mydr("subsidy_n") = .Item(i)("subsidy_n")
                    End If
                    ' Finish marks follow the same rule: both empty puts "V" in finish_y.
                    If .Item(i)("finish_y") & "" = "" AndAlso .Item(i)("finish_n") & "" = "" Then
                        mydr("finish_y") = "V"
                        mydr("finish_n") = ""
                    Else
                        mydr("finish_y") = .Item(i)("finish_y")
                        mydr("finish_n") = .Item(i)("finish_n")
                    End If
                    ' A bgt_y of "-1" blanks both budget marks. When both are empty, the "V" goes
                    ' into bgt_n, opposite to the subsidy and finish defaults. Otherwise both are
                    ' copied.
                    If .Item(i)("bgt_y") & "" = "-1" Then
                        mydr("bgt_y") = ""
                        mydr("bgt_n") = ""
                    ElseIf .Item(i)("bgt_y") & "" = "" AndAlso .Item(i)("bgt_n") & "" = "" Then
                        mydr("bgt_y") = ""
                        mydr("bgt_n") = "V"
                    Else
                        mydr("bgt_y") = .Item(i)("bgt_y")
                        mydr("bgt_n") = .Item(i)("bgt_n")
                    End If
                    mydr("unfinishmemo") = .Item(i)("unfinishmemo")
                    ' check handles "-1" like bgt, but when both are empty the default "V" goes
                    ' into check_y.
                    If .Item(i)("check_y") & "" = "-1" Then
                        mydr("check_y") = ""
                        mydr("check_n") = ""
                    ElseIf .Item(i)("check_y") & "" = "" AndAlso .Item(i)("check_n") & "" = "" Then
                        mydr("check_y") = "V"
                        mydr("check_n") = ""
                    Else
                        mydr("check_y") = .Item(i)("check_y")
                        mydr("check_n") = .Item(i)("check_n")
                    End If
                    mydr("Memo1") = .Item(i)("Memo1")
                    ' Detail rows go to the top of the table, so physical row order does not
                    ' follow the report layout; the DataNo keys carry that order.
                    parAimDT.Rows.InsertAt(mydr, 0)
                    ' After the last source row the open group is closed with its "小計" row, since
                    ' no later pay-name change would close it.
                    If i = .Count - 1 Then
                        mydr = parAimDT.NewRow
                        intDataNo = intDataNo + 1
                        mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                        If .Count > 0 Then
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                        Else
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                        End If
                        mydr("OulName") = strOulName & "小計"
                        mydr("Pay") = dblMoney
                        mydr("RealPay") = dblRealMoney
                        mydr("TempPay") = dblTempMoney
                        mydr("KeepMoney") = dblKeepMoney
                        mydr("TotalMoney") = dblTotalMoney
                        mydr("ReturnMoney") = dblReturnMoney
                        mydr("FootMemo") = .Item(i)("FootMemo")
                        mydr("oulYear") = .Item(i)("acvOutlayYear")
                        parAimDT.Rows.Add(mydr)

                        dblMoney = 0
                        dblRealMoney = 0
                        dblTempMoney = 0
                        dblKeepMoney = 0
                        dblTotalMoney = 0
                        dblReturnMoney = 0

                        strPayName = .Item(i)("acmPayName") & ""

                        '存入表頭
                        mydr = parAimDT.NewRow
                        intDataNo = intDataNo + 1
                        mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & Format(intDataNo + 1, "00#")
                        If .Count > 0 Then
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                        Else
                            mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                        End If
                        mydr("OulName") = strYear & "年度合計"
                        mydr("Pay") = dblYearMoney
                        mydr("RealPay") = dblYearRealMoney
                        mydr("TempPay") = dblYearTempMoney
                        mydr("KeepMoney") = dblYearKeepMoney
                        mydr("TotalMoney") = dblYearTotalMoney
                        mydr("ReturnMoney") = dblYearReturnMoney
                        If parDT.Rows.Count > 0 Then
                            mydr("FootMemo") = parDT.Rows(0).Item("FootMemo")
                        End If
                        mydr("oulYear") = strYear
                    End If
                Next

            End If

            ' The header row is written when the category had rows, or when the caller asks for it
            ' anyway (the highest-year pass does). With no rows, all its amounts are 0.
            If parAddZeroDataFlag OrElse .Count > 0 Then
                mydr = parAimDT.NewRow
                ' The header key ends in "000" rather than a running number. It therefore sorts
                ' ahead of the category's detail and subtotal rows, whose numbers start at "002".
                mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & _
                                 parDataNo & "000"
                If .Count > 0 Then
                    mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(.Item(0)("acmYear")) & "年度"
                Else
                    mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                End If
                ' The header shows the catalog name with the category-wide sums, not the sums of a
                ' single group.
                mydr("OulName") = parCatalogName
                mydr("Pay") = dblSubtotalMoney
                mydr("RealPay") = dblSubtotalRealMoney
                mydr("TempPay") = dblSubtotalTempMoney
                mydr("KeepMoney") = dblSubtotalKeepMoney
                mydr("TotalMoney") = dblSubtotalAll
                mydr("ReturnMoney") = dblSubtotalReturnMoney
                If parDT.Rows.Count > 0 Then
                    mydr("FootMemo") = parDT.Rows(0).Item("FootMemo")
                End If
                ' ColorVal arrives as the level's integer, converted to text by the String
                ' parameter.
                mydr("ColorVal") = parColorValue & ""
                ' oulYear takes the last year seen, or stays empty when the category had no rows.
                ' InsertSubTotal's year filter is matched against this column.
                mydr("oulYear") = strYear
                ' Only header rows carry acmSubsidyCode. This lets InsertSubTotal find a parent's
                ' children without also summing detail or subtotal rows.
                mydr("acmSubsidyCode") = parCatalogNo
                ' Inserting at index 0 means ShowRpt07's later reads of Rows(0) see this header.
                parAimDT.Rows.InsertAt(mydr, 0)
            End If
        End With

        ' Only top-level category calls add here. The same sums go into both the current-year
        ' fields and the grand-total fields that ShowRpt07 clears and reads.
        If parTotalFlag = True Then
            dblMyTotalYearPay = dblMyTotalYearPay + dblSubtotalMoney
            dblMyTotalRealYearPay = dblMyTotalRealYearPay + dblSubtotalRealMoney
            dblMyTotalTempYearPay = dblMyTotalTempYearPay + dblSubtotalTempMoney
            dblMyTotalYearKeep = dblMyTotalYearKeep + dblSubtotalKeepMoney
            dblMyTotalYearAll = dblMyTotalYearAll + dblSubtotalAll
            dblMyTotalYearReturn = dblMyTotalYearReturn + dblSubtotalReturnMoney
            '內含各類科目總計
            dblMyTotalPay = dblMyTotalPay + dblSubtotalMoney
            dblMyTotalRealPay = dblMyTotalRealPay + dblSubtotalRealMoney
            dblMyTotalTempPay = dblMyTotalTempPay + dblSubtotalTempMoney
            dblMyTotalKeep = dblMyTotalKeep + dblSubtotalKeepMoney
            dblMyTotalAll = dblMyTotalAll + dblSubtotalAll
            dblMyTotalReturn = dblMyTotalReturn + dblSubtotalReturnMoney
        End If
        ' parAimDT is ByRef and changed in place. Returning it lets ShowRpt07 reassign myDT in the
        ' same statement.
        Return parAimDT
    End Function


    ''' <summary>
    ''' Runs the report query text from GetDataSql and returns its rows. Each filter that is set
    ''' adds its parameter. GetDataSql appends its conditions under the same non-empty tests for the
    ''' filters it uses.
    ''' </summary>
    Public Function LoadDataSetRpt07(Optional parAcmYear As Integer = 0, _
                                     Optional parSDate As String = vbNullString, Optional parEDate As String = vbNullString, _
                                     Optional parOulCode As String = vbNullString, Optional parOulYear As Integer = 0, _
                                     Optional parAcmWorkDepCode As String = vbNullString, _
                                     Optional parAcmBgtDepCode As String = vbNullString, _
                                     Optional parAcmWordNum As String = vbNullString, _
                                     Optional parPlanCode As String = vbNullString, _
                                     Optional parMoneyKind As String = vbNullString, _
                                     Optional parPayName As String = vbNullString, _
                                     Optional parPassFlag As String = vbNullString, _
                                     Optional parAcmWorkUserNo As String = vbNullString, _
                                     Optional parTmpTableName As String = vbNullString) As DataTable
        Dim myCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection = MSDBFun.NewConn
        With myCmd
            .CommandType = CommandType.Text
            .Connection = myConn
            ' GetDataSql takes word number, budget department and work department in a different
            ' order from this method's parameters. The arguments here follow its signature by
            ' position.
            .CommandText = GetDataSql(parAcmYear, parSDate, parEDate, parOulCode, parOulYear, parAcmWordNum, parAcmBgtDepCode, parAcmWorkDepCode, _
                                      parPlanCode, parMoneyKind, myConn, parPayName, parPassFlag, parAcmWorkUserNo, parTmpTableName)
            With .Parameters
                ' The query text always compares prjYear with @acmYear, but this parameter is
                ' added only for a positive year. With parAcmYear 0, SQL Server rejects the
                ' undeclared variable.
                If parAcmYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@acmYear", SqlDbType.SmallInt, 0))
                    myCmd.Parameters("@acmYear").Value = parAcmYear
                End If
                If parSDate <> vbNullString Then
                    .Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime, 0))
                    myCmd.Parameters("@SDate").Value = ToolsFun.WebDateFun.StrToDate(parSDate, 1)
                End If
                If parEDate <> vbNullString Then
                    .Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
                    myCmd.Parameters("@EDate").Value = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                End If
                If parOulYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parOulYear", SqlDbType.SmallInt, 0))
                    myCmd.Parameters("@parOulYear").Value = parOulYear
                End If
                If parOulCode <> vbNullString Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar, 0))
                    ' Appending % makes the outlay code a prefix match, e.g. "04" becomes "04%".
                    myCmd.Parameters("@parOulCode").Value = parOulCode & "%"
                End If
                If parAcmWorkDepCode <> vbNullString Then
                    '經辦單位
                    .Add(New SqlClient.SqlParameter("@parAcmWorkDepCode", SqlDbType.VarChar, 0))
                    myCmd.Parameters("@parAcmWorkDepCode").Value = parAcmWorkDepCode
                End If
                If parAcmBgtDepCode <> vbNullString Then
                    '預算單位
                    .Add(New SqlClient.SqlParameter("@parAcmBgtDepCode", SqlDbType.VarChar, 0))
                    myCmd.Parameters("@parAcmBgtDepCode").Value = parAcmBgtDepCode
                End If
                If parPlanCode <> vbNullString Then
                    .Add(New SqlClient.SqlParameter("@parPlanCode", SqlDbType.VarChar, 0))
                    ' The plan code is matched as a prefix as well.
                    myCmd.Parameters("@parPlanCode").Value = parPlanCode & "%"
                End If
                If parAcmWordNum <> vbNullString Then
                    '案件編字號
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0))
                    myCmd.Parameters("@parAcmWordNum").Value = parAcmWordNum
                End If
                If parPayName <> vbNullString Then
                    '單位名稱
                    .Add(New SqlClient.SqlParameter("@parPayName", SqlDbType.VarChar, 0))
                    ' The pay name is wrapped in % on both sides, so any name containing the text
                    ' matches.
                    myCmd.Parameters("@parPayName").Value = "%" & parPayName & "%"
                End If
                If parPassFlag <> vbNullString Then
                    .Add(New SqlClient.SqlParameter("@parPassFlag", SqlDbType.VarChar, 0))
                    myCmd.Parameters("@parPassFlag").Value = parPassFlag
                End If
                If parAcmWorkUserNo <> vbNullString Then
                    '流程編號
                    .Add(New SqlClient.SqlParameter("@parAcmWorkUserNo", SqlDbType.NVarChar, 0))
                    myCmd.Parameters("@parAcmWorkUserNo").Value = parAcmWorkUserNo
                End If
            End With
            Return MSDBFun.GetDbTable(myCmd)
        End With
    End Function

    ''' <summary>
    ''' Builds the report query against ficSubsidyDataFinal. The aliases are what SaveData reads by
    ''' exact name: acmPayName, 摘要, acvOutlayYear, the five money columns, acmYear, acmMarkDate,
    ''' acmSubsidyCode, 繳回日期, acmWordNum, FootMemo and the mark columns. Renaming one breaks the
    ''' report. Each filter is appended only when its argument is set and refers to a parameter
    ''' LoadDataSetRpt07 adds under the same test. Money kind becomes literal conditions instead.
    ''' </summary>
    Public Function GetDataSql(Optional parAcmYear As Integer = 0, _
                                Optional parSDate As String = vbNullString, _
                                Optional parEDate As String = vbNullString, _
                                Optional parOulCode As String = vbNullString, _
                                Optional parOulYear As Integer = 0, _
                                Optional parAcmWordNum As String = vbNullString, _
                                Optional parAcmBgtDepCode As String = vbNullString, _
                                Optional parAcmWorkDepCode As String = vbNullString, _
                                Optional parPlanCode As String = vbNullString, _
                                Optional parMoneyKind As String = vbNullString, _
                                Optional parCn As SqlClient.SqlConnection = Nothing, _
                                Optional ByVal parPayName As String = vbNullString, _
                                Optional ByVal parPassFlag As String = vbNullString, _
                                Optional parAcmWorkUserNo As String = vbNullString, _
                                Optional parTmpTableName As String = vbNullString) As String
        Dim strSql As New System.Text.StringBuilder
        With strSql
            .AppendLine("Select")
            .AppendLine("EV.PayName As acmPayName")
            .AppendLine(", EV.acmMemo As 摘要")
            .AppendLine(", EV.acvOutlayYear")
            .AppendLine(", EV.acvOutlayCode ")
            .AppendLine(", EV.acvPlanCode")
            .AppendLine(", EV.PlanName AS 工作計畫")
            .AppendLine(", EV.AcpRealPayMoney AS 實支金額, EV.AcpTempPayMoney As 暫付金額")
            .AppendLine(", EV.PayMoney As 已撥數 , EV.KeepMoney As 保留金額")
            .AppendLine(", EV.ReturnMoney As 繳回款")
            ' The project year is exposed as acmYear; SaveData turns it into each row's DataDate
            ' text.
            .AppendLine(", EV.prjYear As acmYear")
            .AppendLine(", EV.markdate As acmMarkDate")
            .AppendLine(", EV.acmSubsidyCode")
            .AppendLine(", EV.ReturnDate As 繳回日期")
            .AppendLine(", EV.SubCatName")
            .AppendLine(", EV.acmWordNumFull As acmWordNum ")

            .AppendLine(", OulName, PlanName, subsidy_y, subsidy_n, PayMoney ")
            ' Right(...,10) keeps only the last ten characters of the unfinished memo.
            .AppendLine(", KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo ")
            .AppendLine(", ReturnMoney, markdate, check_y, check_n")
            .AppendLine(", WorkDepName, subsidykind ")
            ' The footnote is the year's codReportMemo entry for rptcode '07', which
            ' UpdateCodReportMemo rewrites. Its delete-then-insert keeps that entry to one row, as
            ' this scalar subquery needs.
            .AppendLine(", (Select rptmemo From codReportMemo Where rptYear=EV.prjYear and rptcode='07' ) As FootMemo ")
            .AppendLine("   , actKeys")
            .AppendLine("   , prjYear,   prjCaseNo,   prjCaseNum")
            .AppendLine("  ,  acmWorkUserNo ,  acmWorkUnitNo")

            .AppendLine("  , acmWordNum As 動支編號")
            ' Joins memo1 and attachMemo. An empty memo1 gives attachMemo alone. Otherwise it
            ' gives memo1, then "、" and attachMemo when attachMemo is not empty, e.g. "A" and "B"
            ' give "A、B", while "A" and null give "A".
            .AppendLine(" , (Case When IsNull(memo1,'')='' Then attachMemo ")
            .AppendLine("        Else IsNull(memo1,'') + (Case When IsNull(attachMemo,'') <> '' Then '、' Else '' End)  +IsNull(attachMemo,'') ")
            .AppendLine("   End) As memo1 ")

            .AppendLine("  FROM ficSubsidyDataFinal  EV ")

            ' This year condition is always present, so the @acmYear parameter is always required.
            .AppendLine("  Where prjYear=@acmYear ")
            If parOulCode <> vbNullString Then
                .Append(" And EV.acvOutlayCode Like @parOulCode   " & vbCrLf)
            End If

            '案件
            If parAcmWordNum <> vbNullString Then
                .Append(" And EV.acmWordNum =@parAcmWordNum " & vbCrLf)
            End If
            '經辦單位
            If parAcmWorkDepCode <> vbNullString Then
                .Append(" And  acmWorkUnitNo   =@parAcmWorkDepCode  " & vbCrLf)
            End If

            '預計計畫
            If parPlanCode <> vbNullString Then
                .Append(" And EV.acvPlanCode Like @parPlanCode  " & vbCrLf)
            End If

            '支用部門名稱
            If parPayName <> vbNullString Then
                .Append(" And EV.PayName LIke @parPayName  " & vbCrLf)
            End If

            '流程編號
            If parAcmWorkUserNo <> vbNullString Then
                .Append(" And  acmWorkUserNo  =@parAcmWorkUserNo " & vbCrLf)
            End If
            If parPassFlag <> vbNullString Then
                ' A null PassFlag is compared as '0'.
                .Append(" And IsNull(EV.PassFlag,'0')=@parPassFlag " & vbCrLf)
            End If

            '金額別
            If parMoneyKind <> vbNullString Then
                ' Money kind "0" keeps rows with AcpRealPayMoney above 0, and "1" rows with
                ' AcpTempPayMoney above 0, with null counted as 0. Any other value adds no
                ' condition.
                Select Case parMoneyKind
                    Case "0"
                        .Append(" And IsNull(AcpRealPayMoney,0) > 0 " & vbCrLf)
                    Case "1"
                        .Append(" And IsNull(AcpTempPayMoney,0) > 0 " & vbCrLf)
                End Select
            End If
            ' SaveData sets its own view sort, so this order only matters to code that reads the
            ' table directly.
            .Append(" Order by acvOutlayCode Desc, acmPayName" & vbCrLf)
        End With
        Return strSql.ToString
    End Function
    ''' <summary>
    ''' Builds query text from a payment-detail source rather than ficSubsidyDataFinal. It first
    ''' copies the year's case data into #TempReport7, then reads the payment rows and resolves
    ''' names and word numbers through the act tables. Each amount is split by acvMoney_Kind, and
    ''' rows are grouped into one per category, word number, pay name, memo and case columns. It
    ''' produces the column names GetDataSql also uses. With parTmpTableName the result goes into
    ''' that table instead of being returned.
    ''' </summary>
    Public Function GetDataSqlV2(Optional parAcmYear As Integer = 0, _
                                     Optional parSDate As String = vbNullString, _
                                     Optional parEDate As String = vbNullString, _
                                     Optional parOulCode As String = vbNullString, _
                                     Optional parOulYear As Integer = 0, _
                                     Optional parAcmWordNum As String = vbNullString, _
                                     Optional parAcmBgtDepCode As String = vbNullString, _
                                     Optional parAcmWorkDepCode As String = vbNullString, _
                                     Optional parPlanCode As String = vbNullString, _
                                     Optional parMoneyKind As String = vbNullString, _
                                     Optional parCn As SqlClient.SqlConnection = Nothing, _
                                     Optional ByVal parPayName As String = vbNullString, _
                                     Optional ByVal parPassFlag As String = vbNullString, _
                                     Optional parAcmWorkUserNo As String = vbNullString, _
                                     Optional parTmpTableName As String = vbNullString) As String
        ' The string returned here is spliced in after FROM below as the payment source aliased
        ' EV.
        Dim strPayDetailDT As String = IxreVio.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, ToolsFun.StrFun.atoi(parAcmYear), _
                                                               True, True, True, True, True, "##_TA", parCn, False, "1,2,3,6,7")
        Dim strSql As New System.Text.StringBuilder
        With strSql
            ' #TempReport7 holds the year's distinct case-data rows keyed by ActKeys. Each payment
            ' row picks up its case columns from it through the Left Join below.
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                                prjYear, prjCaseNo, prjCaseNum, OulName, acmMemo" & vbCrLf)
            .Append("                                , PlanName, subsidy_y, subsidy_n, PayMoney" & vbCrLf)
            .Append("                                , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y  " & vbCrLf)
            .Append("                                , bgt_n, unfinishmemo, ReturnMoney, markdate" & vbCrLf)
            .Append("                                , check_y, check_n, memo1, subsidykind" & vbCrLf)
            .Append("                                , ActKeys, PrjCaseKeys" & vbCrLf)
            .Append("                               Into #TempReport7 " & vbCrLf)
            ' Case detail is linked to case data by building "prjYear:prjCaseNo" text and
            ' comparing it with prjCaseKeys.
            .Append("                           From RelActSubSidyDtl SD Join ficSubsidyData S On LTrim(S.prjYear)+ ':'+ LTrim(S.prjCaseNo) = SD.prjCaseKeys " & vbCrLf)
            .Append("                           Where S.prjYear=@AcmYear   " & vbCrLf)
            If parPassFlag <> vbNullString Then
                .Append("    And IsNull(SD.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)

            ' Outer query: one row per group from the Group By below. Money columns are summed and
            ' descriptive ones taken with Max.
            .Append(" Select IsNull(acmPayName,'') As acmPayName, Left(摘要,30) as 摘要,  Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode  " & vbCrLf)
            .Append("   , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫,  Sum(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額  " & vbCrLf)
            .Append("   , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額,  Sum(繳回款) as 繳回款   " & vbCrLf)
            .Append("   , Max(MyDS.acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate,  acmSubsidyCode   " & vbCrLf)
            .Append("   , Max(繳回日期) As 繳回日期 " & vbCrLf)
            .Append("   , Max(SubCatName) as SubCatName " & vbCrLf)
            ' The shown word number appends the group's largest acmNo1, acmNo2, acpPayNo and
            ' acpPayNo1, each 0 when null. For example, word number "A" with 2, null, 5 and null
            ' gives "A-2-0-5-0".
            .Append("   , acmWordNum + '-' + ltrim(IsNull(Max(MyDS.acmNo1),0)) +'-' +ltrim(IsNull(Max(MyDS.acmno2),0)) +'-' + ltrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +ltrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf)
            .Append("   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbCrLf)
            .Append("   , ReturnMoney, markdate, check_y, check_n, Right( Max(memo1),10) As memo1 " & vbCrLf)
            .Append("   , Max(WorkDepName) As WorkDepName, subsidykind " & vbCrLf)
            .Append("   , (Select rptmemo From codReportMemo Where rptYear=Max(MyDS.acmYear) and rptcode='07' ) As FootMemo " & vbCrLf)
            ' actKeys is the largest key text in the group. It is built with ':' separators in the
            ' same field order as the #TempReport7 join key.
            .AppendLine("      , Max(           LTRIM(acmYear)      + ':' + LTRIM(acmNo)    + ':' + LTRIM(acvNo) ")
            .AppendLine("               + ':' + LTRIM(acmNo1)       + ':' + LTRIM(acvNo1)   + ':' + LTRIM(acmNo2)   +':' + LTRIM(acvNo2)")
            .AppendLine("               + ':' + LTRIM(acpPayYear)   + ':' + LTRIM(acpPayNo) + ':' + LTRIM(acvSubNo)")
            .AppendLine("               + ':' + LTRIM(acpPayNo1)    + ':' + LTRIM(acvSubNo1)")
            .AppendLine("               + ':' + LTRIM(acmNoPrv)) As actKeys")
            .AppendLine("      , Max(prjYear) As prjYear, Max(prjCaseNo) As prjCaseNo, Max(prjCaseNum) As prjCaseNum")
            .AppendLine(vbTab & "  , Max(acmWorkUserNo) As acmWorkUserNo , Max(acmWorkUnitNo) As acmWorkUnitNo")
            .AppendLine(vbTab & "  , acmWordNum As 動支編號")
            ' With a table name, the Into clause stores the result there and no rows come back.
            If parTmpTableName <> vbNullString Then
                .AppendLine(" Into " & parTmpTableName)

            End If
            .Append(" From  ( " & vbCrLf)
            .Append(" Select  " & vbCrLf)
            ' The pay name falls back from the payment record to actMain2, then actMain1, then
            ' actMain, taking the first non-null.
            .Append("     IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) as acmPayName  " & vbCrLf)
            ' Rows with outlay code 043702 whose case data has subsidykind '1' are filed under
            ' category 0602. All other rows use their outlay's own category. The codSubsidyCatName
            ' join below repeats the same expression, so the name matches the code.
            .Append("   , (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1' " & vbCrLf)
            .Append("   Then '0602'  Else S.SubCatCode End) As acmSubsidyCode  " & vbCrLf)
            .Append("   --, S.SubCatCode As acmSubsidyCode  " & vbCrLf)

            ' 摘要 prefers the case memo, then the payment memo, then actMain1, then actMain.
            .Append("   , IsNull(R.acmMemo, IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo)) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode   " & vbCrLf)
            ' Plan name comes from the codPlanCode entry of the outlay year whose code is a prefix
            ' of acvPlanCode and whose level range covers 3.
            .Append("   , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫  " & vbCrLf) '詳細計畫科目
            ' 實支金額 counts only at acvMoney_Kind 11 or above on rows not flagged prepaid. Kind 12
            ' and above uses PV1Money, otherwise PVMoney.
            .Append("   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11  THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbCrLf)
            ' 暫付金額 is acvMoney for prepaid rows at kind 11 or above.
            .Append("   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11   THEN acvMoney END) AS 暫付金額 " & vbCrLf)
            ' 已撥數 is acvMoney at kind 11 or above, else 0. 保留金額 below is acvMoney only under kind
            ' 10, so a kind-10 row adds nothing to either column.
            .Append("   , IsNull((CASE WHEN  acvMoney_Kind >= 11   THEN acvMoney END),0)  AS 已撥數 " & vbCrLf)
            .Append("   , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額  " & vbCrLf)
            ' 繳回款 is acvAdjustMoney only for kind 12 with a non-empty acvRePayNo; otherwise it is
            ' 0.
            .Append("   , (CASE WHEN acvMoney_Kind=12 And IsNull(acvRePayNo,'')<>'' THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbCrLf)

            .Append("   , M.acmMarkDate  " & vbCrLf)

            .Append("   , acvMoney_Kind, acvMoney_ResFlag  " & vbCrLf)
            '字號自動合併 grpwordnum 有值用他 如果沒有else normal
            .Append("   ,  IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) as acmWordNum  " & vbCrLf)
            '加入繳回日期
            .Append("   , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=IsNull(EV.acpPayYear1, EV.acpPayYear) and IsNull(EV.acvAdjustMoney,0) >0  THEN EV.acpmarkdatep1 ELSE  Null  END) AS 繳回日期  " & vbCrLf)
            .Append("   , CA.SubCatName  " & vbCrLf)
            .Append("   , WD.dptName As WorkDepName " & vbCrLf)
            .Append("   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbCrLf)
            .Append("   , ReturnMoney, markdate, check_y, check_n, Right(memo1,10) As memo1, subsidykind " & vbCrLf)
            .AppendLine("   , EV.acmYear, EV.acmNo, EV.acvNo, ISNULL(EV.acmNo1,0) As acmNo1 , ISNULL(EV.acvNo1,0) As acvNo1 ")
            .AppendLine("   , ISNULL(EV.acmNo2,0) As acmNo2 , ISNULL(EV.acvNo1,0) As acvNo2")
            .AppendLine("   , ISNULL(EV.acpPayYear,0) As acpPayYear, ISNULL(EV.acpPayNo,0) As acpPayNo , ISNULL(EV.acvSubNo,0) As acvSubNo ")
            .AppendLine("   , ISNULL(EV.acpPayNo1,0) As acpPayNo1 , ISNULL(EV.acvSubNo1,0) As acvSubNo1 ")
            .AppendLine("   , ISNULL(EV.acmNoPrv,0) As acmNoPrv")
            .AppendLine("   , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo")
            .AppendLine("     , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo")
            .AppendLine("    , R.prjYear , R.prjCaseNo, R.prjCaseNum")
            .Append(" FROM   " & vbCrLf)

            .Append(vbCrLf)
            .Append(strPayDetailDT)
            .Append(vbCrLf)
            .Append("  EV " & vbCrLf)
            ' Inner join: a payment row with no codSubsidyOutlay entry for its year and outlay
            ' code is left out.
            .Append(" Join codSubsidyOutlay S On S.codCodeVer = EV.acvOutlayYear And S.OutlayCode = EV.acvOutlayCode " & vbCrLf)

            ' actMain, actMain1, actMain2 and actPay are matched on acmNoPrv when it is set,
            ' otherwise on acmNo.
            .Append(" Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)   " & vbCrLf)
            .Append(" Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf)
            .Append(" Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=IsNull(EV.acmNo1,0) And M2.acmNo2=EV.acmNo2  " & vbCrLf)
            .Append(" Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf)
            .Append(" Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf)
            .Append("Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf)
            .Append("Left Join #TempReport7 R  " & vbCrLf)
            ' The case-data key is built from the payment row's numbers, with nulls as 0, in the
            ' field order of ActKeys. Any difference in order or separators makes the join find
            ' nothing.
            .Append("                   On LTrim(EV.acmYear)+ ':' + LTrim(IsNull(EV.acmNo,0)) + ':' +  LTrim(IsNull(acvNo,0)) + ':' + LTrim(IsNull(EV.acmNo1,0)) + ':' +  LTrim(IsNull(acvNo1,0)) + ':' + LTrim(IsNull(EV.acmNo2,0)) + ':' +  LTrim(IsNull(acvNo2,0)) " & vbCrLf)
            .Append("                           + ':' + LTrim(IsNull(EV.acpPayYear,0)) +':'+ LTrim(IsNull(EV.acpPayNo,0)) +':'+ LTrim(IsNull(EV.acvSubNo,0)) +':'+ LTrim(IsNull(EV.acpPayNo1,0)) +':'+ LTrim(IsNull(EV.acvSubNo1,0))   +':'+ LTrim(IsNull(EV.acmNoPrv, EV.acmNo))   " & vbCrLf)
            .Append("                           = R.ActKeys  " & vbCrLf)


            .Append(" Left Join codSubsidyCatName CA On CA.codCodeVer = S.codCodeVer And CA.SubCatCode = (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1'" & vbCrLf)
            .Append(" Then '0602'  Else S.SubCatCode End)  " & vbCrLf)
            ' 1=1 lets each optional filter begin with And.
            .Append(" Where  1=1    " & vbCrLf)

            If parOulCode <> vbNullString Then
                .Append(" And EV.acvOutlayCode Like @parOulCode   " & vbCrLf)
            End If

            '案件
            If parAcmWordNum <> vbNullString Then
                ' Word number resolution: a grouped number from rptGroupWordNum wins. Otherwise
                ' acmTopWordNum is used, then acmSourWordNum, with empty strings counted as
                ' missing, then acmWordNum. The filter repeats the selected expression, so it
                ' matches the number shown.
                .Append(" And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum " & vbCrLf)
            End If
            '預算單位
            If parAcmBgtDepCode <> vbNullString Then
                ' The budget unit falls back from the payment detail through actPay, actMain1 and
                ' actMain.
                .Append(" And IsNull(EV.acvBgtDepCode, IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo)) = @parAcmBgtDepCode  " & vbCrLf)
            End If
            '經辦單位
            If parAcmWorkDepCode <> vbNullString Then
                .Append(" And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkDepCode  " & vbCrLf)
            End If

            '預計計畫
            If parPlanCode <> vbNullString Then
                .Append(" And EV.acvPlanCode Like @parPlanCode  " & vbCrLf)
            End If

            If parPayName <> vbNullString Then
                .Append(" And IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) LIke @parPayName  " & vbCrLf)
            End If

            '流程編號
            If parAcmWorkUserNo <> vbNullString Then
                .Append(" And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) =@parAcmWorkUserNo " & vbCrLf)
            End If

            .Append(" ) MyDS " & vbCrLf)
            ' Grouping on IsNull(acmPayName,'') merges null and empty pay names into one group.
            ' The case columns are grouping keys as well, so differing case data splits a group.
            .Append("       Group By acmSubsidyCode, acmWordNum, IsNull(acmPayName,''), 摘要  " & vbCrLf)
            .Append("               , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("               , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo " & vbCrLf)
            .Append("               , ReturnMoney, markdate, check_y, check_n, subsidykind " & vbCrLf)
            '合起來只要其中有一項不為0就列出
            .Append(" Having ( Sum(IsNull(已撥數, 0)) <> 0 Or Sum(IsNull(保留金額, 0)) <> 0 ) " & vbCrLf)

            ' The Having clause already drops groups whose summed 已撥數 and 保留金額 are both 0. A money
            ' kind adds one more condition on the summed 實支金額 or 暫付金額.
            If parMoneyKind <> vbNullString Then
                Select Case parMoneyKind
                    Case "0"
                        .Append(" And IsNull(Sum(實支金額),0) > 0 " & vbCrLf)
                    Case "1"
                        .Append(" And IsNull(Sum(暫付金額),0) > 0 " & vbCrLf)
                End Select
            End If

            .Append(" Order by acvoutlaycode desc, acmpayname" & vbCrLf)
        End With
        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Builds query text on the same payment-detail source and joins, but also numbers the year's
    ''' distinct memo1 values. It takes no flow-number filter. Its grouping, Having and money-kind
    ''' handling follow the same rules.
    ''' </summary>
    Public Function GetDataSqlV1(Optional parAcmYear As Integer = 0, _
                             Optional parSDate As String = vbNullString, _
                             Optional parEDate As String = vbNullString, _
                             Optional parOulCode As String = vbNullString, _
                             Optional parOulYear As Integer = 0, _
                             Optional parAcmWordNum As String = vbNullString, _
                             Optional parAcmBgtDepCode As String = vbNullString, _
                             Optional parAcmWorkDepCode As String = vbNullString, _
                             Optional parPlanCode As String = vbNullString, _
                             Optional parMoneyKind As String = vbNullString, _
                             Optional parCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByVal parPayName As String = vbNullString, _
                             Optional ByVal parPassFlag As String = vbNullString) As String

        Dim strPayDetailDT As String = IxreVio.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, ToolsFun.StrFun.atoi(parAcmYear), _
                                                               True, True, True, True, True, "##_TA", parCn, False, "1,2,3,6,7")
        Dim strSql As New System.Text.StringBuilder
        With strSql
            ' IDENTITY inside SELECT DISTINCT INTO numbers each distinct memo1 of the year from 1
            ' in #TempMemoDT7.
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                               IDENTITY(INT,1 ,1) AS DataNo" & vbCrLf)
            .Append("                               , memo1 " & vbCrLf)
            .Append("                               Into #TempMemoDT7 " & vbCrLf)

            .Append("                           From RelActSubSidyDtl SD Join ficSubsidyData S On LTrim(S.prjYear)+ ':'+ LTrim(S.prjCaseNo) = SD.prjCaseKeys " & vbCrLf)
            .Append("                           Where S.prjYear=@AcmYear  " & vbCrLf)
            If parPassFlag <> vbNullString Then
                .Append("    And IsNull(SD.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)
            ' The second temp table gathers the year's case data, with Memo1 built from "註" and
            ' the number assigned in #TempMemoDT7.
            .Append("                           Select Distinct" & vbCrLf)
            .Append("                                PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
            .Append("                               , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
            .Append("                               , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
            .Append("                               , proc_s, proc_p, proc_o, check_y, check_n, IsNull('註'+ Ltrim(DataNo), E.memo1) As Memo1 " & vbCrLf)
            .Append("                               , ED.CreateUser, null As LoginUser, ActKeys, PrjCaseKeys " & vbCrLf)
            .Append("                               Into #TempReport7 " & vbCrLf)
            .Append("                           From RelActSubSidyDtl SD Join ficSubsidyData S On LTrim(S.prjYear)+ ':'+ LTrim(S.prjCaseNo) = SD.prjCaseKeys " & vbCrLf)
            .Append("                           Left Join #TempMemoDT7 M On M.memo1=S.memo1 " & vbCrLf)
            .Append("                           Where S.prjYear=@AcmYear   " & vbCrLf)
            If parPassFlag <> vbNullString Then
                .Append("    And IsNull(SD.PassFlag,'0')=@parPassFlag ")
            End If
            .Append("                            ;" & vbCrLf)

            .Append(" Select Max(acmPayName) as acmPayName, Left(摘要,30) as 摘要,  Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode  " & vbCrLf)
            .Append("   , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫,  Sum(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額  " & vbCrLf)
            .Append("   , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額,  Sum(繳回款) as 繳回款   " & vbCrLf)
            .Append("   , Max(MyDS.acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate,  acmSubsidyCode   " & vbCrLf)
            .Append("   , Max(繳回日期) As 繳回日期 " & vbCrLf)
            .Append("   , Max(SubCatName) as SubCatName " & vbCrLf)
            .Append("   , acmWordNum + '-' + ltrim(IsNull(Max(MyDS.acmNo1),0)) +'-' +ltrim(IsNull(Max(MyDS.acmno2),0)) +'-' + ltrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +ltrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf)
            .Append("   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbCrLf)
            .Append("   , ReturnMoney, markdate, check_y, check_n, Right( Max(memo1),10) As memo1 " & vbCrLf)
            .Append("   , Max(WorkDepName) As WorkDepName, subsidykind " & vbCrLf)
            .Append("   , (Select rptmemo From codReportMemo Where rptYear=Max(MyDS.acmYear) and rptcode='07' ) As FootMemo " & vbCrLf)
            .Append(" From  ( " & vbCrLf)
            .Append(" Select  " & vbCrLf)
            .Append("     IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) as acmPayName  " & vbCrLf)
            .Append("   , (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1' " & vbCrLf)
            .Append("   Then '0602'  Else S.SubCatCode End) As acmSubsidyCode  " & vbCrLf)
            .Append("   --, S.SubCatCode As acmSubsidyCode  " & vbCrLf)

            .Append("   , IsNull(R.acmMemo, IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo)) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode   " & vbCrLf)
            .Append("   , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫  " & vbCrLf) '詳細計畫科目
            .Append("   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11  THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbCrLf)
            .Append("   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11   THEN acvMoney END) AS 暫付金額 " & vbCrLf)
            .Append("   , IsNull((CASE WHEN  acvMoney_Kind >= 11   THEN acvMoney END),0)  AS 已撥數 " & vbCrLf)
            .Append("   , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額  " & vbCrLf)
            .Append("   , (CASE WHEN acvMoney_Kind=12 And IsNull(acvRePayNo,'')<>'' THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbCrLf)

            .Append("   , M.acmMarkDate  " & vbCrLf)

            .Append("   , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear  " & vbCrLf)
            .Append("   ,  IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) as acmWordNum , EV.acmNo1 " & vbCrLf)
            .Append("   , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=IsNull(EV.acpPayYear1, EV.acpPayYear) and IsNull(EV.acvAdjustMoney,0) >0  THEN EV.acpmarkdatep1 ELSE  Null  END) AS 繳回日期  " & vbCrLf)

            .Append("   , CA.SubCatName  " & vbCrLf)
            .Append("   , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2 , EV.acvNo2 " & vbCrLf)
            .Append("   , EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1 , EV.acvSubNo1  " & vbCrLf)

            .Append("   , WD.dptName As WorkDepName " & vbCrLf)
            .Append("   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbCrLf)
            .Append("   , ReturnMoney, markdate, check_y, check_n, Right(memo1,10) As memo1, subsidykind " & vbCrLf)
            .Append(" FROM   " & vbCrLf)
            .Append(vbCrLf)
            .Append(strPayDetailDT)
            .Append(vbCrLf)
            .Append("  EV " & vbCrLf)
            .Append(" Join codSubsidyOutlay S On S.codCodeVer = EV.acvOutlayYear And S.OutlayCode = EV.acvOutlayCode " & vbCrLf)

            .Append(" Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)   " & vbCrLf)
            .Append(" Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf)
            .Append(" Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2  " & vbCrLf)
            .Append(" Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf)
            .Append(" Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf)
            .Append("Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf)
            .Append("Left Join #TempReport7 R  " & vbCrLf)
            .Append("                   On LTrim(EV.acmYear)+ ':' + LTrim(IsNull(EV.acmNo,0)) + ':' +  LTrim(IsNull(acvNo,0)) + ':' + LTrim(IsNull(EV.acmNo1,0)) + ':' +  LTrim(IsNull(acvNo1,0)) + ':' + LTrim(IsNull(EV.acmNo2,0)) + ':' +  LTrim(IsNull(acvNo2,0)) " & vbCrLf)
            .Append("                           + ':' + LTrim(IsNull(EV.acpPayYear,0)) +':'+ LTrim(IsNull(EV.acpPayNo,0)) +':'+ LTrim(IsNull(EV.acvSubNo,0)) +':'+ LTrim(IsNull(EV.acpPayNo1,0)) +':'+ LTrim(IsNull(EV.acvSubNo1,0))   +':'+ LTrim(IsNull(EV.acmNoPrv, EV.acmNo))   " & vbCrLf)
            .Append("                           = R.ActKeys  " & vbCrLf)


            .Append(" Left Join codSubsidyCatName CA On CA.codCodeVer = S.codCodeVer And CA.SubCatCode = (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1'" & vbCrLf)
            .Append(" Then '0602'  Else S.SubCatCode End)  " & vbCrLf)
            .Append(" Where  1=1    ")

            If parOulCode <> vbNullString Then
                .Append(" And EV.acvOutlayCode Like @parOulCode   " & vbCrLf)
            End If


            '案件
            If parAcmWordNum <> vbNullString Then
                .Append(" And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum " & vbCrLf)
            End If
            '預算單位
            If parAcmBgtDepCode <> vbNullString Then
                .Append(" And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @parAcmBgtDepCode  " & vbCrLf)
            End If
            '經辦單位
            If parAcmWorkDepCode <> vbNullString Then
                .Append(" And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkDepCode  " & vbCrLf)
            End If

            '預計計畫
            If parPlanCode <> vbNullString Then
                .Append(" And EV.acvPlanCode Like @parPlanCode  " & vbCrLf)
            End If

            If parPayName <> vbNullString Then
                .Append(" And IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) LIke @parPayName  " & vbCrLf)
            End If


            .Append(" ) MyDS " & vbCrLf)
            ' Groups on acmPayName as it stands, so null and empty names form separate groups, and
            ' Max(acmPayName) shows that group's name.
            .Append("       Group By acmSubsidyCode, acmWordNum, acmPayName, 摘要  " & vbCrLf)
            .Append("               , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbCrLf)
            .Append("               , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo " & vbCrLf)
            .Append("               , ReturnMoney, markdate, check_y, check_n, subsidykind " & vbCrLf)
            ' Groups whose summed 已撥數 and 保留金額 are both 0 are left out.
            .Append(" Having ( Sum(IsNull(已撥數, 0)) <> 0 Or Sum(IsNull(保留金額, 0)) <> 0 ) " & vbCrLf)

            If parMoneyKind <> vbNullString Then

                Select Case parMoneyKind
                    Case "0"
                        .Append(" And IsNull(Sum(實支金額),0) > 0 " & vbCrLf)
                    Case "1"
                        .Append(" And IsNull(Sum(暫付金額),0) > 0 " & vbCrLf)
                End Select
            End If

            .Append(" Order by acvoutlaycode desc, acmpayname" & vbCrLf)
        End With
        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Writes one header row for a parent category in one year. It sums the header rows of the
    ''' direct children that SaveData or earlier InsertSubTotal calls already placed in parAimDT.
    ''' With the flag set, it also adds those sums into the class year and grand totals. Children
    ''' must already be written, which ShowRpt07's descending code order provides.
    ''' </summary>
    Public Function InsertSubTotal(ByVal parDataNo As String, ByVal parAimDT As DataTable, _
                                   ByVal parCatalogNo As String, ByVal parCatalogName As String, _
                                   Optional ByVal parTotalFlag As Boolean = False, _
                                   Optional ByVal parColorValue As String = vbNullString, _
                                   Optional parOulYear As Integer = 0, _
                                   Optional ByVal parAcmYear As Integer = 0, _
                                   Optional ByVal parAddZeorDataFlag As Boolean = False) As DataTable
        Dim mydr As DataRow
        Dim i As Integer
        Dim dblSubtotalMoney, dblSubtotalKeepMoney, dblSubtotalRealMoney, dblSubtotalTempMoney, dblSubtotalReturnMoney, dblSubtotalAll As Double
        With parAimDT.DefaultView
            ' Direct children are found by code prefix plus a length exactly two longer, with the
            ' year matched on oulYear. For 06 in year 112 it picks header rows 0601 and 0602 but
            ' not 060101. The filter stays on parAimDT.DefaultView after the call.
            .RowFilter = "  oulYear =" & parOulYear & " And acmSubsidyCode Like '" & parCatalogNo & "%'   And Len(acmSubsidyCode) =Len('" & parCatalogNo & "') +2 "
        End With
        With parAimDT.DefaultView
            ' Amounts sit as text in the string columns, so each is read back through Val. An
            ' empty view leaves every sum at 0.
            If .Count > 0 Then
                For i = 0 To .Count - 1
                    '計算第一級的
                    dblSubtotalMoney = dblSubtotalMoney + Val(.Item(i)("Pay") & "")
                    dblSubtotalRealMoney = dblSubtotalRealMoney + Val(.Item(i)("RealPay") & "")
                    dblSubtotalTempMoney = dblSubtotalTempMoney + Val(.Item(i)("TempPay") & "")
                    dblSubtotalKeepMoney = dblSubtotalKeepMoney + Val(.Item(i)("KeepMoney") & "")
                    dblSubtotalAll = dblSubtotalAll + Val(.Item(i)("TotalMoney") & "")
                    dblSubtotalReturnMoney = dblSubtotalReturnMoney + Val(.Item(i)("ReturnMoney") & "")
                Next
            End If

            ' Written when any child row matched, or when the caller forces it.
            If parAddZeorDataFlag OrElse .Count > 0 Then
                mydr = parAimDT.NewRow
                ' Same key shape as SaveData's header: prefix, segment, "000", e.g. "000" +
                ' "060000" + "000".
                mydr("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & "000"
                ' DefaultView is still the filtered child view here, so the date text comes from
                ' the first child header.
                If parAimDT.DefaultView.Count > 0 Then
                    mydr("DataDate") = .Item(0).Item("DataDate")
                Else
                    mydr("DataDate") = "中華民國" & Base.BIZ.BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                End If
                mydr("OulName") = parCatalogName
                mydr("Pay") = dblSubtotalMoney
                mydr("RealPay") = dblSubtotalRealMoney
                mydr("TempPay") = dblSubtotalTempMoney
                mydr("KeepMoney") = dblSubtotalKeepMoney
                mydr("TotalMoney") = dblSubtotalAll
                mydr("ReturnMoney") = dblSubtotalReturnMoney
                If parAimDT.Rows.Count > 0 Then
                    mydr("FootMemo") = parAimDT.Rows(0).Item("FootMemo")
                End If
                mydr("ColorVal") = parColorValue & ""
                ' Tagging the row with year and code lets the next InsertSubTotal, for the
                ' grandparent, find it.
                mydr("oulYear") = parOulYear
                mydr("acmSubsidyCode") = parCatalogNo
                parAimDT.Rows.InsertAt(mydr, 0)
            End If
        End With
        ' Only top-level calls add here, into both the current-year fields and the grand-total
        ' fields.
        If parTotalFlag = True Then
            dblMyTotalYearPay = dblMyTotalYearPay + dblSubtotalMoney
            dblMyTotalRealYearPay = dblMyTotalRealYearPay + dblSubtotalRealMoney
            dblMyTotalTempYearPay = dblMyTotalTempYearPay + dblSubtotalTempMoney
            dblMyTotalYearKeep = dblMyTotalYearKeep + dblSubtotalKeepMoney
            dblMyTotalYearAll = dblMyTotalYearAll + dblSubtotalAll
            dblMyTotalYearReturn = dblMyTotalYearReturn + dblSubtotalReturnMoney
            '內含各類科目總計
            dblMyTotalPay = dblMyTotalPay + dblSubtotalMoney
            dblMyTotalRealPay = dblMyTotalRealPay + dblSubtotalRealMoney
            dblMyTotalTempPay = dblMyTotalTempPay + dblSubtotalTempMoney
            dblMyTotalKeep = dblMyTotalKeep + dblSubtotalKeepMoney
            dblMyTotalAll = dblMyTotalAll + dblSubtotalAll
            dblMyTotalReturn = dblMyTotalReturn + dblSubtotalReturnMoney
        End If
        Return parAimDT
    End Function

    ''' <summary>
    ''' Returns a one-row table with the column layout of the memo query result. Its Memo holds
    ''' every memo as a line, in the order the rows come back, and memoNo is fixed at 1. With no
    ''' memos, Memo is an empty string.
    ''' </summary>
    Public Shared Function GetAllMemoDT(ByVal parMemoYear As Integer) As DataTable
        Dim dtSub As DataTable = BeltaLor.DAT.DAL.ficSubsidyMemo.GetSelectDT(parMemoYear, 0, , , "memoAliasNo")
        ' Clone copies the column layout but no rows.
        Dim dtResult As DataTable = dtSub.Clone
        Dim mydr As DataRow
        Dim sbSub As New System.Text.StringBuilder
        With sbSub
            For Each mydr In dtSub.Rows
                ' Each memo becomes one line: "註", the alias number, a full-width colon, the memo
                ' text, then CR LF.
                .Append("註" & mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
            Next
        End With
        mydr = dtResult.NewRow
        mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoYear) = parMemoYear
        mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoNo) = 1
        mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) = sbSub.ToString
        dtResult.Rows.Add(mydr)
        Return dtResult
    End Function


    ''' <summary>
    ''' Rebuilds the same note text as GetAllMemoDT and stores it as the year's codReportMemo entry
    ''' with rptCode '07'. The report queries read that entry as FootMemo.
    ''' </summary>
    Public Shared Sub UpdateCodReportMemo(ByVal parMemoYear As Integer)
        Dim dtSub As DataTable = BeltaLor.DAT.DAL.ficSubsidyMemo.GetSelectDT(parMemoYear, 0, , , "memoAliasNo")
        Dim dtResult As DataTable = dtSub.Clone
        Dim mydr As DataRow
        Dim sbSub As New System.Text.StringBuilder
        With sbSub
            For Each mydr In dtSub.Rows
                .Append("註" & mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.memoAliasNo) & "：" & mydr(BeltaLor.DAT.DataModule.ficEntrustMemo.TableColName.Memo) & vbCrLf)
            Next
        End With
        ' Deleting before inserting keeps at most one '07' row per year. The scalar subquery that
        ' reads it then returns a single value. rptMemoNo is left null.
        Dim sqlstr As String = " Delete From codReportMemo Where rptYear=@parRptYear And rptCode='07' ;" & vbCrLf & _
                                     " Insert Into codReportMemo(RptYear, RptCode, rptMemoNo, RptMemo ) " & vbCrLf & _
                                     "                Values (@parRptYear, '07', Null, @parMemo) "

        Dim myparams As New MyDBTools.DBBaseTool.ParameterCollection
        ' The memo is passed as NVarChar, so its non-ASCII text is kept as is.
        myparams.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parRptYear", parMemoYear, SqlDbType.SmallInt))
        myparams.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMemo", sbSub.ToString, SqlDbType.NVarChar))
        MyDBTools.DBSQLTool.GetDBExec(sqlstr, myparams)
    End Sub

End Class
