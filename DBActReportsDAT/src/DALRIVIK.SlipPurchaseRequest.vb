' Builds report data for payment slips and purchase-request forms. GetGen02SqlV1 assembles a SQL
' Server query that wraps the main record query from BaseAct.GetAllActMainSql as derived table DS
' and adds payment counts, visa amount sums, payment-date fields, a bar code and contract case
' data for each record. GetGen02DT runs query text from GetGen02Sql through GetDbTable and returns
' the table. GetPord01DT reads product rows and visa rows through ReportProd_DALRIVIK and flattens
' them into one form row with five product slots; when there are more than five products, all of
' them go to a second table instead. Its result is a SortedList keyed "DT1" for the form and "DT2"
' for that second table.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports DB.BaseSql.DAT
Imports DB.Prod.DAT
Imports DB.AttItems.DAT
Imports UI.FlowWebService.Web.DALRIVIK.KeepUrActPDFV1.v1
Imports DB.Base.DAT
Imports DB.Base.BIZ
Imports MyLibrary

Partial Public Class DALRIVIK
    ''' <summary>
    ''' Returns query text only and runs nothing. The integer pay year and pay number are written
    ''' into the text as literals. The record year, kind number, previous number, word number, the
    ''' three unit numbers, the where and order text and the visa stage flag are passed to
    ''' GetAllActMainSql, which produces the rows of DS.
    ''' </summary>
    Public Shared Function GetGen02SqlV1(parAcmYear As Integer, parAcmNoPrv As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, Optional parAcmNo1 As Integer = -1, Optional parAcmKidNum As String = Nothing, Optional parAcmWordNum As String = Nothing, Optional parAcmPassFlag As String = Nothing, Optional parMarkUnitNo As String = Nothing, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parVisaStageFlag As String = "2") As String
        ' PayCnt1 counts payments of any kind in parAcpPayYear up to parAcpPayNo. PayCnt counts
        ' only payments whose kind is '0' or NULL and whose pay year equals their record year: all
        ' such payments from earlier record years with the same acmNo, plus those up to
        ' parAcpPayNo in DS.acmYear. With two payments in year 1 and pay numbers 1 to 4 in year 2,
        ' DS.acmYear 2 and parAcpPayNo 3 give 2 + 3 = 5. acmMoney1 is DS.acmMoney with NULL as 0.
        ' The last column repeats parAcpPayNo as a constant on every row.
        Dim Sql As String = ""
        ' Each subquery matches DS on acmYear, acmNo and acmNo1, and a NULL DS.acmNo1 counts as 0.
        ' A visa row joins its payment through ISNULL(acmNoPrv, acmNo), so a visa that carries a
        ' previous number is matched on that number. When acpPassFlag is '1' the pass amount is
        ' used, falling back to the plain amount and then to 0; otherwise the plain amount is
        ' used. TotalPay and TotalAdustMoney cover pay numbers up to parAcpPayNo, while
        ' PayThisTime covers only parAcpPayNo. A Sum over no rows gives NULL. acpPayMonth,
        ' acpPayDay, acpPassDate and the BarCode number are scalar subqueries: more than one
        ' matching payment raises an error, and none gives NULL. BarCode is acmWordNum, a dash and
        ' the pay number, so A12 and 3 give "A12-3". acmMoney falls back to DS.acmMoney when no
        ' actVisa2 row matches, and that match also treats a NULL DS.acmNo1 as 0. AgentName
        ' needs basBaseData to hold at most one row.
        Sql += "  Select  " & vbCrLf _
            & "                     (  Select Count(*)  From  actPay  Where  acmYear = DS.acmYear AND acmNo = DS.acmNo   " & vbCrLf _
            & "                                                                                  AND acmNo1 = IsNull(DS.acmNo1, 0) and acpPayYear =" & parAcpPayYear & " And acpPayNo <= " & parAcpPayNo & vbCrLf _
            & "                      ) AS PayCnt1    " & vbCrLf _
            & "                   , ( Select Count(*) From actPay PD Where PD.acmYear <= DS.acmYear  " & vbCrLf _
            & "                                       And IsNull(PD.acpPayKind,'0')='0' AND PD.acmNo = DS.acmNo AND PD.acmNo1 = IsNull(DS.acmNo1, 0)  " & vbCrLf _
            & "                                       And PD.acpPayYear=PD.acmYear  " & vbCrLf _
            & "                                       And (  " & vbCrLf _
            & "                                               (PD.acmYear= DS.acmYear  And acpPayNo <= " & parAcpPayNo & ")  Or (PD.acmYear < DS.acmYear) " & vbCrLf _
            & "                                           )  " & vbCrLf _
            & "                       ) As PayCnt " & vbCrLf _
            & "                  , (  Select Sum(Case When IsNull(PD.acpPassFlag,'0') = '1' Then IsNull( IsNull(acvPassMoney, acvMoney), 0)  Else IsNull(acvMoney,0)  END) AS TotalPay  " & vbCrLf _
            & "                                          From actPayVisa PVD   " & vbCrLf _
            & "                                                          Join actPay PD On PD.acmYear = PVD.acmYear And PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo) " & vbCrLf _
            & "                                                                                  And PD.acpPayYear = PVD.acpPayYear And PD.acpPayNo = PVD.acpPayNo " & vbCrLf _
            & "                                          Where   (PVD.acmYear =DS.acmYear ) AND   (PVD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PVD.acpPayYear = " & parAcpPayYear & " ) And PVD.acpPayNo <=  " & parAcpPayNo & vbCrLf _
            & "                     ) AS TotalPay  " & vbCrLf _
            & "                  , (   Select  Sum(Case When IsNull(PD.acpPassFlag,'0') = '1'  Then IsNull( IsNull(acvPassAdjustMoney, acvAdjustMoney),0) Else  IsNull(acvAdjustMoney,0)  End ) As TotalAdjustMoney  " & vbCrLf _
            & "                                          From actPayVisa PVD " & vbCrLf _
            & "                                                          Join actPay PD ON PD.acmYear = PVD.acmYear AND PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf _
            & "                                                                                  AND PD.acpPayYear = PVD.acpPayYear AND PD.acpPayNo = PVD.acpPayNo " & vbCrLf _
            & "                                          Where  (PVD.acmYear = DS.acmYear ) AND  (PVD.acmNo =DS.acmNo )  " & vbCrLf _
            & "                                              And  (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND (PVD.acpPayYear = " & parAcpPayYear & " )  And PVD.acpPayNo <=  " & parAcpPayNo & vbCrLf _
            & "                      ) As TotalAdustMoney   " & vbCrLf _
            & "                  , (  Select Sum(Case When IsNull(PD.acpPassFlag,'0') = '1' Then IsNull( IsNull(acvPassMoney, acvMoney), 0)  Else IsNull(acvMoney,0)  END) AS TotalPay  " & vbCrLf _
            & "                                          From actPayVisa PVD   " & vbCrLf _
            & "                                                          Join actPay PD On PD.acmYear = PVD.acmYear And PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo) " & vbCrLf _
            & "                                                                                  And PD.acpPayYear = PVD.acpPayYear And PD.acpPayNo = PVD.acpPayNo " & vbCrLf _
            & "                                          Where   (PVD.acmYear =DS.acmYear ) AND   (PVD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PVD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf _
            & "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf _
            & "                     ) AS PayThisTime  " & vbCrLf _
            & "                   , IsNull(( Select Sum(acvMoney) From actVisa2 PV2D Where PV2D.acmYear=DS.acmYear And IsNull(PV2D.acmNoPrv, PV2D.acmNo)=DS.acmNo And PV2D.acmNo1= IsNull(DS.acmNo1, 0)), DS.acmMoney)  As acmMoney " & vbCrLf _
            & "                  , IsNull(DS.acmMoney,0) As acmMoney1, DS.acmWordNum, DS.acmYear, DS.acmMonth   " & vbCrLf _
            & "                  , (  Select acpPayMonth  " & vbCrLf _
            & "                                          From actPay PD " & vbCrLf _
            & "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf _
            & "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf _
            & "                     ) AS acpPayMonth  " & vbCrLf _
            & "                  , (  Select acpPayDay  " & vbCrLf _
            & "                                          From actPay PD " & vbCrLf _
            & "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf _
            & "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf _
            & "                     ) AS acpPayDay  " & vbCrLf _
            & "                  , (  Select acpPassDate  " & vbCrLf _
            & "                                          From actPay PD " & vbCrLf _
            & "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf _
            & "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf _
            & "                     ) AS acpPassDate  " & vbCrLf _
            & "                  , (SELECT sysOrgName FROM basBaseData) AS AgentName " & vbCrLf _
            & "                  , (DS.acmWordNum+'-'+CONVERT(VARCHAR,(  Select acpPayNo " & vbCrLf _
            & "                                                          From actPay PD " & vbCrLf _
            & "                                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf _
            & "                                                          And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear =" & parAcpPayYear & " ) " & vbCrLf _
            & "                                                          And (PD.acpPayNo=" & parAcpPayNo & ") " & vbCrLf _
            & "                    ))) AS BarCode,CT.cmtCaseNum,'(' + CT.cmtCaseName + ')' AS cmtCaseName " & vbCrLf _
            & "                   , " & parAcpPayNo & " As acpPayNo " & vbCrLf

        Dim ActMainSqlClause As String
        ' The main query is placed in parentheses and aliased DS, which is the alias every
        ' subquery in the select list refers to.
        Sql += "  From (  " & vbCrLf
        ' The where and order text are handed to GetAllActMainSql rather than appended here, so
        ' they act inside the inner query that forms DS. parAcpPayNo and the visa stage flag are
        ' passed along too.
        Sql += DB.BaseSql.DAT.BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, 0, parAcmNoPrv, parAcmWordNum, "-1", 0, 0, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcpPayNo, 0, 0, -1, ActMainSqlClause, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, Nothing, "")
        Sql += " ) DS  " & vbCrLf
        ' The left join keeps every DS row even without a contract; the CT columns are then NULL,
        ' and '(' + NULL + ')' yields NULL under SQL Server's default null concatenation. ISNULL
        ' on both sides lets a NULL acmNo1 match 0. If several treaty rows match one record, that
        ' record appears once for each of them.
        Sql += " LEFT OUTER JOIN (SELECT CTM.acmYear,CTY.* FROM cmtMain CTM INNER JOIN cmtTreaty CTY ON CTM.cmmYear=CTY.cmmYear AND CTM.cmmNo=CTY.cmmNo) CT " & vbCrLf & " ON DS.acmYear=CT.acmYear AND DS.acmNo=CT.acmNo AND ISNULL(DS.acmNo1,0)=ISNULL(CT.acmNo1,0) " & vbCrLf

        Return Sql
    End Function

    ''' <summary>
    ''' Gets its query text from GetGen02Sql, passing every argument in the same order, and returns
    ''' the DataTable that GetDbTable produces from it.
    ''' </summary>
    Public Shared Function GetGen02DT(parAcmYear As Integer, parAcmNoPrv As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, Optional parAcmNo1 As Integer = -1, Optional parAcmKidNum As String = Nothing, Optional parAcmWordNum As String = Nothing, Optional parAcmPassFlag As String = Nothing, Optional parMarkUnitNo As String = Nothing, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parVisaStageFlag As String = "2") As System.Data.DataTable
        Dim StrSql As String = GetGen02Sql(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag)

        ' Both start as Nothing when they are handed to GetDbTable; this method opens no
        ' connection or transaction itself.
        Dim Cn As SqlConnection = Nothing
        Dim Tr As SqlTransaction = Nothing
        Return GetDbTable(StrSql, Nothing, Cn, Tr, -1)
    End Function

    '當月份請購明細表
    Public Shared Function GetPord01DT(parAcmYear As Integer, parAcmNo As Integer, Optional parAcmKidNum As String = Nothing, Optional parAcmWordNum As String = Nothing, Optional parAcmPassFlag As Integer = -1, Optional parMarkUnitNo As String = Nothing, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional parAcmNo1 As Integer = -1, Optional parPage1Qty As Integer = 6, Optional parPage2Qty As Integer = 42, Optional parRptStype As String = "0", Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parCn As SqlClient.SqlConnection = Nothing) As SortedList
        ' Number of product slots on the main form. It sets how many numbered columns each slot
        ' label gets and also the item count above which products move to DT2, so changing it
        ' changes both.
        Dim Page_ProdCnt As Integer = 5     '表格內容筆數

        Dim Dt As New System.Data.DataTable  '表格內容
        Dim Dt2 As New System.Data.DataTable '附表內容
        Dim I As Integer, Prod As String = "", ProdQry As Integer = 0, EtcCaseMemo As String = "", ProdQry2 As Integer = 0, C As SqlClient.SqlConnection, De As Double = 0, memo As String = ""
        Dim dtP As System.Data.DataTable
        Dim DtT As System.Data.DataTable, dtTT As System.Data.DataTable, SelTxt As String = "", Cnt As Integer = 0

        ' Header 設定
        With Dt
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
            .Columns.Add("分機")
            .Columns.Add("預算科目")

            ' Each of the seven labels gets a numbered column for every slot, so with five slots
            ' this adds 35 columns named like 品名1 to 品名5.
            For Each Txt As String In "列管,品名,規格,單位,數量,單價,總價".Split({","}, StringSplitOptions.None)
                For Cnt = 1 To Page_ProdCnt
                    .Columns.Add(Txt & Cnt)
                Next
            Next


        End With

        Dim Str As String
        With Dt2
            .Columns.Add("動支編號")
            .Columns.Add("AgentName")

            ' The attachment table uses the same seven labels without a number, because it holds
            ' one row per product.
            For Each Txt As String In "列管,品名,規格,單位,數量,單價,總價".Split({","}, StringSplitOptions.None)
                .Columns.Add(Txt)
            Next
        End With


        Prod = ""
        ProdQry = 0
        De = 0

        memo = ""
        ' Product rows for the record; their order sets both the order of lines in the 規格 text and
        ' the slot each product fills.
        DtT = ReportProd_DALRIVIK.GetProd01ProdData(parAcmYear, parAcmWordNum, 0, parAcmNo1, -1, Nothing, Nothing, Nothing)

        ' SelectDistinct takes the table name as well as the table, so the name is set first. dtTT
        ' supplies the acdMemo values that become the purpose text.
        DtT.TableName = "PordData"
        With New DB.Base.BIZ.DataSetHelper
            dtTT = .SelectDistinct("PordData", DtT, "acdMemo")
        End With

        If DtT.Rows.Count > 0 Then
            With DtT
                For I = 0 To .Rows.Count - 1

                    ' Lines are joined with vbLf, so the text has no leading or trailing line
                    ' break.
                    If Prod <> "" Then
                        Prod += vbLf
                    End If

                    ' The price is formatted with two decimals and then ".00" is removed, so 1200
                    ' gives "1,200" while 12.5 gives "12.50". The subtotal uses "#,#", so 3500
                    ' gives "3,500".
                    Prod += .Rows(I).Item("acdProdName") & "　規格：" & .Rows(I).Item("acdProdRule") & "　數量：" & .Rows(I).Item("acdProdQry") & "" & " " & .Rows(I).Item("acdProdUnit") & "" & "　單價：" & Format(Val(.Rows(I).Item("acdProdPrice") & ""), "#,#.00").Replace(".00", "") & "　小計：" & Format(Val(.Rows(I).Item("acdMoney") & ""), "#,#")
                    ' Val reads the number up to the first character it cannot parse, so an empty
                    ' or NULL field adds 0. ProdQry is an Integer, so each added quantity is
                    ' converted to a whole number.
                    ProdQry += Val(.Rows(I).Item("acdProdQry") & "")
                    De += Val(.Rows(I).Item("acdMoney") & "")
                Next
            End With

            With dtTT
                For I = 0 To .Rows.Count - 1
                    ' Empty memos are skipped, and the remaining memos are joined with vbLf.
                    If .Rows(I).Item("acdMemo") & "" <> "" Then
                        If EtcCaseMemo <> "" Then
                            EtcCaseMemo += vbLf
                        End If
                        EtcCaseMemo += .Rows(I).Item("acdMemo") & ""
                    End If

                Next
            End With
        End If


        Dim rowT As System.Data.DataRow

        '業務計畫
        Dim PlanCode As String = ""
        Dim PlanName As String = ""
        Dim ActAIDCode As String = ""
        Dim Outlay As String = ""
        Dim PlanOutLayAll As String = ""
        ' Visa rows for the record. Row 0 supplies the form's header fields below, and every row
        ' contributes a budget line.
        DtP = ReportProd_DALRIVIK.GetProd01VisaData(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt)
        With DtP

            For I = 0 To .Rows.Count - 1
                ' Only consecutive rows are grouped. Rows with plan codes P1, P1, P2 give the P1
                ' plan name with two outlay lines, then the P2 plan name with one. A P1 row that
                ' comes again after P2 would repeat the P1 name. Because PlanCode starts as "", a
                ' first row with an empty plan code takes the Else branch and gets no plan name.
                If PlanCode <> .Rows(I).Item("acvPlanCode") & "" Then
                    If PlanOutLayAll <> "" Then
                        PlanOutLayAll += vbLf
                    End If
                    ' The plan name text is followed by vbCr and then the outlay code and outlay
                    ' name. Separate entries are joined with vbLf, so the two break characters
                    ' have different roles in 預算科目.
                    PlanOutLayAll += (ReportProd_DALRIVIK.GetPordRptPlanName(.Rows(I).Item("acvOutlayYear"), .Rows(I).Item("acvPlanCode"), New List(Of Integer)({-2, 99}), vbCr) & vbCr) & .Rows(I).Item("acvOutlayCode") & "" & " " & .Rows(I).Item("oulOutlayName") & ""
                    PlanCode = .Rows(I).Item("acvPlanCode") & ""

                Else

                    If PlanOutLayAll <> "" Then
                        PlanOutLayAll += vbLf
                    End If
                    PlanOutLayAll += .Rows(I).Item("acvOutlayCode") & "" & " " & .Rows(I).Item("oulOutlayName") & ""
                End If
            Next

        End With

        ' Every header field is read from DtP.Rows(0), so DtP needs at least one row here; on an
        ' empty table, Rows(0) throws.
        rowT = Dt.NewRow
        With DtP
            rowT("請辦單位") = .Rows(0).Item("WorkDepName") & ""
            rowT("請辦日期") = .Rows(0).Item("acmMarkDate") & ""
            rowT("需要日期") = .Rows(0).Item("acmRequireDate") & ""
            rowT("業務計畫") = PlanName

            rowT("用途別") = ActAIDCode

            ' Uses acmMemo as the name, and falls back to acmSubMemo when acmMemo is empty or
            ' NULL.
            rowT("名稱") = If(Not String.IsNullOrEmpty(.Rows(0).Item("acmMemo") & ""), .Rows(0).Item("acmMemo") & "", .Rows(0).Item("acmSubMemo") & "")
            rowT("規格") = Prod
            rowT("用途說明") = EtcCaseMemo
            rowT("採購方式") = .Rows(0).Item("acmProdMethod") & ""
            ' "#,0" prints zero as "0", so a missing amount shows as "$0"; 45000 gives "45,000".
            rowT("估價情形1") = .Rows(0).Item("acmProdFactory1") & "　$" & Format(Val(DtP.Rows(0).Item("acmProdMoney1") & ""), "#,0")
            ' The second quote is written only when a second factory is named; otherwise 估價情形2
            ' stays DBNull.
            If DtP.Rows(0).Item("acmProdFactory2") & "" <> "" Then
                rowT("估價情形2") = DtP.Rows(0).Item("acmProdFactory2") & "　$" & Format(Val(DtP.Rows(0).Item("acmProdMoney2") & ""), "#,0")
            End If
            rowT("辦理結果") = .Rows(0).Item("acmProdResult") & ""
            rowT("動支編號") = .Rows(0).Item("acmWordNum") & ""
            rowT("AgentName") = .Rows(0).Item("AgentName") & ""
            rowT("請購數量") = ProdQry
            rowT("預估金額") = De.ToString("#,0")
            rowT("acmEtcPayment") = .Rows(0).Item("acmEtcPayment") & ""
            rowT("分機") = .Rows(0).Item("acmExt") & ""
            rowT("預算科目") = PlanOutLayAll

            ' With more than five products, only 品名1 holds "(詳附表)" and the other slot columns stay
            ' empty, because the items are listed in DT2.
            If DtT.Rows.Count > Page_ProdCnt Then
                rowT("品名1") = "(詳附表)"   '在表格內不秀
            ElseIf DtT.Rows.Count <= Page_ProdCnt Then
                ' Product I-1 fills slot I. With three products, slots 1 to 3 are filled and slots
                ' 4 and 5 stay empty. 列管 shows "ˇ" when StringExt.GetBoolean reports true for
                ' acdControlledItem.
                For I = 1 To DtT.Rows.Count
                    rowT("列管" & I) = If(StringExt.GetBoolean(DtT.Rows(I - 1).Item("acdControlledItem") & ""), "ˇ", "")
                    rowT("品名" & I) = DtT.Rows(I - 1).Item("acdProdName") & ""
                    rowT("規格" & I) = DtT.Rows(I - 1).Item("acdProdRule") & ""
                    rowT("單位" & I) = DtT.Rows(I - 1).Item("acdProdUnit") & ""
                    rowT("數量" & I) = Val(DtT.Rows(I - 1).Item("acdProdQry") & "")
                    ' "#,#.####" keeps up to four decimals and drops trailing zeros, so 12.5 gives
                    ' "12.5" and 1200 gives "1,200".
                    rowT("單價" & I) = Format(Val(DtT.Rows(I - 1).Item("acdProdPrice") & ""), "#,#.####")
                    rowT("總價" & I) = Format(Val(DtT.Rows(I - 1).Item("acdMoney") & ""), "#,#")
                Next
            End If
        End With

        Dt.Rows.Add(rowT)


        ' DT2 gets rows only in the overflow case; otherwise it keeps its columns but has no rows.
        ' In the overflow case, each row repeats the word number and agent name so the attachment
        ' can stand alone.
        If DtT.Rows.Count > Page_ProdCnt Then
            For Each tmpRow As System.Data.DataRow In DtT.Rows
                Dim tmpNewRow As System.Data.DataRow = Dt2.NewRow
                If DtP.Rows.Count > 0 Then
                    tmpNewRow("動支編號") = DtP.Rows(0).Item("acmWordNum") & ""
                    tmpNewRow("AgentName") = DtP.Rows(0).Item("AgentName") & ""
                End If
                tmpNewRow("列管") = If(StringExt.GetBoolean(tmpRow.Item("acdControlledItem") & ""), "ˇ", "")
                tmpNewRow("品名") = tmpRow.Item("acdProdName") & ""
                tmpNewRow("規格") = tmpRow.Item("acdProdRule") & ""
                tmpNewRow("單位") = tmpRow.Item("acdProdUnit") & ""
                tmpNewRow("數量") = Val(tmpRow.Item("acdProdQry") & "")
                tmpNewRow("單價") = Format(Val(tmpRow.Item("acdProdPrice") & ""), "#,#.####")
                tmpNewRow("總價") = Format(Val(tmpRow.Item("acdMoney") & ""), "#,#")

                Dt2.Rows.Add(tmpNewRow)
            Next
        End If

        ' Callers read the tables by the keys "DT1" and "DT2". DT1 always holds exactly one row.
        Dim ResultSt = New SortedList
        ResultSt.Add("DT1", Dt)
        ResultSt.Add("DT2", Dt2)

        Return ResultSt
    End Function
End Class
