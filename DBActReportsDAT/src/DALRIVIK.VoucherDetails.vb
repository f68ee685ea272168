Imports System.Data.SqlClient
Imports MyLibrary

Partial Public Class DALRIVIK

    ''' <summary>
    ''' from ActUI06_090-12 批次傳票明細表(以計畫科目平行合併), ActUI06_090_1-1 批次傳票明細表1(以計畫科目平行合併)
    ''' 取得收付編號排序之付款傳票資料的資料，多筆案件不分支出科
    ''' </summary>
    ''' <remarks>from ActUI06_090-12 [ModParams]付款傳票明細表(新會計年度科目)、ActUI06_090_1-1 [ModParams]付款傳票明細表(舊會計年度科目)</remarks>
    Public Shared Function GetCase01DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                    , Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcmPassFlag As Integer = -1 _
                                    , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing _
                                    , Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parAcmNo1 As Integer = -1 _
                                    , Optional ByVal parPage1Qty As Integer = 6, Optional ByVal parPage2Qty As Integer = 42 _
                                    , Optional ByVal parRptStype As String = "0" _
                                    , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
                                    , Optional ByVal parOulLevel As Integer = 99, Optional ByVal parIsSumOul As Boolean = False _
                                    ) As DataTable

        ' All twelve columns are added by name only, so they hold strings; 金額 ends up storing the
        ' text of the number that Val returns.
        Dim sumDt As New DataTable
        With sumDt
            .Columns.Add("請辦單位")
            .Columns.Add("請辦日期")
            .Columns.Add("事由")
            .Columns.Add("業務計畫")
            .Columns.Add("用途別")
            .Columns.Add("年度")
            .Columns.Add("月份")
            .Columns.Add("金額")
            .Columns.Add("用途說明")
            .Columns.Add("動支編號")
            .Columns.Add("AgentName")
            .Columns.Add("acmEtcPayment")
        End With
        Dim rowNo As Integer = 0

        ' Fetches the case rows and passes the filter and SQL-fragment arguments through. When
        ' nothing is found, the empty twelve-column table is returned unchanged.
        Dim dt As DataTable = ReportProd_DALRIVIK.GetCaseDataDT(parAcmYear _
                    , parAcmKidNum, parAcmWordNum, parAcmPassFlag _
                    , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, "2", Nothing, parCn)

        If dt.Rows.Count > 0 Then
            With dt
                ' Builds one output row per fetched row. Each `& ""` turns a DBNull field into an
                ' empty string, so a missing value never throws.
                For rowNo = 0 To .Rows.Count - 1
                    Dim newRow As DataRow = sumDt.NewRow
                    newRow("請辦單位") = .Rows(rowNo)("WorkDepName") & ""
                    newRow("請辦日期") = .Rows(rowNo)("acmMarkDate") & ""
                    newRow("事由") = .Rows(rowNo)("acmSubMemo") & ""
                    ' Plan code and plan name are joined with no separator. For example, code
                    ' "ABC" with name "Road" becomes "ABCRoad".
                    newRow("業務計畫") = .Rows(rowNo)("acvPlanCode") & "" & .Rows(rowNo)("plnPlanName") & ""
                    ' The default of 99 keeps the row's own outlay code and name. Any other level
                    ' looks up the ancestor of that outlay code at the requested level.
                    If parOulLevel <> 99 Then
                        ' Runs one lookup for each row, passing the report year and the row's
                        ' outlay code. It returns that code's entries across the levels.
                        Dim oulDT As DataTable = DB.Act.DAT.SQL.codOutlayCode.SelectAllLevelData(Nothing, Nothing, Nothing, parAcmYear, .Rows(rowNo)("acvOutlayCode").ToString, "")
                        Dim acvOulView As DataView = oulDT.DefaultView
                        ' Keeps only entries whose oulLevel equals the requested level, compared
                        ' as a quoted text literal.
                        acvOulView.RowFilter = "oulLevel='" & parOulLevel.ToString & "'"
                        ' When several entries match, the first one in the view supplies both the
                        ' code and the name.
                        If acvOulView IsNot Nothing AndAlso acvOulView.Count > 0 Then
                            newRow("用途別") = String.Format("{0}{1}", acvOulView(0)("oulOutlayCode"), acvOulView(0)("oulOutlayName"))
                            ' Clears the filter on the lookup table's default view once the value
                            ' has been read.
                            acvOulView.RowFilter = ""
                        Else
                            ' No entry exists at the requested level, so the row falls back to its
                            ' own outlay code and name, the same as the level-99 path.
                            newRow("用途別") = .Rows(rowNo)("acvOutlayCode") & "" & .Rows(rowNo)("oulOutlayName") & ""
                        End If
                    Else
                        newRow("用途別") = .Rows(rowNo)("acvOutlayCode") & "" & .Rows(rowNo)("oulOutlayName") & ""
                    End If
                    newRow("年度") = .Rows(rowNo)("acmYear2") & ""
                    newRow("月份") = .Rows(rowNo)("acvBgtMonth") & ""
                    ' Val reads the leading numeric part of the amount. An empty or non-numeric
                    ' value gives 0, so such rows add nothing when amounts are summed below.
                    newRow("金額") = Val(.Rows(rowNo)("acvMoney") & "")
                    newRow("用途說明") = .Rows(rowNo)("acvMemo") & ""
                    newRow("動支編號") = .Rows(rowNo)("acmWordNum") & ""
                    newRow("AgentName") = .Rows(rowNo)("AgentName") & ""
                    newRow("acmEtcPayment") = .Rows(rowNo)("acmEtcPayment") & ""
                    sumDt.Rows.Add(newRow)
                Next

                ' Collapses rows that share year, plan and outlay into one row and sums their
                ' amounts. For example, two rows with amounts 100 and 250 become one row of 350.
                ' Every other column takes the largest string in the group, compared as text, so
                ' it may come from a different source row than the other columns. The table is
                ' rebuilt from the Select list, so the grouping keys come first.
                If parIsSumOul = True Then
                    '將年度、業務計畫、用途別相同的金額加總
                    sumDt = (From row In sumDt
                             Group row By k = New With {Key .年度 = Val(row.Item("年度")),
                                                  Key .業務計畫 = row.Item("業務計畫").ToString,
                                                  Key .用途別 = row.Item("用途別").ToString
                                          }
                                Into g = Group
                             Select 年度 = k.年度,
                                    業務計畫 = k.業務計畫,
                                    用途別 = k.用途別,
                                    請辦單位 = g.Max(Function(x) x.Item("請辦單位").ToString),
                                    請辦日期 = g.Max(Function(x) x.Item("請辦日期").ToString),
                                    事由 = g.Max(Function(x) x.Item("事由").ToString),
                                    月份 = g.Max(Function(x) x.Item("月份").ToString),
                                    金額 = g.Sum(Function(x) Val(x.Item("金額").ToString)),
                                    用途說明 = g.Max(Function(x) x.Item("用途說明").ToString),
                                    動支編號 = g.Max(Function(x) x.Item("動支編號").ToString),
                                    AgentName = g.Max(Function(x) x.Item("AgentName").ToString),
                                    acmEtcPayment = g.Max(Function(x) x.Item("acmEtcPayment").ToString)
                             ).ToDataTable
                End If

            End With
        End If

        ' Returns the detail rows when summing is off, or the grouped rows when it is on.
        Return sumDt
    End Function

    ''' <summary>
    ''' Builds SQL that lists each distinct 7-character plan-code prefix among one year's payment
    ''' visas. Its joins and most filters mirror GetGen01Sql, so each returned prefix can be passed
    ''' back as that method's parAcvPlanCode. One difference is the acmNo1 filter, which here tests
    ''' PV.acmNo1 rather than the actMain1 row.
    ''' </summary>
    Private Shared Function GetAcvPlanCodeGroupSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                    , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                    , Optional ByVal parAcmNo1 As Integer = 0 _
                                    , Optional ByVal parPrintAddVisaFlag As String = "0" _
                                    ) As String
        Dim Sql As String = ""
        ' Pads the effective plan code with four zeros and keeps the first 7 characters. For
        ' example, "ABCDE" becomes "ABCDE00", and a 9-character code is cut to its first 7. A
        ' value from actPayVisa1 wins over actPayVisa whenever a matching row exists.
        Sql &= "SELECT SUBSTRING(IsNull(PV1.acvPlanCode, PV.acvPlanCode) + '0000',1,7) AS acvPlanCode " & vbCrLf
        ' The year is an Integer, so it is concatenated without quotes. The pay header is matched
        ' on acmNoPrv when that is set, otherwise on acmNo.
        Sql &= "       From ( actPayVisa PV Join actPay P On PV.acmYear=" & parAcmYear & " And P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo) " & vbCrLf
        ' actPayVisa1 is inner-joined to actPay1 inside the left join. A PV1 row therefore
        ' contributes only when it has its pay header, and otherwise every PV1 column is NULL.
        Sql &= "               Left Join ( actPayVisa1 PV1 Join actPay1 P1 On PV1.acmYear=" & parAcmYear & "  And PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv, PV1.acmNo) =P1.acmNo " & vbCrLf
        Sql &= "                               And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1 =PV1.acpPayNo1 " & vbCrLf
        Sql &= "                           ) " & vbCrLf
        ' PV1 must agree with PV on every key column listed, so each PV row pairs only with its
        ' own revision rows.
        Sql &= "                   On PV.acmYear =PV1.acmYear And PV.acmNo=PV1.acmNo And PV.acvNo=PV1.acvNo " & vbCrLf
        Sql &= "                                        And PV.acmNo1=PV1.acmNo1 And PV.acvNo1=PV1.acvNo1 " & vbCrLf
        Sql &= "                                        And PV.acmNo2=PV1.acmNo2 And PV.acvNo2=PV1.acvNo2 " & vbCrLf
        Sql &= "                                        And PV.acpPayYear=PV1.acpPayYear And PV.acpPayNo=PV1.acpPayNo And PV.acvSubNo=PV1.acvSubNo " & vbCrLf
        Sql &= "               Left Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf
        Sql &= "               LEFT JOIN actMain M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        Sql &= "               Left Join codPlanCode PN On PN.codCodeVer=IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And PN.plnPlanCode=IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf
        Sql &= "               Left Join codOutlayCode O On O.codCodeVer=IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And O.oulOutlayCode=IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) " & vbCrLf
        ' "1=1" lets every optional condition below begin with And, whichever of them are added.
        Sql &= "   WHERE 1=1 " & vbCrLf
        Sql &= "   AND PV.acmYear= " & parAcmYear & vbCrLf

        ' In VB, comparing a String with Nothing treats Nothing as "". A Nothing or empty word
        ' number therefore adds no filter.
        If parAcmWordNum <> Nothing Then
            ' With flag "0", the filter matches the top word number, falling back to the record's
            ' own word number. Any other flag matches only acmWordNum. Doubling single quotes
            ' keeps the value inside the SQL literal.
            If parPrintAddVisaFlag = "0" Then
                Sql &= "         And   IsNull(M.acmTopWordNum, M.acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
            Else
                Sql &= "         And   IsNull(M.acmWordNum,'')='" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
            End If
        End If
        ' Any nonzero case number filters, negatives included. The comparison uses the same
        ' previous-or-own number as the join.
        If parAcmNo <> 0 Then
            Sql &= "         And  IsNull(PV.acmNoPrv, PV.acmNo)= " & parAcmNo & vbCrLf
        End If

        ' Only positive values filter. A NULL acmNo1 is treated as 0.
        If parAcmNo1 > 0 Then
            Sql &= "      And   ISNULL(PV.acmNo1,0)= " & parAcmNo1 & vbCrLf
        End If

        If parAcpPayYear <> 0 Then
            Sql &= "         And PV.acpPayYear= " & parAcpPayYear & vbCrLf
        End If

        If parAcpPayNo > 0 Then
            Sql &= "         And PV.acpPayNo= " & parAcpPayNo & vbCrLf
        End If

        ' PV1 is left-joined, so filtering on PV1.acpPayNo1 also drops every row that has no PV1
        ' match.
        If parAcpPayNo1 > 0 Then
            Sql &= "         And PV1.acpPayNo1= " & parAcpPayNo1 & vbCrLf
        End If
        ' Groups on the same expression as the SELECT, giving one row per distinct prefix. The
        ' statement ends without a trailing line break.
        Sql &= " GROUP BY SUBSTRING(IsNull(PV1.acvPlanCode, PV.acvPlanCode) + '0000',1,7) "

        Return Sql
    End Function

    ''' <summary>
    ''' from ActUI06_090-12 [ModParams]付款傳票明細表(新會計年度科目)、ActUI06_090_1-1 [ModParams]付款傳票明細表(舊會計年度科目)
    ''' </summary>
    ''' <remarks>已針對ActUI06_090-12 及ActUI06_090_1-1 增加SQL參數acmNo1,方便UI使用該參數</remarks>
    Private Shared Function GetGen01Sql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                    , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                    , Optional ByVal parAcmNo1 As Integer = 0 _
                                    , Optional ByVal parAcvPlanCode As String = Nothing _
                                    , Optional ByVal parVisaStage As String = Nothing _
                                    , Optional ByVal parPrintAddVisaFlag As String = "0" _
                                    ) As String
        ' Distinct collapses duplicate rows that the several left joins can produce for the same
        ' visa line.
        Dim Sql As String = "Select  Distinct " & vbCrLf
        Sql &= "            PV.acmYear, PV.acmNo, PV.acvNo " & vbCrLf
        Sql &= "           , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf
        Sql &= "           , PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf
        Sql &= "           , PV.acmNoPrv " & vbCrLf
        ' Each IsNull below prefers the actPayVisa1 value and falls back to actPayVisa. The
        ' effective plan, outlay and money fields therefore reflect the revision row when one
        ' exists.
        Sql &= "         , IsNull(PV1.acvPlanCode, PV.acvPlanCode ) As acvPlanCode " & vbCrLf
        Sql &= "         , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear  " & vbCrLf
        Sql &= "         , IsNull(PV1.acvOutlayCode,PV.acvOutlayCode) As acvOutlayCode  " & vbCrLf
        Sql &= "         , IsNull(PV1.acvBgtSourceCode,PV.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf
        Sql &= "         , IsNull(PV1.acvAccKind,PV.acvAccKind) As acvAccKind " & vbCrLf
        Sql &= "         , IsNull(PV1.acvBizCode,PV.acvBizCode) As acvBizCode " & vbCrLf
        Sql &= "         , IsNull(PV1.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag " & vbCrLf
        Sql &= "         , IsNull(PV1.acvVisaMoney,PV.acvVisaMoney) As acvVisaMoney " & vbCrLf
        Sql &= "         , IsNull(PV1.acvMoney,PV.acvMoney) As acvMoney " & vbCrLf
        ' The memo is the first non-null value in this order: PV1 memo, P1 sub-memo, P1 memo, PV
        ' memo, P sub-memo, then P memo.
        Sql &= "       , IsNull(IsNull(PV1.acvMemo, IsNull(P1.acpSubMemo, P1.acpMemo)), IsNull(PV.acvMemo, IsNull(P.acpSubMemo, P.acpMemo)))  As acpMemo " & vbCrLf
        Sql &= "       , ISNULL(PV1.acpPayNo1,0) As acpPayNo1, ISNULL(PV1.acvSubNo1,0) As acvSubNo1 " & vbCrLf
        ' This SQL line comment is closed by the vbCrLf, so the next column is not swallowed into
        ' it.
        Sql &= "       --, M.acmWordNum + (CASE WHEN ISNULL(M1.acmNo1,0) > 0 THEN '-' + CONVERT(VARCHAR,M1.acmNo1) ELSE '' END) AS acmWordNum1 " & vbCrLf
        ' The word number prefers a non-empty top word number, then a non-empty source word
        ' number, then acmWordNum. It then appends acmNo1 and the pay number, plus the sub-pay
        ' number when that is above zero. For example, word "W" with acmNo1 2 and pay 5 gives
        ' "W-2-5", or "W-2-5-3" with sub-pay 3.
        Sql &= "       , IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) + (Case When IsNull(PV1.acpPayNo1,0) >0 " &
               " Then '-'+ convert(varchar,IsNull(PV1.acpPayNo1,0)) Else '' End) " &
               " As acmWordNum " & vbCrLf
        Sql &= "       , PN.plnPlanName As PlanName, O.oulOutlayName As OulName " & vbCrLf
        Sql &= "       , IsNull(PN.plnAliasNo, PN.plnPlanCode) As plnAliasNo " & vbCrLf
        Sql &= "       , IsNull(PN.plnAliasNo, PN.plnPlanCode) + ' ' +PN.plnPlanName As FullPlanName " & vbCrLf
        Sql &= "       , O.oulOutlayCode + ' ' + O.oulOutlayName  As FullOulName " & vbCrLf
        ' Yields "*" when the account kind's name is 資本門 and "" for other kinds. It looks up
        ' PV.acvAccKind, not the PV1 value.
        Sql &= "       , (SELECT (CASE WHEN accKindName ='資本門' THEN '*' ELSE '' END) FROM codAccKindName K WHERE K.accKind=PV.acvAccKind) AS accKindName " & vbCrLf
        Sql &= "       , P.acpEtcPayWordNum " & vbCrLf
        ' The same organisation name is repeated on every row: the first row of basBaseData.
        Sql &= "       , (SELECT Top 1 sysOrgName FROM basBaseData) AS AgentName " & vbCrLf
        Sql &= "       , CONVERT(VARCHAR,IsNull(PV1.acvOutlayYear, PV.acvOutlayYear)) + ':' + IsNull(PV1.acvPlanCode, PV.acvPlanCode) AS PrintPlanName " & vbCrLf
        Sql &= "       , CONVERT(VARCHAR, IsNull(PV1.acvOutlayYear, PV.acvOutlayYear)) + ':' + IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) AS PrintOutlayName " & vbCrLf
        ' For plan codes not starting with "4", this takes 4 characters from position 6 of the
        ' zero-padded code. For example, "ABCDEFGH" becomes "ABCDEFGH0000" and yields "FGH0". A
        ' NULL plan code makes the LIKE test unknown, so it also falls to ''.
        Sql &= "       , (CASE WHEN Not IsNull(PV1.acvPlanCode,PV.acvPlanCode ) LIKE '4%' " & vbCrLf
        Sql &= "               THEN  SUBSTRING(IsNull(PV1.acvPlanCode,PV.acvPlanCode ) + '0000',6,4) " & vbCrLf
        Sql &= "               ELSE " & vbCrLf
        Sql &= "                   '' " & vbCrLf
        Sql &= "           End) AS PrintPlanCode " & vbCrLf
        ' Money falls back in this order: P1 approved amount, P1 amount, P approved amount, then P
        ' amount.
        Sql &= "       , ISNULL(ISNULL(ISNULL(P1.acpPassMoney,P1.acpMoney),P.acpPassMoney),P.acpMoney) AS acpMoney  " & vbCrLf
        ' The flag is forced to '0' whenever an actPay1 row joined. Otherwise it is P's flag,
        ' defaulting to '0'.
        Sql &= "       , (Case When IsNull(P1.acpPayNo,0) >0 Then '0' Else IsNull(P.acpEtcPayment,'0') End ) As acpEtcPayment " & vbCrLf
        ' The pass flag comes from actMain1 when its acmNo1 is positive, otherwise from actMain.
        ' Both default to '0'.
        Sql &= "       , (Case When IsNull(M1.acmNo1 ,0) >0 Then IsNull(M1.acmPassFlag,'0')  Else IsNull(M.acmPassFlag,'0') End )As acmPassFlag " & vbCrLf
        Sql &= "       , IsNull(P1.acpSubMemo, P.acpSubMemo) As acpSubMemo " & vbCrLf
        ' Only "P" or "P1" adds an acvMoney1 column, taken from PV or PV1 respectively. With any
        ' other stage the column is absent from the result.
        If parVisaStage = "P" Then Sql &= "       , PV.acvMoney AS acvMoney1 " & vbCrLf
        If parVisaStage = "P1" Then Sql &= "       , PV1.acvMoney AS acvMoney1 " & vbCrLf
        Sql &= "       From ( actPayVisa PV Join actPay P On PV.acmYear=" & parAcmYear & " And P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo) " & vbCrLf
        Sql &= "               Left Join ( actPayVisa1 PV1 Join actPay1 P1 On PV1.acmYear=" & parAcmYear & "  And PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv, PV1.acmNo) =P1.acmNo " & vbCrLf
        Sql &= "                               And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1 =PV1.acpPayNo1 " & vbCrLf
        Sql &= "                           ) " & vbCrLf
        Sql &= "                   On PV.acmYear =PV1.acmYear And PV.acmNo=PV1.acmNo And PV.acvNo=PV1.acvNo " & vbCrLf
        Sql &= "                                        And PV.acmNo1=PV1.acmNo1 And PV.acvNo1=PV1.acvNo1 " & vbCrLf
        Sql &= "                                        And PV.acmNo2=PV1.acmNo2 And PV.acvNo2=PV1.acvNo2 " & vbCrLf
        Sql &= "                                        And PV.acpPayYear=PV1.acpPayYear And PV.acpPayNo=PV1.acpPayNo And PV.acvSubNo=PV1.acvSubNo " & vbCrLf
        Sql &= "               Left Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf
        ' actMain1 is matched on the pay header's case number and its acmNo1, with NULL treated as
        ' 0.
        Sql &= "               LEFT JOIN actMain1 M1 ON M1.acmYear=P.acmYear AND M1.acmNo=P.acmNo And M1.acmNo1=IsNull(P.acmNo1,0) " & vbCrLf
        Sql &= "               Left Join codPlanCode PN On PN.codCodeVer=IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And PN.plnPlanCode=IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf
        Sql &= "               Left Join codOutlayCode O On O.codCodeVer=IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And O.oulOutlayCode=IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) " & vbCrLf
        Sql &= "   WHERE 1=1 " & vbCrLf
        Sql &= "   AND PV.acmYear= " & parAcmYear & vbCrLf

        ' The word-number filter follows the same rules as in GetAcvPlanCodeGroupSql.
        If parAcmWordNum <> Nothing Then
            If parPrintAddVisaFlag = "0" Then
                Sql &= "         And   IsNull(M.acmTopWordNum, M.acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
            Else
                Sql &= "         And   IsNull(M.acmWordNum,'')='" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
            End If
        End If

        If parAcmNo <> 0 Then
            Sql &= "         And  IsNull(PV.acmNoPrv, PV.acmNo)= " & parAcmNo & vbCrLf
        End If

        ' Filters on the joined actMain1 row's acmNo1. Rows without such a row count as 0 and are
        ' excluded by any positive value.
        If parAcmNo1 > 0 Then
            Sql &= "       And  ISNULL(M1.acmNo1,0)= " & parAcmNo1 & vbCrLf
        End If

        If parAcpPayYear <> 0 Then
            Sql &= "         And PV.acpPayYear= " & parAcpPayYear & vbCrLf
        End If

        If parAcpPayNo > 0 Then
            Sql &= "         And PV.acpPayNo= " & parAcpPayNo & vbCrLf
        End If

        If parAcpPayNo1 > 0 Then
            Sql &= "         And PV1.acpPayNo1= " & parAcpPayNo1 & vbCrLf
        End If

        ' Compares the same 7-character padded prefix that GetAcvPlanCodeGroupSql returns, so each
        ' of its rows selects one plan group here. The condition ends without a line break.
        If parAcvPlanCode <> Nothing Then
            Sql &= " AND SUBSTRING(IsNull(PV1.acvPlanCode, PV.acvPlanCode) + '0000',1,7)='" & Replace(parAcvPlanCode, "'", "''") & "' "
        End If

        ' The returned statement has no ORDER BY, so callers that need an order must add one.
        Return Sql
    End Function

End Class
