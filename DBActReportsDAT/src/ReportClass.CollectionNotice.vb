' Builds the two DataTables behind the combined collection-detail and payment-notice report by
' reshaping rows from ReportGen and payInforDT into flat string columns. GetGen01DT takes grouped
' budget rows and gives each one a group number, the document numbers behind it, a full subject
' name, and its amount split into one digit per column. The same five checkbox marks and text
' fields from the payment information go onto every one of those rows. GetGen02DT copies each
' payment-slip row and works out the should-pay, already-paid and unpaid totals from its money
' fields. The two methods share no state, and their results do not depend on calling order.
Imports System.Data.SqlClient
Imports DB.Base.BIZ
Imports DB.Base.BIZ.Tools
Imports DB.BaseSql.DAT
Imports DB.Prod.DAT
Imports DB.ActReports.BIZ
Imports DB.ActReports.WS


Partial Public Class ReportClass

#Region "開徵明細及繳款通知Gen01/Gen02"


    ''' <summary>
    ''' 開徵明細及繳款通知(合併列印) Gen01版 復刻點選的單號資料(分組開徵+非開徵當年請點取當年合計，非開徵當年按序號排列，置於分組開徵後面)
    ''' </summary>
    Public Shared Function GetGen01DT(ByVal parAcmYear As Integer, _
                                  Optional ByVal parAcmNoPrv As Integer = 0, _
                                  Optional ByVal parAcmNo1 As Integer = -1, _
                                  Optional ByVal parAcmNo2 As Integer = -1, _
                                  Optional ByVal parAcpPayYear As Integer = 0, _
                                  Optional ByVal parAcpPayNo As Integer = 0, _
                                  Optional ByVal parAcpPayNo1 As Integer = 0, _
                                  Optional ByVal parAcmKidNum As String = Nothing, _
                                  Optional ByVal parAcmWordNum As String = Nothing, _
                                  Optional ByVal parAcmPassFlag As String = Nothing, _
                                  Optional ByVal parMarkUnitNo As String = Nothing, _
                                  Optional ByVal parWorkUnitNo As String = Nothing, _
                                  Optional ByVal parBgtUnitNo As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByVal parVisaStageFlag As String = "2") As DataTable

        ''一.若選擇繳款單非預付(未指定繳款單)-->將內容換成非預付(當年度合計+非當年)
        Dim pay0DT As DataTable
        Dim Orderby As String = ""

        ' Only the year, the second document number, the pay number, the filter strings and the
        ' visa stage "2" are passed here; the other selectors are fixed at 0 or -1. The empty
        ' order string leaves ordering to ReportGen, and pay0DT is used only as the pool of
        ' document numbers matched to each group below.
        pay0DT = ReportGen.GetGen01AllAcmWordNumDT(parAcmYear, 0, -1, parAcmNo2, 0, 0, parAcpPayNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, Orderby, "2")


        ''二. 取得繳款內容
        Dim payDT As DataTable = DB.Prod.DAT.payInforDT.GetActPayInforDT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, Nothing)

        ' Every column is added without a type, so each one holds a String and numbers placed in
        ' it are stored as text.
        Dim repDT As New DataTable
        Dim Chk01, Chk02, Chk03, Chk04, Chk05 As String
        Dim Txb01, Txb02, Txb03, Txb04, Txb05 As String
        With repDT

            .Columns.Add("acmYear") '來文年度 +'/'
            .Columns.Add("acmWordNum") '文號+'/'
            .Columns.Add("PlanName") '內容1計畫
            .Columns.Add("OulName") '內容細部名稱
            .Columns.Add("acvMemo") '備註
            .Columns.Add("BgtPlanCode") '代碼3
            .Columns.Add("acvOutlayYear") '歲出保留(非當年度別)
            .Columns.Add("acvPlanCode") '計畫編號
            .Columns.Add("acvOutlayCode") '用途別科目編號
            .Columns.Add("D1") '金額(一)
            .Columns.Add("D2") '金額(二)
            .Columns.Add("D3") '金額(三)
            .Columns.Add("D4") '金額(四)
            .Columns.Add("D5") '金額(五)
            .Columns.Add("D6") '金額(六)
            .Columns.Add("D7") '金額(七)
            .Columns.Add("D8") '金額(八)
            .Columns.Add("D9") '金額(九)
            .Columns.Add("D10") '金額(十)
            .Columns.Add("CB1") '1.是否足數□ CheckBox1 acpInforData
            .Columns.Add("CB2") '2.是否一次□ CheckBox2  acpInforData
            .Columns.Add("CB3") '3.是否定期□ CheckBox3 acpInforData
            .Columns.Add("CB4") '4.是否按月□ CheckBox4  acpInforData
            .Columns.Add("CB5") '5.是否按年□ CheckBox5  acpInforData
            .Columns.Add("TB1") '1.在　　　　　　縣（市）支付 TextBox1 acpInforData
            .Columns.Add("TB2") '2.提出支領文件   TextBox2  acpInforData
            .Columns.Add("TB3") '3.於　　　　　　日通知   TextBox3  acpInforData
            .Columns.Add("TB4") '4.定於　　　　　　月　　日　支付   TextBox4  acpInforData
            .Columns.Add("TB5") '5.按　　　　　　月　　日　支付   TextBox5  acpInforData

            .Columns.Add("acpProdVisaKind") '動支方式代碼
            .Columns.Add("GroupNo")

            .Columns.Add("FullSubjectName")

        End With


        ' The marks and texts found here are shared by all report rows. With no payment-info rows,
        ' each mark is an empty box and each text is full-width spaces, so the form still shows
        ' blank fields.
        If payDT.Rows.Count > 0 Then

            ' Every payment-info row, including a single one, is read by the loop below.
            If payDT.Rows.Count - 1 >= 0 Then
                Dim q = payDT.Rows.Count - 1
                For i As Integer = 0 To q

                    ' acpInforNo picks which of the five form items a row fills. Rows numbered
                    ' outside 1 to 5 are ignored, and a later row with the same number overwrites
                    ' an earlier one.
                    Select Case payDT.Rows(i)("acpInforNo")
                        Case 1

                            ' An acpInforFlag of "1" prints a filled box. Any other value,
                            ' including null, which & "" turns into "", prints an empty box.
                            Chk01 = IIf(payDT.Rows(i)("acpInforFlag") & "" = "1", "■", "□")
                            ' Full-width spaces stand in for empty data so the blank still takes
                            ' up room on the printed line.
                            Txb01 = IIf(payDT.Rows(i)("acpInforData") & "" = "", "　　　", payDT.Rows(i)("acpInforData") & "")

                        Case 2

                            Chk02 = IIf(payDT.Rows(i)("acpInforFlag") & "" = "1", "■", "□")
                            Txb02 = IIf(payDT.Rows(i)("acpInforData") & "" = "", "　　　", payDT.Rows(i)("acpInforData") & "")


                        Case 3

                            Chk03 = IIf(payDT.Rows(i)("acpInforFlag") & "" = "1", "■", "□")
                            Txb03 = IIf(payDT.Rows(i)("acpInforData") & "" = "", "　　　", payDT.Rows(i)("acpInforData") & "")
                        Case 4

                            Chk04 = IIf(payDT.Rows(i)("acpInforFlag") & "" = "1", "■", "□")
                            Txb04 = IIf(payDT.Rows(i)("acpInforData") & "" = "", "　　　", payDT.Rows(i)("acpInforData") & "")

                        Case 5

                            Chk05 = IIf(payDT.Rows(i)("acpInforFlag") & "" = "1", "■", "□")
                            Txb05 = IIf(payDT.Rows(i)("acpInforData") & "" = "", "　　　", payDT.Rows(i)("acpInforData") & "")

                    End Select

                Next
            Else
                Chk01 = "□" : Txb01 = "　　　"
                Chk02 = "□" : Txb02 = "　　　"
                Chk03 = "□" : Txb03 = "　　　"
                Chk04 = "□" : Txb04 = "　　　"
                Chk05 = "□" : Txb05 = "　　　"
            End If
        Else
            Chk01 = "□" : Txb01 = "　　　"
            Chk02 = "□" : Txb02 = "　　　"
            Chk03 = "□" : Txb03 = "　　　"
            Chk04 = "□" : Txb04 = "　　　"
            Chk05 = "□" : Txb05 = "　　　"
        End If

        Dim GroupBy = ""

        ' Grouping by plan code and outlay code, taking V1's value before V's, gives one acmDT row
        ' per budget line. Each such row becomes one report row.
        GroupBy = " IsNull(V1.acvPlanCode, V.acvPlanCode) , IsNull(V1.acvOutlayCode, V.acvOutlayCode) "
        Dim acmDT = ReportGen.GetGen01DT(parAcmYear, 0, -1, parAcmNo2, 0, 0, parAcpPayNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, GroupBy, "2")


        ' Each pass turns one group into one report row, and GroupNo records its one-based
        ' position.
        For i As Integer = 0 To acmDT.Rows.Count - 1

            ' Picks the pay0DT rows of this group by outlay year, plan code, outlay code and
            ' prepay flag. Null codes compare as '' and a null prepay flag as '0'. An
            ' acvBgtKindSet of "1" in acmDT is compared with an empty kind set, while any other
            ' value is compared as written.
            pay0DT.DefaultView.RowFilter = "acvOutlayYear =" & acmDT.Rows(i)("acvOutlayYear") & " And acvPlanCode='" & acmDT.Rows(i)("acvPlanCode") & "' And IsNull(oulOutlayCode,'')=" & IIf(acmDT.Rows(i)("oulOutlayCode") & "" = "", "''", "'" & acmDT.Rows(i)("oulOutlayCode") & "'") & _
    " And  IsNull(acvPrePayFlag,'0') ='" & IIf(acmDT.Rows(i)("acvPrePayFlag") & "" = "", "0", acmDT.Rows(i)("acvPrePayFlag")) & "'  And IsNull(acvBgtKindSet,'') =" & IIf(acmDT.Rows(i)("acvBgtKindSet") & "" = "1", "''", "'" & acmDT.Rows(i)("acvBgtKindSet") & "'") & ""

            ' Joins the matching document numbers with line feeds, one per line in the acmWordNum
            ' cell. If no row matches, the cell is empty.
            Dim payTxt = ""
            For j As Integer = 0 To pay0DT.DefaultView.Count - 1
                If payTxt <> "" Then payTxt = payTxt & vbLf
                payTxt = payTxt & pay0DT.DefaultView(j)("acmWordNum") & ""
            Next


            Dim repRow As DataRow = repDT.NewRow
            repRow("GroupNo") = i + 1
            repRow("CB1") = Chk01
            repRow("CB2") = Chk02
            repRow("CB3") = Chk03
            repRow("CB4") = Chk04
            repRow("CB5") = Chk05
            repRow("TB1") = Txb01
            repRow("TB2") = Txb02
            repRow("TB3") = Txb03
            repRow("TB4") = Txb04

            repRow("TB5") = Txb05

            repRow("acmYear") = acmDT.Rows(i)("acmYear")
            repRow("acmWordNum") = payTxt

            repRow("PlanName") = acmDT.Rows(i)("PlanName")
            repRow("OulName") = acmDT.Rows(i)("OulName")
            repRow("acvMemo") = acmDT.Rows(i)("acvMemo")

            repRow("acvOutlayYear") = acmDT.Rows(i)("acvOutlayYear")
            repRow("acvPlanCode") = acmDT.Rows(i)("acvPlanCode")
            repRow("acvOutlayCode") = acmDT.Rows(i)("oulOutlayCode")

            repRow("acpProdVisaKind") = acmDT.Rows(i)("acpProdVisaKind")

            ' This combined code survives only for plans whose code starts with "321". The check
            ' further down blanks it for all others.
            repRow("BgtPlanCode") = acmDT.Rows(i)("plnAliasNo1") & acmDT.Rows(i)("OulCode1") & ""

            'acvPrePayFlag==1 -->預付:<計畫1內容> ：預付
            Dim pPlanName As String = ""

            ' Chooses the first part of the subject name. A prepay flag of "1" gives a
            ' prepaid-expense label over the plan name, and a code not starting with "321" gives
            ' the plan hierarchy. Otherwise the name comes from the kind set, and the budget code
            ' gets a year-and-letter prefix.
            If acmDT.Rows(i)("acvPrePayFlag") & "" = "1" Then
                pPlanName = "預付費用" & vbCr & acmDT.Rows(i)("PlanName")
            ElseIf Left(acmDT.Rows(i)("acvPlanCode") & "", 3) <> "321" Then
                '如果是<保留數用途別科目轉列支出>則用途別科目名稱..後面的 <應付歲出款>不用
                Dim PlanNameDT As DataTable = GetAllPlanName(acmDT.Rows(i)("acvOutlayYear"), acmDT.Rows(i)("acvPlanCode"))

                '依階層全列出,再以換行相連
                Dim PlanNameStr = ""
                ' Each level of the hierarchy goes on its own line, indented one more full-width
                ' space than the level above. For three levels the lines are indented by zero, one
                ' and two spaces.
                For pj As Integer = 0 To PlanNameDT.Rows.Count - 1
                    If pPlanName <> "" Then pPlanName &= vbCr
                    pPlanName &= PlanNameStr & PlanNameDT.Rows(pj)(0)
                    PlanNameStr &= "　"
                Next

            Else
                'acvBgtKindSet = 1: 應付歲出款-->在代碼3多一個應付歲出款單據代碼"Y"
                'acvBgtKindSet = 2: 歲出保留數準備-->在代碼3多一個單據代碼"W"
                Select Case acmDT.Rows(i)("acvBgtKindSet") & ""
                    Case "1"
                        pPlanName = "應付歲出款"
                        ' The outlay year is padded to three digits, so a year of 98 gives "098Y"
                        ' in front of the code. Kind set "2" below uses "W" the same way.
                        repRow("BgtPlanCode") = Right("000" & acmDT.Rows(i)("acvOutlayYear"), 3) & "Y" & repRow("BgtPlanCode")
                    Case "2"
                        pPlanName = "歲出保留數準備"
                        repRow("BgtPlanCode") = Right("000" & acmDT.Rows(i)("acvOutlayYear"), 3) & "W" & repRow("BgtPlanCode")
                    Case Else
                        pPlanName = ""
                End Select
                pPlanName = pPlanName & acmDT.Rows(i)("PlanName")


            End If

            ' Clears the code for every plan outside "321", including prepaid rows, so only "321"
            ' rows print a budget code.
            If Left(acmDT.Rows(i)("acvPlanCode") & "", 3) <> "321" Then
                repRow("BgtPlanCode") = ""
            End If

            '科目
            Dim pOulName1 As String = ""

            ' Lines are split by carriage returns: the plan part, then OulName1, then OulName. The
            ' plan line is left out when pPlanName is empty.
            repRow("FullSubjectName") = IIf(If(pPlanName, "") <> "", pPlanName & vbCr, "") & acmDT.Rows(i)("OulName1") & vbCr & acmDT.Rows(i)("OulName")

            Dim mDLen As String
            ' Val turns an empty or non-numeric acvMoney into 0. "#0" then writes it as a whole
            ' number with at least one digit, so zero becomes "0".
            mDLen = Format(Val(acmDT.Rows(i)("acvMoney") & ""), "#0")

            ' The "$" goes in the column just left of the highest digit. Only D1 to D10 exist, so
            ' an amount can have at most nine digits.
            Dim DOneVal = "D" & (mDLen.Length + 1).ToString
            repRow(DOneVal) = "$"

            ' D1 gets the units digit and higher columns get higher places. For 12345, D5 to D1
            ' get 1, 2, 3, 4, 5 and D6 gets "$". Columns above that stay empty.
            For j As Integer = mDLen.Length To 1 Step -1
                repRow("D" & j) = Mid(mDLen, mDLen.Length - j + 1, 1)
            Next

            repDT.Rows.Add(repRow)
        Next

        Return repDT

    End Function


    ''' <summary>
    ''' 開徵明細及繳款通知(合併列印)chose機關-Gen01 
    ''' </summary>
    ''' <param name="parAcmYear">會計年度</param>
    ''' <param name="parAcmNoPrv">開徵序號</param>
    ''' <param name="parAcpPayYear">(繳款單)年度</param>
    ''' <param name="parAcpPayNo">繳款書序號</param>
    ''' <remarks>原:指定繳款單號+非指定(均無須按鈕)
    ''' 新:指定繳款單-復刻繳款單內容(當年度)+(繳款單未指定時+分組開徵+當年+非當年)為分組開徵單號按愈來文年度+"/"文號(加逗號)串連</remarks>
    Public Shared Function GetGen02DT(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNoPrv As Integer, _
                                      ByVal parAcpPayYear As Integer, _
                                      ByVal parAcpPayNo As Integer, _
                                      Optional ByVal parAcmNo1 As Integer = -1, _
                                      Optional ByVal parAcmKidNum As String = Nothing, _
                                      Optional ByVal parAcmWordNum As String = Nothing, _
                                      Optional ByVal parAcmPassFlag As String = Nothing, _
                                      Optional ByVal parMarkUnitNo As String = Nothing, _
                                      Optional ByVal parWorkUnitNo As String = Nothing, _
                                      Optional ByVal parBgtUnitNo As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parVisaStageFlag As String = "2") As DataTable

        ''一. 復刻繳款單內容(當年度)   
        Dim dt As DataTable = ReportGen.GetGen02DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, Nothing, parVisaStageFlag)

        ''二. 逐筆填入報表欄位
        Dim repDT As New DataTable
        ' Holds one row per slip row from ReportGen.GetGen02DT, keeping the copied slip fields and
        ' the totals derived from them.
        With repDT
            '復刻繳款單資料,需要之欄位
            .Columns.Add("acmWordNum") '繳款單文號
            .Columns.Add("PrintDate") '日期
            .Columns.Add("AcmYear") '年度
            .Columns.Add("AcmMonth") '月份
            .Columns.Add("PayCnt") '次別
            .Columns.Add("TotalShouldPay") '應付總額
            .Columns.Add("TotalLastTime") 'TotalLastTime
            .Columns.Add("TotalThisTime") 'TotalThisTime
            .Columns.Add("TotalPay") 'TotalPay
            .Columns.Add("TotalUnPay") '尚未繳庫總額
            .Columns.Add("acpPayMonth") '付款月
            .Columns.Add("acpPayDay") '付款日
            .Columns.Add("acpPayDate") '付款年月日
            .Columns.Add("acmDate") '年度月份
        End With

        For i As Integer = 0 To dt.Rows.Count - 1
            Dim tmpRepRow As DataRow = repDT.NewRow

            Dim repRow As DataRow = dt.Rows(i)
            tmpRepRow("acmWordNum") = repRow("acmWordNum") & ""
            tmpRepRow("PrintDate") = "" '列印日期
            tmpRepRow("AcmYear") = repRow("AcmYear") & ""
            tmpRepRow("AcmMonth") = repRow("AcmMonth") & "" '月份
            tmpRepRow("PayCnt") = repRow("PayCnt") & "" '次別
            ' The amount due is the levied money less total adjustments. Val turns a missing value
            ' into 0, so 10000 with no adjustment gives 10000.
            tmpRepRow("TotalShouldPay") = Val(repRow("acmMoney") & "") - Val(repRow("TotalAdustMoney") & "") '應付總額
            tmpRepRow("TotalThisTime") = repRow("PayThisTime") & "" '本次應付總額
            tmpRepRow("TotalPay") = repRow("TotalPay") & "" '本次實付總額
            ' The amount paid before this time is the total paid less this payment, and it reads
            ' the two cells just filled above, so those must be set first. With a total paid of
            ' 6000 and 2000 paid this time, the result is 4000.
            tmpRepRow("TotalLastTime") = Val(tmpRepRow("TotalPay") & "") - Val(tmpRepRow("TotalThisTime") & "") '累計繳庫總額
            ' The amount still unpaid is the amount due less the total paid. For example, 9000 due
            ' with 6000 paid leaves 3000.
            tmpRepRow("TotalUnPay") = Val(tmpRepRow("TotalShouldPay") & "") - Val(tmpRepRow("TotalPay") & "") '尚未繳庫總額

            tmpRepRow("acpPayMonth") = repRow("acpPayMonth") '付款月
            tmpRepRow("acpPayDay") = repRow("acpPayDay") '付款日
            ' The pay date is built from acmYear, not from a separate pay year, plus the pay month
            ' and day. A null part becomes an empty piece between the labels.
            tmpRepRow("acpPayDate") = repRow("acmYear") & "年" & repRow("acpPayMonth") & "月" & repRow("acpPayDay") & "日"
            tmpRepRow("acmDate") = repRow("acmYear") & "年度" & repRow("acmMonth") & "月份"

            repDT.Rows.Add(tmpRepRow)
        Next

        Return repDT


    End Function

#End Region


End Class
