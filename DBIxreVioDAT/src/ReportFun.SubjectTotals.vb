' Builds budget-subject totals for reports in two ways: LevelSumPayGroupDT rolls detail rows of an
' in-memory DataTable up into the group rows above them, and GetSumAdjustMoney sums adjustment
' money in the database across several voucher tables. The table method works in place on a
' DataTable whose money column holds semicolon-joined amounts. It splits those amounts into
' separate columns and adds each detail row into every still-open group row whose key columns it
' matches. The sum method assembles one SQL statement from a UNION ALL of up to four
' voucher/header joins, chosen and filtered by which key numbers are non-zero, and runs it through
' SqlDbHelper.GetDbVal.
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.BasicData.DAT
Partial Public Class ReportFun

#Region "分預算科目統計數(彙總1131~1133縣府行外分配數)"

    ''' <summary>
    ''' Reads rows in order. A row whose money cell has no ';' is a group row: its amounts are
    ''' zeroed and it stays open in DeleteList. Each later row with ';' is split into its amount
    ''' columns and added to every open group row it matches, and the table is changed in place.
    ''' </summary>
    Public Shared Function LevelSumPayGroupDT(ByRef DT As DataTable) As DataTable
        Dim i, ii, iii As Integer
        Dim strMoney As String = "預算金額"
        ' Two layouts are handled: one with 預算金額 (plus 預備金或追加減預算金額, 流入流出金額 and 累計分配數) and one with
        ' 原分配預算數 and the inflow/outflow columns. Every later branch depends on which name was
        ' picked here.
        If Not DT.Columns.Contains(strMoney) Then strMoney = "原分配預算數"
        Dim ColumnCount As Integer = 0
        ' ColumnCount ends as the index of the first 項目 or money column, so only the columns
        ' before it act as grouping keys. If neither is found it stays 0, and the match test below
        ' then gives 0 >= 0 and matches every open group row.
        For i = 0 To DT.Columns.Count - 1
            If DT.Columns(i).ColumnName = "項目" OrElse DT.Columns(i).ColumnName = strMoney Then
                ColumnCount = i
                Exit For
            End If
        Next
        Dim DeleteList As New ArrayList
        Dim Arr As String()
        Dim count_ As Integer
        For i = 0 To DT.Rows.Count - 1
            ' A value without ';' marks a group row. It is zeroed so the later += sums start from
            ' zero, recorded as open, and skipped for matching, since it is not itself a detail
            ' row.
            If CStr(DT.Rows(i).Item(strMoney)).IndexOf(";") < 0 Then
                DT.Rows(i).Item(strMoney) = 0
                If strMoney = "預算金額" Then DT.Rows(i).Item("累計分配數") = 0
                DeleteList.Add(i)
                Continue For
            Else
                ' Detail cells need three parts. With numeric columns, "1000;200;50" in the 原分配預算數
                ' layout gives 原分配預算數 1000, 流入金額 200 (流入百分比 20), 流出金額 50 (流出百分比 5) and 流用後分配預算數
                ' 1000 + 200 - 50 = 1150.
                Arr = CStr(DT.Rows(i).Item(strMoney)).Split(";")
                If strMoney = "預算金額" Then
                    DT.Rows(i).Item("預算金額") = Arr(0)
                    DT.Rows(i).Item("預備金或追加減預算金額") = Arr(1)
                    DT.Rows(i).Item("流入流出金額") = Arr(2)

                Else
                    DT.Rows(i).Item("原分配預算數") = Arr(0)
                    DT.Rows(i).Item("流入金額") = Arr(1)
                    DT.Rows(i).Item("流入百分比") = (DT.Rows(i).Item("流入金額") * 100) / DT.Rows(i).Item("原分配預算數")
                    DT.Rows(i).Item("流出金額") = Arr(2)
                    DT.Rows(i).Item("流出百分比") = (DT.Rows(i).Item("流出金額") * 100) / DT.Rows(i).Item("原分配預算數")
                    DT.Rows(i).Item("流用後分配預算數") = DT.Rows(i).Item("原分配預算數") + DT.Rows(i).Item("流入金額") - DT.Rows(i).Item("流出金額")
                End If
            End If

            ' Open group rows are walked from the newest back, so RemoveAt does not shift indices
            ' still to be visited. A group matches when, in each key column, the detail cell is
            ' empty or equals the group's cell. With group keys ("1","2"), a detail row ("1","")
            ' or ("","") matches, while ("1","3") gives count_ 1 < 2.
            For ii = DeleteList.Count - 1 To 0 Step -1
                count_ = 0
                For iii = 0 To ColumnCount - 1
                    If (DT.Rows(i)(iii) & "") = "" OrElse DT.Rows(DeleteList(ii))(iii) = DT.Rows(i)(iii) Then
                        count_ += 1
                    End If
                Next
                If count_ >= ColumnCount Then
                    If strMoney = "預算金額" Then
                        ' Adds the detail amounts, including 累計分配數 as stored on the detail row,
                        ' onto the group row; nothing is recomputed in this layout.
                        DT.Rows(DeleteList(ii)).Item("預算金額") += DT.Rows(i).Item("預算金額")
                        DT.Rows(DeleteList(ii)).Item("預備金或追加減預算金額") += DT.Rows(i).Item("預備金或追加減預算金額")
                        DT.Rows(DeleteList(ii)).Item("流入流出金額") += DT.Rows(i).Item("流入流出金額")
                        DT.Rows(DeleteList(ii)).Item("累計分配數") += DT.Rows(i).Item("累計分配數")
                    Else
                        DT.Rows(DeleteList(ii)).Item("原分配預算數") += DT.Rows(i).Item("原分配預算數")
                        DT.Rows(DeleteList(ii)).Item("流入金額") += DT.Rows(i).Item("流入金額")
                        ' Percentages and the post-transfer amount are recomputed from the group's
                        ' running sums after each addition rather than summed, so they stay
                        ' consistent with the totals.
                        DT.Rows(DeleteList(ii)).Item("流入百分比") = (DT.Rows(DeleteList(ii)).Item("流入金額") * 100) / DT.Rows(DeleteList(ii)).Item("原分配預算數")
                        DT.Rows(DeleteList(ii)).Item("流出金額") += DT.Rows(i).Item("流出金額")
                        DT.Rows(DeleteList(ii)).Item("流出百分比") = (DT.Rows(DeleteList(ii)).Item("流出金額") * 100) / DT.Rows(DeleteList(ii)).Item("原分配預算數")
                        DT.Rows(DeleteList(ii)).Item("流用後分配預算數") = DT.Rows(DeleteList(ii)).Item("原分配預算數") + DT.Rows(DeleteList(ii)).Item("流入金額") - DT.Rows(DeleteList(ii)).Item("流出金額")
                    End If
                Else
                    ' A non-matching detail row closes this group for good: once dropped from the
                    ' open list it receives no later rows.
                    DeleteList.RemoveAt(ii)
                End If
            Next
        Next

        ' The same DataTable that was passed in is returned, already modified.
        Return DT
    End Function

#End Region

#Region "分預算科目統計數(已審核減免)" '2010.04.13

    '儻傳入EDateStr='20090801'，則計算時: <= EDate，否則(EDateStr='')不考慮時間
    Public Shared Function GetSumAdjustMoney(Optional ByVal EDateStr As String = Nothing,
            Optional ByVal SDateStr As String = Nothing,
            Optional ByVal acmYear As Integer = 0,
            Optional ByVal acmNo As Integer = 0,
            Optional ByVal acvNo As Integer = 0,
            Optional ByVal acmNo1 As Integer = 0,
            Optional ByVal acvNo1 As Integer = 0,
            Optional ByVal acmNo2 As Integer = 0,
            Optional ByVal acvNo2 As Integer = 0,
            Optional ByVal acpPayYear As Integer = 0,
            Optional ByVal acpPayNo As Integer = 0,
            Optional ByVal acvSubNo As Integer = 0,
            Optional ByVal acpPayNo1 As Integer = 0, _
            Optional ByVal acvSubNo1 As Integer = 0, _
            Optional ByVal NextFlag As Boolean = True, _
            Optional ByVal parCn As SqlConnection = Nothing, _
            Optional ByVal parPassMode As String = Nothing) As Double
        ' Returns the total adjustment money for voucher rows of year acmYear that match every
        ' positive key argument; a zero argument adds no filter. An empty result gives 0 through
        ' ISNULL(SUM(Val),0).
        Dim acmPassFlag_1, acmPassFlag_0 As String
        Dim acpPassFlag_1, acpPassFlag_0 As String
        Dim acvPassFlag_1, acvPassFlag_0 As String
        Dim strPassFlag_1, strPassFlag_0 As String
        Dim visa1PassFlag, mainPassFlag As String
        Dim strSQL As String = ""
        Dim strSQL1 As String
        Dim strSQL2 As String

        acmPassFlag_1 = Nothing
        acmPassFlag_0 = ""
        acpPassFlag_1 = Nothing
        acpPassFlag_0 = Nothing
        acvPassFlag_1 = Nothing
        acvPassFlag_0 = Nothing
        strPassFlag_1 = ""
        strPassFlag_0 = ""
        visa1PassFlag = ""
        mainPassFlag = Nothing

        ' Only strPassFlag_0, strPassFlag_1 and visa1PassFlag are read after this call, as
        ' pass-flag filters on the ActPay1, ActPay and ActMain1 branches.
        ChkPassMode(parPassMode, acmPassFlag_1, acmPassFlag_0, acpPassFlag_1,
            visa1PassFlag, acpPassFlag_0, acvPassFlag_1, acvPassFlag_0, strPassFlag_1,
            mainPassFlag, strPassFlag_0)

        ' For main-level and pay-level rows, approved money is taken when the header's pass flag
        ' is '1', falling back to acvAdjustMoney when acvPassAdjustMoney is NULL; otherwise the
        ' raw adjust money is used.
        strSQL1 = "(CASE WHEN acmPassFlag='1' THEN ISNULL(acvPassAdjustMoney,acvAdjustMoney) ELSE acvAdjustMoney END) As Val"
        strSQL2 = "(CASE WHEN acpPassFlag='1' THEN ISNULL(acvPassAdjustMoney,acvAdjustMoney) ELSE acvAdjustMoney END) As Val"
        strSQL = strSQL & "SELECT ISNULL(SUM(Val),0) FROM (" & vbCrLf

        Dim SDate As String
        Dim EDate As String

        ' A bound left as Nothing disables that side of the range. The later '<> Nothing' string
        ' checks also treat an empty string as Nothing.
        If SDateStr IsNot Nothing Then
            SDate = WebDateFun.StrToDate(SDateStr, 1)
        End If
        If EDateStr IsNot Nothing Then
            EDate = WebDateFun.StrToDate(EDateStr, 31)
        End If

        ' In the ActPayVisa1 branch, the pass rule applies only when the row's plan code is NULL
        ' or equals that of the matching ActPayVisa row. When the codes differ, or no ActPayVisa
        ' row exists so the comparison is not true, the raw adjust money is used, with NULL as 0.
        Dim strSQL2p As String = _
        " (CASE WHEN IsNull(V.acvPlanCode, PV.acvPlanCode) = PV.acvPlanCode " & _
        " THEN  " & _
        "(CASE WHEN P.acpPassFlag='1'" & _
        " THEN ISNULL(V.acvPassAdjustMoney,V.acvAdjustMoney)" & _
        " ELSE V.acvAdjustMoney END) " & _
        " ELSE  " & _
        " IsNull(V.acvAdjustMoney, 0) END) AS Val  "

        strSQL = strSQL & " SELECT " & strSQL2p & " FROM ActPayVisa1 V " & vbCrLf

        ' The pay header is always joined, as the pass flag is read from it. When acmNoPrv is
        ' set, it replaces acmNo when matching the pay header.
        strSQL = strSQL & "JOIN ActPay1 P ON P.acmYear=V.acmYear AND P.acmNo=IsNull(V.acmNoPrv, V.acmNo) AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo " & vbCrLf
        strSQL = strSQL & " AND P.acpPayNo1=V.acpPayNo1 " & vbCrLf
        '日期
        If (EDate <> Nothing OrElse SDate <> Nothing) Then
            ' Header dates are rebuilt as text and compared as strings with the bounds. For
            ' example, acpPayYear 98, month 8 and a NULL day give '2009/08/01'.
            If SDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))>='" & SDate & "' " & vbCrLf
            If EDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<='" & EDate & "' " & vbCrLf
        End If
        ' The left join keeps ActPayVisa1 rows with no ActPayVisa counterpart; PV only feeds the
        ' plan-code test.
        strSQL = strSQL & " Left Join actPayVisa PV On "
        strSQL = strSQL & " PV.acmYear = V.acmYear AND " & _
            " PV.acmNo = V.acmNo AND PV.acvNo = V.acvNo " & vbCrLf & _
            " AND  PV.acmNo1 = V.acmNo1 AND PV.acvNo1 = V.acvNo1 " & _
            " AND  PV.acmNo2 = V.acmNo2 And PV.acvNo2 = V.acvNo2 " & _
            " And  PV.acpPayYear=V.acpPayYear And PV.acpPayNo=V.acpPayNo And PV.acvSubNo=V.acvSubNo "

        ' acmYear is always filtered, so the default 0 selects only year-0 rows.
        strSQL = strSQL & "  WHERE V.acmYear=" & acmYear
        If acmNo > 0 Then strSQL = strSQL & " And V.acmNo=" & acmNo
        If acvNo > 0 Then strSQL = strSQL & " And V.acvNo=" & acvNo
        If acmNo1 > 0 Then strSQL = strSQL & " And V.acmNo1=" & acmNo1
        If acvNo1 > 0 Then strSQL = strSQL & " And V.acvNo1=" & acvNo1
        If acmNo2 > 0 Then strSQL = strSQL & " And V.acmNo2=" & acmNo2
        If acvNo2 > 0 Then strSQL = strSQL & " And V.acvNo2=" & acvNo2
        If acpPayYear > 0 Then strSQL = strSQL & " And V.acpPayYear=" & acpPayYear
        If acpPayNo > 0 Then strSQL = strSQL & " And V.acpPayNo=" & acpPayNo
        If acvSubNo > 0 Then strSQL = strSQL & " And V.acvSubNo=" & acvSubNo
        If acpPayNo1 > 0 Then strSQL = strSQL & " And V.acpPayNo1=" & acpPayNo1
        If acvSubNo1 > 0 Then strSQL = strSQL & " And V.acvSubNo1=" & acvSubNo1
        ' The pass-flag filter applies only together with a date bound, and a NULL flag counts as
        ' '0'; with no dates, rows in any pass state are summed.
        If strPassFlag_0 <> Nothing Then
            If EDate <> Nothing OrElse SDate <> Nothing Then
                strSQL = strSQL & " And IsNull(P.acpPassFlag, '0') ='" & strPassFlag_0 & "'"
            End If
        End If

        ' This branch needs acpPayNo1 = 0, and with NextFlag True also acpPayNo = 0. Since
        ' acpPayNo1 is then 0, no acpPayNo1 filter is added here.
        If acpPayNo1 = 0 AndAlso ((Not NextFlag) OrElse acpPayNo = 0) Then
            strSQL = strSQL & vbCrLf & " UNION ALL " & vbCrLf
            strSQL = strSQL & "SELECT " & strSQL2 & " FROM ActPayVisa V " & vbCrLf
            strSQL = strSQL & "JOIN ActPay P ON P.acmYear=V.acmYear AND P.acmNo=IsNull(V.acmNoPrv,V.acmNo) AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo " & vbCrLf
            '日期
            If (EDate <> Nothing OrElse SDate <> Nothing) Then
                If SDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))>='" & SDate & "' " & vbCrLf
                If EDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<='" & EDate & "' " & vbCrLf
            End If
            strSQL = strSQL & "  WHERE V.acmYear=" & acmYear
            If acmNo > 0 Then strSQL = strSQL & " And V.acmNo=" & acmNo
            If acvNo > 0 Then strSQL = strSQL & " And V.acvNo=" & acvNo
            If acmNo1 > 0 Then strSQL = strSQL & " And V.acmNo1=" & acmNo1
            If acvNo1 > 0 Then strSQL = strSQL & " And V.acvNo1=" & acvNo1
            If acmNo2 > 0 Then strSQL = strSQL & " And V.acmNo2=" & acmNo2
            If acvNo2 > 0 Then strSQL = strSQL & " And V.acvNo2=" & acvNo2
            If acpPayYear > 0 Then strSQL = strSQL & " And V.acpPayYear=" & acpPayYear
            If acpPayNo > 0 Then strSQL = strSQL & " And V.acpPayNo=" & acpPayNo
            If acvSubNo > 0 Then strSQL = strSQL & " And V.acvSubNo=" & acvSubNo
            If strPassFlag_1 <> Nothing Then
                If EDate <> Nothing OrElse SDate <> Nothing Then
                    strSQL = strSQL & " And IsNull(P.acpPassFlag, '0') ='" & strPassFlag_1 & "'"
                End If
            End If
        End If

        ' Main-level ActVisa2 rows are added only when both pay-level keys are 0, and with
        ' NextFlag True also acmNo2 = 0.
        If acpPayNo = 0 AndAlso acpPayNo1 = 0 _
        AndAlso
        ((Not NextFlag) OrElse acmNo2 = 0) Then
            strSQL = strSQL & vbCrLf & " UNION ALL " & vbCrLf
            strSQL = strSQL & "SELECT " & strSQL1 & " FROM ActVisa2 V " & vbCrLf
            ' ActVisa2 rows take both their date from the ActMain2 header, matched down to acmNo2;
            ' no pass-flag filter is added in this branch.
            strSQL = strSQL & "JOIN ActMain2 M ON M.acmYear=V.acmYear AND M.acmNo=IsNull(V.acmNoPrv,V.acmNo) AND M.acmNo1=V.acmNo1" & vbCrLf
            strSQL = strSQL & " AND M.acmNo2=V.acmNo2" & vbCrLf
            '日期
            If (EDate <> Nothing OrElse SDate <> Nothing) Then
                If SDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>='" & SDate & "' " & vbCrLf
                If EDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<='" & EDate & "' " & vbCrLf
            End If
            strSQL = strSQL & "  WHERE V.acmYear=" & acmYear
            If acmNo > 0 Then strSQL = strSQL & " And V.acmNo=" & acmNo
            If acvNo > 0 Then strSQL = strSQL & " And V.acvNo=" & acvNo
            If acmNo1 > 0 Then strSQL = strSQL & " And V.acmNo1=" & acmNo1
            If acvNo1 > 0 Then strSQL = strSQL & " And V.acvNo1=" & acvNo1
            If acmNo2 > 0 Then strSQL = strSQL & " And V.acmNo2=" & acmNo2
            If acvNo2 > 0 Then strSQL = strSQL & " And V.acvNo2=" & acvNo2
        End If

        ' ActVisa1 needs acmNo2, acpPayNo and acpPayNo1 all 0, and with NextFlag True also acmNo1
        ' = 0. For example, acmNo1 = 5 with NextFlag True keeps ActPayVisa1, ActPayVisa and
        ' ActVisa2 but drops this branch; with NextFlag False it is kept.
        If acmNo2 = 0 AndAlso acpPayNo = 0 AndAlso acpPayNo1 = 0 AndAlso
        ((Not NextFlag) OrElse acmNo1 = 0) Then
            strSQL = strSQL & vbCrLf & " UNION ALL " & vbCrLf
            strSQL = strSQL & "SELECT " & strSQL1 & " FROM ActVisa1 V " & vbCrLf
            strSQL = strSQL & "JOIN ActMain1 M ON M.acmYear=V.acmYear AND M.acmNo=IsNull(V.acmNoPrv ,V.acmNo) AND M.acmNo1=V.acmNo1" & vbCrLf
            '日期
            If (EDate <> Nothing OrElse SDate <> Nothing) Then
                If SDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>='" & SDate & "' " & vbCrLf
                If EDate <> Nothing Then strSQL = strSQL & "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<='" & EDate & "' " & vbCrLf
            End If
            strSQL = strSQL & "  WHERE V.acmYear=" & acmYear
            If acmNo > 0 Then strSQL = strSQL & " And V.acmNo=" & acmNo
            If acvNo > 0 Then strSQL = strSQL & " And V.acvNo=" & acvNo
            If acmNo1 > 0 Then strSQL = strSQL & " And V.acmNo1=" & acmNo1
            If acvNo1 > 0 Then strSQL = strSQL & " And V.acvNo1=" & acvNo1
            ' The ActMain1 pass flag is enforced under the same condition as the pay branches:
            ' only when a date bound is given.
            If visa1PassFlag <> Nothing Then
                If EDate <> Nothing OrElse SDate <> Nothing Then
                    strSQL = strSQL & " And IsNull(M.acmPassFlag, '0') ='" & visa1PassFlag & "'"
                End If

            End If
        End If

        strSQL = strSQL & ") EV "

        ' The whole union is wrapped as EV and summed once. The scalar is fetched on parCn and
        ' converted with CDbl.
        Return CDbl(SqlDbHelper.GetDbVal(strSQL, Nothing, parCn, Nothing, -1))
    End Function

#End Region

End Class
