Option Strict Off
Imports System.Configuration
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.DbClass
Imports ToolsFun.MsDbFun

Partial Public Class ReportFun

#Region "共用查詢function"

    ''' <summary>
    ''' Builds one SQL Server query that totals payment amounts and budget figures per grouping
    ''' chosen by the characters of GroupOrder, and runs it. Work flows in four stages. Filter
    ''' values are bound into Params. GroupOrder is normalized and scanned into GROUP BY, ORDER BY
    ''' and HAVING pieces. The SELECT list and a UNION ALL source of payment rows plus budget-only
    ''' rows are assembled. Code tables are joined before grouping. The text is appended to the
    ''' ByRef SQL and is executed only when the caller passed no Params; otherwise Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function GetPayGroupDT( _
                            Optional ByVal GroupOrder As String = Nothing, _
                            Optional ByVal EDateStr As String = Nothing, _
                            Optional ByVal SDateStr As String = Nothing, _
                            Optional ByVal acmYear As Integer = Nothing, _
                            Optional ByVal acmTeaCode As String = Nothing, _
                            Optional ByVal acvOutlayYear As Integer = Nothing, _
                            Optional ByVal acvBgtSourceCode As String = Nothing, _
                            Optional ByVal acvAccKind As String = Nothing, _
                            Optional ByVal acmBgtUnitNo As String = Nothing, _
                            Optional ByVal acmWorkUnitNo As String = Nothing, _
                            Optional ByVal acvBizCode As String = Nothing, _
                            Optional ByVal plnPlanCode As String = Nothing, _
                            Optional ByVal oulOutlayCode As String = Nothing, _
                            Optional ByVal acmWorkUserNo As String = Nothing, _
                            Optional ByVal acmMemo As String = Nothing, _
                            Optional ByVal acmPayName As String = Nothing, _
                            Optional ByVal acmWordNum As String = Nothing, _
                            Optional ByVal acmProdCaseNum As String = Nothing, _
                            Optional ByVal ChkV2Flag As Boolean = False, _
                            Optional ByVal ChkV2ResFlag As Boolean = False, _
                            Optional ByVal ChkPrePayFlag As Boolean = False, _
                            Optional ByVal ChkNoFinalFlag As Boolean = False, _
                            Optional ByVal SelectField As String = Nothing, _
                            Optional ByVal plnLevel As String = Nothing, _
                            Optional ByVal oulLevel As String = Nothing, _
                            Optional ByVal OtherFieldKind As Integer = Nothing, _
                            Optional ByRef SQL As String = Nothing, _
                            Optional ByRef Params As IDataParameterCollection = Nothing, _
                            Optional ByVal EMonth As Integer = -1, _
                            Optional ByVal SMonth As Integer = -1, _
                            Optional ByVal Filter As String = Nothing, _
                            Optional ByVal UserRes1Flag As Boolean = True, _
                            Optional ByVal Kind1Res2_3_11Flag As Boolean = True, _
                            Optional ByVal Kind2Res3_11Flag As Boolean = True, _
                            Optional ByVal Kind3Res11Flag As Boolean = True, _
                            Optional ByVal Kind11Res12Flag As Boolean = True, _
                            Optional ByVal ShowLevelFlag As Integer = 1, _
                            Optional ByVal GroupFilter As String = Nothing, _
                            Optional ByVal SubPlanLevel As Integer = 3, _
                            Optional ByVal TopCnt As Integer = 0, _
                            Optional ByVal SDateChkMarkFlag As Boolean = False, _
                            Optional ByVal parAccNoFlag As String = "0", _
                            Optional ByVal parBgtKind As String = "-1", _
                            Optional ByVal PayDetail_TmpTableName As String = Nothing, _
                            Optional ByRef Conn As SqlConnection = Nothing, _
                            Optional ByVal Budget_TmpTableName As String = Nothing, _
                            Optional ByVal Budget_GetMonthFlag As Boolean = False, _
                            Optional ByVal PassMode As String = Nothing _
                            ) As DataTable

        Dim FirstSql As Boolean
        Dim EDate As String
        Dim txtTableFieldName As String = Nothing
        Dim txtTableFieldName2 As String = Nothing
        Dim iPoint As Integer
        Dim iPoint2 As Integer
        Dim iPoint3 As Integer
        Dim smallYear As Integer
        Dim SDate As String
        Dim FirstYear As Boolean
        Dim oPara As IDataParameter
        Dim RaiseConnFlag As Boolean
        ' Holds the index of "用" at first, then is recoded: 1 when "用" is present and "計" is
        ' absent or earlier; 0 when "計" is present and "用" is absent or comes first; -1 when
        ' neither is present. ShowLevelFlag 0 adds 10. The value picks the amount expressions, the
        ' join order of CP and CU, and the label mode of the 項 column.
        Dim adGroupOrder As Integer
        ' Collects "OR NULLIF(code,'') IS NOT NULL" pieces for the year-bound code columns. The
        ' HAVING clause later keeps a row only if its outlay year is rolled up or at least one of
        ' these codes is non-empty.
        Dim txtSameWhereField As String
        ' txtCPLimit gathers GROUPING(...)=1 tests for every grouping column placed after the last
        ' "工". HAVING lets a row break those columns down only when its level test passes.
        ' txtCULimit does the same for columns after "計", and BudgetLimit for columns after "用".
        Dim txtCPLimit As String = Nothing
        Dim txtCULimit As String = Nothing
        Dim BudgetLimit As String = Nothing
        ' Accumulates the HAVING conditions joined with AND. When it stays empty, only the
        ' txtSameWhereField test can still produce a HAVING.
        Dim GroupByFieldStr As String = Nothing
        Dim oulLevelArr() As String, plnLevelArr() As String
        ' Levels picked from plnLevel and oulLevel. MaxCPShowLevel is the largest listed plan
        ' level deeper than SubPlanLevel, MinCPShowLevel the largest not deeper than it, and
        ' BudgetShowLevel the largest listed outlay level. A value of 0 means none was chosen.
        Dim MaxCPShowLevel As Integer = 0, BudgetShowLevel As Integer = 0
        Dim MinCPShowLevel As Integer = 0
        Dim MinCUShowLevel As Integer
        Dim i As Integer
        Dim strTmp As String
        Dim ChkBudget As Boolean
        Dim CommandTimeout As Integer
        ' PrintItemName1 gathers the label pieces for the 項 column. PrintItemName2 keeps the
        ' pieces gathered before a "全" marker, and they are emitted after the newer ones.
        Dim PrintItemName1 As String = Nothing
        Dim PrintItemName2 As String = Nothing
        Dim WEvArr() As String
        Dim W As String = Nothing
        Dim WBudget As String = Nothing
        Dim U As String

        ' A missing Params marks a self-contained call: the function owns execution, may build the
        ' budget temp table, and runs the query at the end. A caller that supplies Params only
        ' gets the SQL text through the ByRef SQL and the parameters added to its own collection.
        If Params Is Nothing Then
            RaiseConnFlag = True
            Params = New ParameterCollection
        Else
            RaiseConnFlag = False
        End If
        '資料起始年月
        If Not (SDateStr Is Nothing) Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        ' SDate stays Nothing when no start text is given, and the comparison treats Nothing and
        ' "" alike. Without a start date, SDateChkMarkFlag is switched off because the mark-date
        ' tests it enables compare against @SDate, which would not be bound.
        If SDate <> Nothing Then
            oPara = New SqlParameter("@SDate", SqlDbType.DateTime, 0)
            oPara.Value = SDate
            Params.Add(oPara)
        Else
            If SDateChkMarkFlag = True Then SDateChkMarkFlag = False
        End If
        '資料結束年月
        If Not (EDateStr Is Nothing) Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        ' The end date is bound as a DateTime. EDate also feeds GetWorkCYear when a year must be
        ' derived, and GetPayDetailSQL for the payment rows.
        If EDate <> Nothing Then
            oPara = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
            oPara.Value = CDate(EDate)
            Params.Add(oPara)
        End If
        '查詢年度
        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            oPara = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            oPara.Value = acmYear
            Params.Add(oPara)
        End If
        '行政官資料
        If acmTeaCode <> Nothing Then
            ' Codes are matched as prefixes: a trailing % is added and the SQL side compares with
            ' LIKE. For example "12" matches "12", "123" and "12A".
            oPara = New SqlParameter("@acmTeaCode", SqlDbType.VarChar, 0)
            oPara.Value = acmTeaCode & "%"
            Params.Add(oPara)
        End If
        '預算來源
        If acvBgtSourceCode <> Nothing Then
            ' A value of the form "year:code" carries its own outlay year. For "105:3" the code
            ' becomes "3", and StrFun.atoi's result replaces acvOutlayYear when it is positive.
            ' The source code is not bound as a parameter; it is inlined into IN (...) lists
            ' later, so the caller's text must already be a valid SQL value list.
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                smallYear = StrFun.atoi(acvBgtSourceCode)
                If smallYear > 0 Then acvOutlayYear = smallYear
                acvBgtSourceCode = acvBgtSourceCode.Split(":")(1)
            End If
        End If
        '預算機關
        If acmBgtUnitNo <> Nothing Then
            oPara = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            oPara.Value = acmBgtUnitNo & "%"
            Params.Add(oPara)
        End If
        '申請機關
        If acmWorkUnitNo <> Nothing Then
            oPara = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            oPara.Value = acmWorkUnitNo & "%"
            Params.Add(oPara)
        End If
        '計畫
        FirstYear = False
        ' FirstYear turns on the outlay-year filter. With a business or plan code, @acvOutlayYear
        ' is bound even as 0. The SQL tests the year against ISNULL(NULLIF(@acvOutlayYear,0), own
        ' column), so 0 leaves the year open.
        If acvBizCode <> Nothing Then
            FirstYear = True
            If acvBizCode.IndexOf(":") >= 0 Then
                smallYear = StrFun.atoi(acvBizCode)
                If smallYear > 0 Then acvOutlayYear = smallYear
                acvBizCode = acvBizCode.Split(":")(1)
            End If
            oPara = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            oPara.Value = acvBizCode & "%"
            Params.Add(oPara)
        End If
        If plnPlanCode <> Nothing Then
            FirstYear = True
            If plnPlanCode.IndexOf(":") >= 0 Then
                smallYear = StrFun.atoi(plnPlanCode)
                If smallYear > 0 Then acvOutlayYear = smallYear
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
            oPara = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            oPara.Value = plnPlanCode & "%"
            Params.Add(oPara)
        End If
        '用途
        If oulOutlayCode <> Nothing Then
            ' Unlike business and plan codes, an outlay code sets FirstYear only when it carries a
            ' year prefix or when acmYear equals acvOutlayYear.
            If oulOutlayCode.IndexOf(":") >= 0 Then
                smallYear = StrFun.atoi(oulOutlayCode)
                If smallYear > 0 Then acvOutlayYear = smallYear
                oulOutlayCode = oulOutlayCode.Split(":")(1)
                FirstYear = True
            End If
            ' Both integers default to 0, so an outlay code given with neither year set also turns
            ' FirstYear on.
            If acmYear = acvOutlayYear Then FirstYear = True
            oPara = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            oPara.Value = oulOutlayCode & "%"
            Params.Add(oPara)
        End If
        '年度
        If parBgtKind <> "-1" Or (acvOutlayYear = -1 AndAlso (plnPlanCode IsNot Nothing OrElse oulOutlayCode IsNot Nothing OrElse acvBizCode IsNot Nothing)) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = WebDateFun.GetWorkCYear(EDate, 0)
            End If
        End If
        ' Bound when positive or when FirstYear needs it. In the latter case a value of 0 makes
        ' the year filters match every year.
        If acvOutlayYear > 0 OrElse FirstYear = True Then
            oPara = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt, 0)
            oPara.Value = acvOutlayYear
            Params.Add(oPara)
        End If
        '領款人名稱
        If acmWorkUserNo <> Nothing Then
            oPara = New SqlParameter("@acmWorkUserNo", SqlDbType.NVarChar, 0)
            oPara.Value = acmWorkUserNo & "%"
            Params.Add(oPara)
        End If
        '摘要
        If acmMemo <> Nothing Then
            ' Memo and payee name are contains-matches, with % on both sides. The other text
            ' filters are prefix matches.
            oPara = New SqlParameter("@acmMemo", SqlDbType.NVarChar, 0)
            oPara.Value = "%" & acmMemo & "%"
            Params.Add(oPara)
        End If
        '實領人
        If acmPayName <> Nothing Then
            oPara = New SqlParameter("@acmPayName", SqlDbType.NVarChar, 0)
            oPara.Value = "%" & acmPayName & "%"
            Params.Add(oPara)
        End If
        'Word文件號
        If acmWordNum <> Nothing Then
            oPara = New SqlParameter("@acmWordNum", SqlDbType.VarChar, 0)
            oPara.Value = acmWordNum & "%"
            Params.Add(oPara)
        End If
        '計價文件
        If acmProdCaseNum <> Nothing Then
            ' No wildcard is added here, yet the SQL compares with LIKE, so any wildcard must come
            ' from the caller.
            oPara = New SqlParameter("@acmProdCaseNum", SqlDbType.VarChar, 0)
            oPara.Value = acmProdCaseNum
            Params.Add(oPara)
        End If

        '控制輸出的欄位
        If GroupOrder = "" Then
            If GroupOrder Is Nothing Then GroupOrder = ""
        Else
            '若程序中沒有輸出"群"或"項"則增加"項"
            If GroupOrder.IndexOfAny("群項".ToCharArray) < 0 Then GroupOrder = GroupOrder & "項"

            ' A GroupOrder with 項 but no grouping dimension gets all eight dimension characters
            ' appended. For example "年" becomes "年項" on the line above, and then "年項帳來門預申承計用"
            ' here.
            If GroupOrder.IndexOf("項") >= 0 AndAlso GroupOrder.IndexOfAny("帳來門預申承計用".ToCharArray) < 0 Then
                GroupOrder = GroupOrder & "帳來門預申承計用"
            End If
        End If
        ' The position of "用" is captured before "工" is rewritten. It is only compared with the
        ' position of "計" below.
        adGroupOrder = GroupOrder.IndexOf("用")

        ' "工" needs "計". Without "計", "工" is turned into "計". When both exist and "計" or "用" comes
        ' before "工", "工" is dropped. For example "計工" becomes "計", while "工計" is kept.
        If GroupOrder.IndexOf("工") >= 0 Then
            If GroupOrder.IndexOf("計") < 0 Then
                GroupOrder = GroupOrder.Replace("工", "計")
            Else
                If GroupOrder.IndexOfAny("計用".ToCharArray) < GroupOrder.IndexOf("工") Then
                    GroupOrder = GroupOrder.Replace("工", "")
                End If
            End If
        End If

        If adGroupOrder >= 0 Then
            If GroupOrder.IndexOf("計") < adGroupOrder Then
                adGroupOrder = 1
            Else
                adGroupOrder = 0
            End If
        Else
            If GroupOrder.IndexOf("計") >= 0 Then
                adGroupOrder = 0
            Else
                adGroupOrder = -1
            End If
        End If

        ' The +10 gives 9, 10 or 11. It moves the amount columns to the plain SUM branch and makes
        ' the 項 label join its pieces in one line. Values 10 and 11 still pick a join order for CP
        ' and CU, while 9 joins neither.
        If ShowLevelFlag = 0 Then adGroupOrder = adGroupOrder + 10

        ' SubPlanLevel is the plan level where "工" (CPA) stops and "計" (CP) begins. Without "工" it
        ' is 0, and values outside 1 to 4 fall back to 3. The 項 label counts SubPlanLevel levels
        ' for "工" and 5 minus that for "計", so SubPlanLevel 3 gives 3 and 2.
        If GroupOrder.IndexOf("工") < 0 Then
            SubPlanLevel = 0
        ElseIf SubPlanLevel <= 0 OrElse SubPlanLevel >= 5 Then
            SubPlanLevel = 3
        End If

        ' Level lists only matter when their dimension is grouped: plnLevel is cleared without "工"
        ' or "計", and oulLevel without "用".
        If plnLevel = "" OrElse GroupOrder.IndexOfAny("工計".ToCharArray) >= 0 Then
        Else
            plnLevel = ""
        End If

        If oulLevel = "" OrElse GroupOrder.IndexOf("用") >= 0 Then
        Else
            oulLevel = ""
        End If

        ' These mark the last "工", "計" and "用". A grouping column placed after one of them gets a
        ' GROUPING(...)=1 test in the matching limit string.
        txtSameWhereField = ""
        iPoint2 = GroupOrder.LastIndexOf("工")
        iPoint3 = GroupOrder.LastIndexOf("計")
        iPoint = GroupOrder.LastIndexOf("用")

        ' A missing marker, or ShowLevelFlag 0, moves the mark to the end of the string. No column
        ' then lies after it, and its limit string stays empty.
        If iPoint2 < 0 OrElse ShowLevelFlag = 0 Then iPoint2 = GroupOrder.Length
        If iPoint3 < 0 OrElse ShowLevelFlag = 0 Then iPoint3 = GroupOrder.Length
        If iPoint < 0 OrElse ShowLevelFlag = 0 Then iPoint = GroupOrder.Length

        ' Each dimension character adds its column to two lists. txtTableFieldName serves GROUP BY
        ' and later the outer ORDER BY; txtTableFieldName2 serves the inner ORDER BY. Each entry
        ' starts with a comma that is stripped after the loop. Characters not listed here, such as
        ' 項, 群, 總, 全, 流 and 決, only steer other parts. For "帳計" the list becomes
        ' "acmTeaCode,acvOutlayYear,CP.plnPlanCode".
        For i = 0 To GroupOrder.Length - 1
            Select Case GroupOrder.Chars(i)
                Case "版"
                    txtTableFieldName = txtTableFieldName & ",acvOutlayYear"
                    txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acvOutlayYear)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acvOutlayYear)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acvOutlayYear)=1 "
                    End If
                Case "用"
                    ' When there is no "版", the first of "承計用工" also adds acvOutlayYear just
                    ' before itself, once. Code tables are joined on codCodeVer=EV.acvOutlayYear,
                    ' so codes are grouped within their year.
                    If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then
                        txtTableFieldName = txtTableFieldName & ",acvOutlayYear"
                        txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                    End If
                    txtSameWhereField = txtSameWhereField & "      OR NULLIF(oulOutlayCode,'') IS NOT NULL" & vbCrLf
                    txtTableFieldName = txtTableFieldName & ",oulOutlayCode"
                    If ShowLevelFlag > 0 Then
                        ' With rollup, a detail row whose code is null sorts as 'zzzzzz', after
                        ' its siblings. A rolled-up row gets NULL, which SQL Server sorts first in
                        ' ascending order, so each subtotal lands above its details.
                        txtTableFieldName2 = txtTableFieldName2 & ",(CASE WHEN GROUPING(oulOutlayCode)=0 THEN ISNULL(MAX(oulOutlayCode),'zzzzzz') END)"
                    Else
                        txtTableFieldName2 = txtTableFieldName2 & ",oulOutlayCode"
                    End If
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(oulOutlayCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(oulOutlayCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(oulOutlayCode)=1 "
                    End If
                Case "計"
                    If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then
                        txtTableFieldName = txtTableFieldName & ",acvOutlayYear"
                        txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                    End If
                    txtSameWhereField = txtSameWhereField & "      OR NULLIF(CP.plnPlanCode,'') IS NOT NULL" & vbCrLf
                    txtTableFieldName = txtTableFieldName & ",CP.plnPlanCode"
                    If ShowLevelFlag > 0 Then
                        txtTableFieldName2 = txtTableFieldName2 & ",(CASE WHEN GROUPING(CP.plnPlanCode)=0 THEN ISNULL(MAX(CP.plnPlanCode),'zzzzzz') END)"
                    Else
                        txtTableFieldName2 = txtTableFieldName2 & ",CP.plnPlanCode"
                    End If
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(CP.plnPlanCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(CP.plnPlanCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(CP.plnPlanCode)=1 "
                    End If
                Case "工"
                    If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then
                        txtTableFieldName = txtTableFieldName & ",acvOutlayYear"
                        txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                    End If
                    txtSameWhereField = txtSameWhereField & "      OR NULLIF(CPA.plnPlanCode,'') IS NOT NULL" & vbCrLf
                    txtTableFieldName = txtTableFieldName & ",CPA.plnPlanCode"
                    If ShowLevelFlag > 0 Then
                        txtTableFieldName2 = txtTableFieldName2 & ",(CASE WHEN GROUPING(CPA.plnPlanCode)=0 THEN ISNULL(MAX(CPA.plnPlanCode),'zzzzzz') END)"
                    Else
                        txtTableFieldName2 = txtTableFieldName2 & ",CPA.plnPlanCode"
                    End If
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(CPA.plnPlanCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(CPA.plnPlanCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(CPA.plnPlanCode)=1 "
                    End If
                Case "承"
                    If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then
                        txtTableFieldName = txtTableFieldName & ",acvOutlayYear"
                        ' When "辦" is also present, "承" leaves the inner ORDER BY to the "辦" case,
                        ' which adds the year and business code at its own position.
                        If GroupOrder.IndexOf("辦") < 0 Then txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                    End If
                    txtSameWhereField = txtSameWhereField & "      OR NULLIF(acvBizCode,'') IS NOT NULL" & vbCrLf
                    txtTableFieldName = txtTableFieldName & ",acvBizCode"
                    If GroupOrder.IndexOf("辦") < 0 Then txtTableFieldName2 = txtTableFieldName2 & ",acvBizCode"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acvBizCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acvBizCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acvBizCode)=1 "
                    End If
                ' "辦" adds nothing to GROUP BY. With "承", the business code is grouped and can be
                ' sorted directly. Without it the code is not a grouping column, so only MAX(...)
                ' is allowed in ORDER BY.
                Case "辦"
                    If GroupOrder.IndexOf("承") >= 0 Then
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then txtTableFieldName2 = txtTableFieldName2 & ",acvOutlayYear"
                        txtTableFieldName2 = txtTableFieldName2 & ",acvBizCode"
                    Else
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then txtTableFieldName2 = txtTableFieldName2 & ",Max(acvOutlayYear)"
                        txtTableFieldName2 = txtTableFieldName2 & ",MAX(acvBizCode)"
                    End If
                Case "申"
                    txtTableFieldName = txtTableFieldName & ",acmWorkUnitNo"
                    txtTableFieldName2 = txtTableFieldName2 & ",acmWorkUnitNo"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acmWorkUnitNo)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acmWorkUnitNo)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acmWorkUnitNo)=1 "
                    End If
                Case "預"
                    txtTableFieldName = txtTableFieldName & ",acmBgtUnitNo"
                    txtTableFieldName2 = txtTableFieldName2 & ",acmBgtUnitNo"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acmBgtUnitNo)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acmBgtUnitNo)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acmBgtUnitNo)=1 "
                    End If
                Case "門"
                    txtTableFieldName = txtTableFieldName & ",acvAccKind"
                    txtTableFieldName2 = txtTableFieldName2 & ",acvAccKind"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acvAccKind)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acvAccKind)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acvAccKind)=1 "
                    End If
                Case "來"
                    txtTableFieldName = txtTableFieldName & ",acvBgtSourceCode"
                    txtTableFieldName2 = txtTableFieldName2 & ",acvBgtSourceCode"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acvBgtSourceCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acvBgtSourceCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acvBgtSourceCode)=1 "
                    End If
                Case "帳"
                    txtTableFieldName = txtTableFieldName & ",acmTeaCode"
                    txtTableFieldName2 = txtTableFieldName2 & ",acmTeaCode"
                    If iPoint2 < i Then
                        If txtCPLimit <> "" Then txtCPLimit = txtCPLimit & " AND "
                        txtCPLimit = txtCPLimit & " GROUPING(acmTeaCode)=1 "
                    End If
                    If iPoint3 < i Then
                        If txtCULimit <> "" Then txtCULimit = txtCULimit & " AND "
                        txtCULimit = txtCULimit & " GROUPING(acmTeaCode)=1 "
                    End If
                    If iPoint < i Then
                        If BudgetLimit <> "" Then BudgetLimit = BudgetLimit & " AND "
                        BudgetLimit = BudgetLimit & " GROUPING(acmTeaCode)=1 "
                    End If
                ' "年" groups by voucher year but adds no limit test.
                Case "年"
                    txtTableFieldName = txtTableFieldName & ",acmYear"
                    txtTableFieldName2 = txtTableFieldName2 & ",acmYear"
            End Select
        Next

        '群組的基本欄位
        If txtTableFieldName <> Nothing Then
            txtTableFieldName = txtTableFieldName.Substring(1)
            txtTableFieldName2 = txtTableFieldName2.Substring(1)
        End If

        ' Appending keeps any text the caller put into the ByRef SQL in front of the generated
        ' SELECT.
        SQL = SQL & "SELECT " & vbCrLf
        ' A SelectField that does not start with a comma replaces the whole generated column list.
        ' One that starts with a comma is appended after the generated columns further down.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            SQL = SQL & SelectField
        Else
            '預算金額
            If TopCnt = -1 AndAlso GroupOrder.IndexOf("流") < 0 Then
                SQL = SQL & " '0;0;0' AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額,0 AS 累計分配數 " & vbCrLf
            Else
                ' A leading "?" asks for a budget temp table to be built first. Left returns ""
                ' for Nothing, so a missing name leads to the direct bgtBudget subqueries.
                If Left(Budget_TmpTableName, 1) = "?" Then
                    '自動建立分配數的暫存檔
                    If RaiseConnFlag Then
                        If Budget_TmpTableName.Length > 1 Then
                            Budget_TmpTableName = Budget_TmpTableName.Substring(1)
                        Else
                            ' A bare "?" uses the fixed ## name. Conn is ByRef, so a connection
                            ' made here reaches the caller, and the same Conn is passed to
                            ' GetDbTable at the end.
                            Budget_TmpTableName = "##_TGTmp"
                        End If
                        If Conn Is Nothing Then Conn = NewConn(Nothing, Nothing)
                        ' From here on, the name returned by CreateBudgetTmpDT is used, not the
                        ' requested one.
                        Budget_TmpTableName = CreateBudgetTmpDT(StrFun.atoi(acmYear), EDateStr, SDateStr, -1, 0, 1, False, Budget_TmpTableName, Conn)
                    Else
                        Budget_TmpTableName = ""
                    End If
                End If
                ' Pass 0 builds the budget amount column. Pass 1 builds 累計分配數 or, with "流", the
                ' flow description. Both passes share the WHERE built below, so the budget rows
                ' they read are chosen alike.
                For i = 0 To 1
                    If Budget_TmpTableName <> "" Then
                        If i = 1 Then
                            ' With a temp table and Budget_GetMonthFlag, pass 0 already packs
                            ' SUM(累計分配數) as a fourth part, so pass 1 is skipped.
                            If Budget_GetMonthFlag = True Then Exit For
                            If GroupOrder.IndexOf("流") < 0 Then
                                If ShowLevelFlag = 2 Then
                                    SQL = SQL & " CASE WHEN GROUPING(" & txtTableFieldName.Substring(txtTableFieldName.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                    SQL = SQL & "ISNULL((SELECT SUM(累計分配數) " & vbCrLf
                                Else
                                    SQL = SQL & ",ISNULL((SELECT SUM(累計分配數) " & vbCrLf
                                End If
                                SQL = SQL & " FROM " & Budget_TmpTableName & " B" & vbCrLf
                            Else
                                SQL = SQL & ",ISNULL((SELECT MAX(流入流出說明) "
                                SQL = SQL & " FROM " & Budget_TmpTableName & " B " & vbCrLf
                            End If
                        Else
                            If ShowLevelFlag = 2 Then SQL = SQL & " CASE WHEN GROUPING(" & txtTableFieldName.Substring(txtTableFieldName.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                            ' The budget sums come back as one string joined by ';', for example
                            ' '1000;200;-50', so a single correlated subquery yields all of them.
                            ' The reader of the result must split it.
                            SQL = SQL & "ISNULL((SELECT " & vbCrLf
                            If GroupOrder.IndexOf("流") < 0 Then
                                ' From the temp table, the parts are its budget columns in a fixed
                                ' order. With "流", the second and third parts are the inflow and
                                ' outflow sums.
                                SQL = SQL & "     CONVERT(VARCHAR(20),SUM(預算金額))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(預備金或追加減預算金額))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(流入流出金額))"
                                If Budget_GetMonthFlag Then SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(累計分配數))"
                            Else
                                SQL = SQL & "     CONVERT(VARCHAR(20),SUM(預算金額))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(流入金額))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(流出金額))"
                                If Budget_GetMonthFlag Then SQL = SQL & "+';'+MAX(流入流出說明)"
                            End If
                            SQL = SQL & " FROM " & Budget_TmpTableName & " B" & vbCrLf
                        End If
                    Else
                        If i = 1 Then
                            If GroupOrder.IndexOf("流") < 0 Then
                                If ShowLevelFlag = 2 Then
                                    SQL = SQL & " CASE WHEN GROUPING(" & txtTableFieldName.Substring(txtTableFieldName.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                    SQL = SQL & "ISNULL((SELECT SUM(bgtmMoney) " & vbCrLf
                                Else
                                    SQL = SQL & ",ISNULL((SELECT SUM(bgtmMoney) " & vbCrLf
                                End If
                                ' The bgtKind and month tests that follow land in this LEFT JOIN's
                                ' ON clause, so they do not drop budget rows. They leave bgtmMoney
                                ' null for unmatched months, and SUM ignores nulls.
                                SQL = SQL & " FROM   bgtBudget B LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo " & vbCrLf
                                SQL = SQL & " AND ISNULL(bgtKind,'0') NOT IN ('1','2')" & vbCrLf
                                If SDate <> Nothing Then SQL = SQL & "AND BM.bgtmMonth>=MONTH(@SDate)" & vbCrLf
                                If EDate <> Nothing Then SQL = SQL & "AND BM.bgtmMonth<=MONTH(@EDate)" & vbCrLf
                            Else
                                SQL = SQL & ",ISNULL((SELECT MAX((CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN ISNULL(B.bgtMemo,BS.bgsMemo) END)) "
                                SQL = SQL & " FROM   bgtBudget B LEFT OUTER JOIN bgtBudgetSet BS ON B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo " & vbCrLf
                            End If
                        Else
                            If ShowLevelFlag = 2 Then SQL = SQL & " CASE WHEN GROUPING(" & txtTableFieldName.Substring(txtTableFieldName.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                            SQL = SQL & "ISNULL((SELECT " & vbCrLf
                            If GroupOrder.IndexOf("流") < 0 Then
                                ' The three sums split bgtMoney by the fixed source-code list. The
                                ' first takes codes inside it and the second codes outside it,
                                ' both for kinds other than 1, 2 and 4. The third takes kind '4'
                                ' on its own.
                                SQL = SQL & "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0')     IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END))"
                            Else
                                SQL = SQL & "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                ' For flows, kind '4' amounts inside the source-code list are
                                ' split by sign. Positives form the inflow sum, and negatives are
                                ' multiplied by -1, so a -500 row adds 500 to the outflow sum.
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END))"
                                SQL = SQL & "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END))"
                            End If
                            SQL = SQL & " FROM   bgtBudget B" & vbCrLf
                        End If
                    End If
                    SQL = SQL & " WHERE" & vbCrLf
                    ' parBgtKind "0" keeps budget rows whose year equals their outlay year, and
                    ' "1" those whose years differ. "-1" and other values apply no such test.
                    If parBgtKind = "0" Then
                        SQL = SQL & " B.bgtYear = B.bgtOutlayYear  And "
                    ElseIf parBgtKind = "1" Then
                        SQL = SQL & " B.bgtYear <> B.bgtOutlayYear  And "
                    End If
                    If EDate <> Nothing Then SQL = SQL & " B.bgtDate<=@EDate AND " & vbCrLf
                    If acmYear > 0 Then SQL = SQL & " B.bgtYear=@acmYear AND " & vbCrLf
                    If acmTeaCode <> Nothing Then SQL = SQL & " ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode AND " & vbCrLf
                    ' Source codes and account kinds are inlined as IN lists. The other filters
                    ' reuse the parameters bound at the top, so the budget side is limited the
                    ' same way as the payment rows.
                    If acvBgtSourceCode <> Nothing Then SQL = SQL & " ISNULL(B.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") AND " & vbCrLf
                    If acvAccKind <> Nothing Then SQL = SQL & " ISNULL(B.bgtAccKind,'') IN (" & acvAccKind & ") AND " & vbCrLf
                    If acmBgtUnitNo <> Nothing Then SQL = SQL & " ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo AND " & vbCrLf
                    If acmWorkUnitNo <> Nothing Then SQL = SQL & " ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @acmWorkUnitNo AND " & vbCrLf
                    If acvBizCode <> Nothing Then SQL = SQL & " ISNULL(B.bgtBizCode,'') LIKE @acvBizCode And " & vbCrLf
                    If plnPlanCode <> Nothing Then SQL = SQL & " ISNULL(B.bgtPlanCode,'') LIKE @plnPlanCode AND " & vbCrLf
                    If oulOutlayCode <> Nothing Then SQL = SQL & " ISNULL(B.bgtOutlayCode,'') LIKE @oulOutlayCode AND " & vbCrLf
                    If FirstYear Then SQL = SQL & " B.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear) AND " & vbCrLf

                    ' The subquery matches budget rows to the current output row in two ways
                    ' joined by OR. The first is exact: each grouped dimension must equal the
                    ' row's value, and every ungrouped one must be empty in the budget row. Names
                    ' without the bgt prefix, such as plnPlanCode and acmBgtUnitNo, correlate with
                    ' the outer row. On a rolled-up row that value is NULL, so ISNULL(...,'') asks
                    ' for an empty budget code.
                    SQL = SQL & " (((1=1 " & vbCrLf
                    ' A row year of 0 or NULL, as on a rolled-up row, lets any budget year match.
                    If GroupOrder.IndexOfAny("承計用工".ToCharArray) >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                    If GroupOrder.IndexOf("計") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtPlanCode, '')  = ISNULL(plnPlanCode,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtPlanCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("用") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtOutlayCode, '') = ISNULL(oulOutlayCode,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtOutlayCode, '') = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("預") >= 0 Then
                        SQL = SQL & "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(acmBgtUnitNo,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("申") >= 0 Then
                        SQL = SQL & "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(acmWorkUnitNo,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("帳") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtTeaCode, '')  = ISNULL(acmTeaCode,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtTeaCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("來") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtBgtSourceCode, '')  = ISNULL(acvBgtSourceCode,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("門") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtAccKind, '')  = ISNULL(acvAccKind,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtAccKind, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("承") >= 0 Then
                        SQL = SQL & "  AND ISNULL(B.bgtBizCode, '')  = ISNULL(acvBizCode,'')" & vbCrLf
                    Else
                        SQL = SQL & "  AND ISNULL(B.bgtBizCode, '')  = ''" & vbCrLf
                    End If
                    SQL = SQL & " )" & vbCrLf
                    SQL = SQL & " OR" & vbCrLf
                    ' The second branch matches by prefix: ISNULL(code,'')+'%' takes the row's
                    ' code and every code under it, and on a rolled-up row it becomes '%',
                    ' matching everything. Ungrouped dimensions are not tested here. Rows found
                    ' this way must still pass the bgtIndepFlag test below.
                    SQL = SQL & " (1=1 " & vbCrLf
                    If GroupOrder.IndexOfAny("承計用工".ToCharArray) >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                    If GroupOrder.IndexOf("計") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                    If GroupOrder.IndexOf("用") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                    If GroupOrder.IndexOf("預") >= 0 Then SQL = SQL & "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                    If GroupOrder.IndexOf("申") >= 0 Then SQL = SQL & "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                    If GroupOrder.IndexOf("帳") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                    ' For source code and account kind, an empty value becomes '%'. These two
                    ' therefore match either exactly or all, not by prefix.
                    If GroupOrder.IndexOf("來") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                    If GroupOrder.IndexOf("門") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                    If GroupOrder.IndexOf("承") >= 0 Then SQL = SQL & "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf
                    ' Flag '0' rows pass. Flag '2' rows pass only if no other in-scope budget row
                    ' sits at or above them in the code hierarchy.
                    SQL = SQL & "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" & vbCrLf
                    SQL = SQL & "      OR (ISNULL(B.bgtIndepFlag,'0')='2' " & vbCrLf
                    ' With a temp table, the check is its 上層 column tested for 0. Otherwise the
                    ' NOT EXISTS below searches bgtBudget directly.
                    If Budget_TmpTableName <> "" Then
                        SQL = SQL & "          AND (上層=0" & vbCrLf
                    Else
                        ' BZ is searched under the same parameter filters and group-scope prefixes
                        ' as B. Only budget rows that could also be counted in this output row
                        ' compete with it.
                        SQL = SQL & "          AND NOT EXISTS" & vbCrLf
                        SQL = SQL & "          (SELECT * FROM bgtBudget BZ" & vbCrLf
                        SQL = SQL & "           WHERE 1=1 " & vbCrLf
                        If EDate <> Nothing Then SQL = SQL & "             AND BZ.bgtDate<=@EDate " & vbCrLf
                        If acmYear > 0 Then SQL = SQL & "             AND BZ.bgtYear=@acmYear " & vbCrLf
                        If acmTeaCode <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtTeaCode,'') LIKE @acmTeaCode " & vbCrLf
                        If acvBgtSourceCode <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") " & vbCrLf
                        If acvAccKind <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtAccKind,'') IN (" & acvAccKind & ") " & vbCrLf
                        If acmBgtUnitNo <> Nothing Then SQL = SQL & "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
                        If acmWorkUnitNo <> Nothing Then SQL = SQL & "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'') LIKE @acmWorkUnitNo " & vbCrLf
                        If acvBizCode <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtBizCode,'') LIKE @acvBizCode " & vbCrLf
                        If plnPlanCode <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtPlanCode,'') LIKE @plnPlanCode " & vbCrLf
                        If oulOutlayCode <> Nothing Then SQL = SQL & "             AND ISNULL(BZ.bgtOutlayCode,'') LIKE @oulOutlayCode " & vbCrLf
                        If FirstYear Then SQL = SQL & "             AND BZ.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),BZ.bgtOutlayYear) " & vbCrLf
                        If GroupOrder.IndexOfAny("承計用工".ToCharArray) >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf
                        If GroupOrder.IndexOf("計") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("用") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("預") >= 0 Then SQL = SQL & "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("申") >= 0 Then SQL = SQL & "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("帳") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("來") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                        If GroupOrder.IndexOf("門") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                        If GroupOrder.IndexOf("承") >= 0 Then SQL = SQL & "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf
                        ' BZ must differ from B in at least one key column, so a row never
                        ' excludes itself.
                        SQL = SQL & "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf
                        SQL = SQL & "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf
                        SQL = SQL & "                     )" & vbCrLf
                        ' B is excluded when every key of B starts with BZ's key. That means BZ's
                        ' codes are prefixes of B's, and BZ's kind, year, source code and account
                        ' kind are equal or empty. For example, a flag-2 row for plan 'A12' is
                        ' dropped when a row for 'A1' exists with otherwise equal keys.
                        SQL = SQL & "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf
                        SQL = SQL & "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf
                        SQL = SQL & "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf
                        SQL = SQL & "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf
                    End If
                    SQL = SQL & "         ))" & vbCrLf
                    SQL = SQL & "     )" & vbCrLf
                    SQL = SQL & " )))" & vbCrLf
                    ' Pass 1 closes as 累計分配數, which is zero when no budget row matches. With "流"
                    ' it closes as 流入流出說明, which is empty in that case.
                    If i = 1 Then
                        If GroupOrder.IndexOf("流") < 0 Then
                            If ShowLevelFlag = 2 Then
                                SQL = SQL & " ELSE 0 END) AS 累計分配數" & vbCrLf
                            Else
                                SQL = SQL & "),0) AS 累計分配數" & vbCrLf
                            End If
                        Else
                            SQL = SQL & "),'') AS 流入流出說明" & vbCrLf
                        End If
                    Else
                        ' With Budget_GetMonthFlag the default holds four parts, matching the
                        ' temp-table string that packs SUM(累計分配數) fourth, and 累計分配數 is also output
                        ' as its own 0.0 column. With "流", the other flow columns are output as
                        ' zero here.
                        If Budget_GetMonthFlag Then
                            If ShowLevelFlag = 2 Then
                                SQL = SQL & " ELSE 0 END) " & vbCrLf
                            Else
                                SQL = SQL & "),'0;0;0;0')" & vbCrLf
                            End If
                            If GroupOrder.IndexOf("流") < 0 Then
                                SQL = SQL & " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額" & vbCrLf
                                SQL = SQL & ",0.0 AS 累計分配數" & vbCrLf
                            Else
                                SQL = SQL & " AS 原分配預算數,0.0 AS 流入金額,0.0 AS 流入百分比,0.0 AS 流出金額,0.0 AS 流出百分比,0.0 AS 流用後分配預算數 " & vbCrLf
                                SQL = SQL & ",'' AS 流入流出說明" & vbCrLf
                            End If
                        Else
                            If ShowLevelFlag = 2 Then
                                SQL = SQL & " ELSE 0 END) " & vbCrLf
                            Else
                                SQL = SQL & "),'0;0;0')" & vbCrLf
                            End If
                            If GroupOrder.IndexOf("流") < 0 Then
                                SQL = SQL & " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額" & vbCrLf
                            Else
                                SQL = SQL & " AS 原分配預算數,0.0 AS 流入金額,0.0 AS 流入百分比,0.0 AS 流出金額,0.0 AS 流出百分比,0.0 AS 流用後分配預算數 " & vbCrLf
                            End If
                        End If
                    End If
                Next
            End If
            ' The grouped query is wrapped as a derived table, with the budget columns computed in
            ' the outer SELECT, in three cases: a row count is capped, GroupFilter is a filter
            ' rather than an ORDER BY, or "工" is present. FirstSql records whether a column
            ' already precedes the next one, so commas land correctly.
            If TopCnt > 0 OrElse (GroupFilter <> Nothing AndAlso InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 0) OrElse GroupOrder.IndexOf("工") >= 0 Then
                SQL = SQL & ",* FROM ( SELECT " & vbCrLf
                If TopCnt > 0 Then
                    SQL = SQL & " TOP " & TopCnt & vbCrLf
                ElseIf GroupOrder.IndexOf("工") >= 0 Then
                    ' SQL Server accepts ORDER BY inside a derived table only together with TOP.
                    ' "工" therefore uses TOP 100 PERCENT to keep the inner ORDER BY added at the
                    ' end.
                    SQL = SQL & " TOP 100 PERCENT " & vbCrLf
                End If
                FirstSql = False
            Else
                FirstSql = True
            End If
            ' 承辦部門 shows a business name only when every row in the group shares one business code
            ' (MAX = MIN), and is '' otherwise. The name comes from codBizName for the group's
            ' largest outlay year, with bizAliasName preferred.
            If GroupOrder.IndexOf("辦") >= 0 Then
                If FirstSql Then
                    SQL = SQL & ","
                Else
                    FirstSql = True
                End If
                WEvArr = txtTableFieldName.Split(",")
                W = WEvArr(UBound(WEvArr))
                ' With "計", the name is also held back on rows where the last grouping column is
                ' rolled up.
                If GroupOrder.IndexOf("計") >= 0 Then
                    If W <> Nothing Then
                        SQL = SQL & " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) And Grouping( " & W & " )=0 THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                    Else
                        SQL = SQL & " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                    End If
                Else
                    SQL = SQL & " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                End If
                SQL = SQL & "  ELSE ("
                SQL = SQL & " '' " & vbCrLf
                SQL = SQL & ") END) as 承辦部門 " & vbCrLf
            End If
            '項目
            If (GroupOrder.IndexOf("群") >= 0) OrElse ShowLevelFlag = 0 OrElse TopCnt > 0 OrElse _
               (GroupFilter <> Nothing AndAlso InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 0) OrElse GroupOrder.IndexOf("工") >= 0 Then
                ' The grouping columns are output as columns of their own when the result is
                ' wrapped, has no rollup, or 群 asks for them.
                If FirstSql Then
                    SQL = SQL & ","
                Else
                    FirstSql = True
                End If
                ' The aliases let the outer budget subqueries and the outer ORDER BY refer to
                ' plnPlanCode and CPA_plnPlanCode by name after wrapping.
                SQL = SQL & txtTableFieldName.Replace("CPA.plnPlanCode", "CPA.plnPlanCode AS CPA_plnPlanCode").Replace("CP.plnPlanCode", "CP.plnPlanCode AS plnPlanCode")
            End If
            ' The 項 column is a text label per row, assembled from the pieces GetGroupOrder_SQL
            ' returns for each character.
            If GroupOrder.IndexOf("項") >= 0 Then
                If FirstSql Then
                    SQL = SQL & ","
                Else
                    FirstSql = True
                End If
                ' LevelCnt counts the label levels used so far and is passed to GetGroupOrder_SQL
                ' with each character. "工" adds SubPlanLevel, "計" adds 5 minus it, and "用" adds
                ' the number of oulLevel entries or 4. Any other character that yields text adds
                ' 1, and "總" starts the count at 1.
                Dim LevelCnt As Integer = 0
                If ShowLevelFlag > 0 Then
                    SQL = SQL & "    (CASE" & vbCrLf
                    If GroupOrder.IndexOf("總") >= 0 Then LevelCnt = LevelCnt + 1
                End If
                ' txtShowLevel starts as adGroupOrder. Below 9 the pieces are prepended to build a
                ' CASE; at 9 and above they are joined in one line with '－'. Option Strict Off
                ' lets this String be compared and added as a number.
                Dim txtShowLevel As String = adGroupOrder
                For i = 0 To GroupOrder.Length - 1
                    ' The third argument tells GetGroupOrder_SQL whether this character is at or
                    ' before the first of "承計用工".
                    strTmp = GetGroupOrder_SQL(GroupOrder.Chars(i), LevelCnt, (GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i), txtShowLevel, SubPlanLevel)
                    If strTmp <> "" Then
                        If GroupOrder.Chars(i) = "工" Then
                            LevelCnt = LevelCnt + SubPlanLevel
                        ElseIf GroupOrder.Chars(i) = "計" Then
                            LevelCnt = LevelCnt + (5 - SubPlanLevel)
                        ElseIf GroupOrder.Chars(i) = "用" Then
                            If oulLevel <> "" Then
                                LevelCnt = LevelCnt + oulLevel.Split(",").Length
                            Else
                                LevelCnt = LevelCnt + 4
                            End If
                        Else
                            '非層級項目，層級+1
                            LevelCnt = LevelCnt + 1
                        End If
                        If txtShowLevel < 9 Then
                            ' A "全" right after a character switches the rest to the joined form.
                            ' The pieces gathered so far move to PrintItemName2 and are emitted
                            ' after the new ones.
                            If GroupOrder.Length > i + 1 AndAlso GroupOrder.Chars(i + 1) = "全" Then
                                txtShowLevel = txtShowLevel + 10
                                PrintItemName2 = PrintItemName1
                                PrintItemName1 = ""
                            End If
                            PrintItemName1 = strTmp & PrintItemName1
                        ElseIf GroupOrder.Chars(i) = "承" AndAlso GroupOrder.IndexOf("辦") >= 0 Then
                        Else
                            ' In joined mode, "承" adds nothing when "辦" is present. Other pieces
                            ' get a '－' prefix only when their value is non-empty, and the first
                            ' piece goes in bare. For example, pieces 'A', '' and 'B' read 'A－B'.
                            If PrintItemName1 <> "" Then
                                '有兩個以上的項目層次時才加上-
                                PrintItemName1 = PrintItemName1 & "+(CASE WHEN " & strTmp & "<>'' THEN '－'+" & strTmp & " ELSE '' END)"
                            Else
                                PrintItemName1 = PrintItemName1 & strTmp
                            End If
                        End If
                    End If
                Next
                SQL = SQL & PrintItemName1 & PrintItemName2 & vbCrLf
                ' The grand-total row of the rollup falls through every WHEN and is labelled '總計'.
                If ShowLevelFlag > 0 Then
                    SQL = SQL & "     ELSE '總計' END)" & vbCrLf
                End If
                SQL = SQL & " AS 項目" & vbCrLf
            End If
            '取得金額
            If GroupOrder.IndexOf("流") < 0 Then
                If FirstSql Then
                    SQL = SQL & ","
                Else
                    FirstSql = True
                End If
                ' ChkBudget adds a first branch for rows where plan and outlay are both rolled up.
                ChkBudget = (GroupOrder.IndexOf("用") >= 0 And GroupOrder.IndexOf("計") >= 0)
                ' The plan and outlay codes are joined by prefix for rollup, so an entry appears
                ' once for each ancestor code. Where a code column is rolled up, each sum counts
                ' only the copy whose joined code equals the entry's own code, so every entry is
                ' counted once. In detail rows each group holds one code, so plain sums are
                ' correct. Case 1 tests CU, case 0 tests CP.
                Select Case adGroupOrder
                    Case 1
                        SQL = SQL & "(CASE "
                        If ChkBudget Then
                            ' 實支數 counts non-prepaid rows of kind 11 or more whose voucher year
                            ' equals ISNULL(acpPayYear1, acpPayYear).
                            SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & "AND ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear) THEN EV.acvMoney ELSE 0 END)) END) AS 實支數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & "  WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        ' 暫付數 is the prepaid counterpart: kind 11 or more with acvPrePayFlag '1'.
                        SQL = SQL & "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')    THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 THEN EV.acvMoney ELSE 0 END)) END) AS 暫付數" & vbCrLf

                        ' 未核銷會簽數, 執行率 and 可動支餘額 are output as 0.0 here.
                        SQL = SQL & ",0.0 AS 未核銷會簽數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        ' 會簽數 and 標餘款 split each row on one test: acvMoney_ResFlag=3 with kind 1
                        ' or 2. That pair goes to 標餘款 and everything else to 會簽數, so with non-null
                        ' flags every row lands in exactly one of them.
                        SQL = SQL & "       THEN SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 會簽數" & vbCrLf

                        SQL = SQL & ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf

                        ' 決標未執行數 sums kind 3 rows, with no pay-year test.
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) END) AS 決標未執行數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & "  WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 標餘款" & vbCrLf

                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            ' 繳回款 sums acvAdjustMoney, not acvMoney, for kind 12 in the matching
                            ' pay year.
                            SQL = SQL & " AND acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1,acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear)  AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) END) AS 繳回款" & vbCrLf
                        ' 決標數 is added only with "決" or an empty GroupOrder. Case 1 selects rows
                        ' with acmBgtKind '1'. The other branches require acvNo2 greater than 0
                        ' together with a kind test.
                        If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = "" Then
                            SQL = SQL & ",(CASE "
                            If ChkBudget Then
                                SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL = SQL & "AND EV.acmBgtKind='1' THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL = SQL & " WHEN GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN EV.acmBgtKind='1' AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL = SQL & "       ELSE SUM((CASE WHEN EV.acmBgtKind='1' THEN EV.acvMoney ELSE 0 END)) END) AS 決標數" & vbCrLf
                        End If
                    Case 0
                        SQL = SQL & " (CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')     THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) END) AS 實支數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & " AND ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN EV.acvMoney ELSE 0 END)) END) AS 暫付數" & vbCrLf
                        SQL = SQL & ",0.0 AS 未核銷會簽數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & "AND (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 會簽數" & vbCrLf
                        SQL = SQL & ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & "AND  acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) END) AS 決標未執行數" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & "AND  acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 標餘款" & vbCrLf
                        SQL = SQL & ",(CASE "
                        If ChkBudget Then
                            SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                            SQL = SQL & "AND acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                        End If
                        SQL = SQL & "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                        SQL = SQL & "       THEN SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')    THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                        SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) END) AS 繳回款" & vbCrLf
                        If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = "" Then
                            SQL = SQL & ",(CASE "
                            If ChkBudget Then
                                SQL = SQL & "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL = SQL & "AND acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL = SQL & " WHEN GROUPING(CP.plnPlanCode) = 1 THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(acvNo2,0)>0 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL = SQL & "       ELSE SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END)) END) AS 決標數" & vbCrLf
                        End If
                    ' Without rollup-aware codes (ShowLevelFlag 0, or neither "計" nor "用"), plain
                    ' sums suffice. Only this branch reads SDateChkMarkFlag.
                    Case Else
                        ' With SDateChkMarkFlag, the start date is tested per amount, each against
                        ' @SDate. Kind 11 uses acpMarkDateP and kind 12 uses acpMarkDateP1.
                        ' Sign-off amounts use
                        ' ISNULL(ISNULL(acmMarkDateM2,acmMarkDateM1),acmMarkDate), and unexecuted
                        ' awards use acmMarkDateM2.
                        If SDateChkMarkFlag = True Then
                            SQL = SQL & "SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear) And ((acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 實支數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 And ((acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 暫付數" & vbCrLf
                            SQL = SQL & ",0.0 AS 未核銷會簽數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) And ISNULL(ISNULL(acmMarkDateM2,acmMarkDateM1),acmMarkDate)>=@SDate THEN EV.acvMoney ELSE 0 END)) AS 會簽數" & vbCrLf
                            SQL = SQL & ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind=3 And acmMarkDateM2>=@SDate THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) And ISNULL(ISNULL(acmMarkDateM2,acmMarkDateM1),acmMarkDate)>=@SDate THEN EV.acvMoney  ELSE 0 END)) AS 標餘款" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) And acpMarkDateP1>=@SDate THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款" & vbCrLf

                            If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = "" Then SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 And ((acvMoney_Kind=3 And acmMarkDateM2>=@SDate) OR (acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 決標數" & vbCrLf
                        Else
                            SQL = SQL & "SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 實支數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN EV.acvMoney ELSE 0 END)) AS 暫付數" & vbCrLf
                            SQL = SQL & ",0.0 AS 未核銷會簽數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 會簽數" & vbCrLf
                            SQL = SQL & ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 標餘款" & vbCrLf
                            SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind=12 AND acmYear= IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款" & vbCrLf
                            If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = "" Then SQL = SQL & ",SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END)) AS 決標數" & vbCrLf
                        End If
                End Select
            End If
            ' A comma-led SelectField follows the generated columns.
            If SelectField <> Nothing Then
                SQL = SQL & vbCrLf & SelectField & vbCrLf
            End If
        End If
        ' The source EV is a UNION ALL of payment rows and budget-only rows. Both are written with
        ' the same columns in the same order.
        SQL = SQL & " FROM (" & vbCrLf

        ' Payment rows are read only when at least one of the five Res/Kind flags is set. The same
        ' flags are passed on to GetPayDetailSQL.
        If UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag Then
            ' Null codes are folded to '' and a null year to 0, so they group together with empty
            ' values. Budget and work unit numbers fall back on each other, the same way as on the
            ' budget side.
            SQL = SQL & "SELECT ISNULL(M.acmTeaCode,'') AS acmTeaCode,ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo" & vbCrLf
            SQL = SQL & "      ,ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode" & vbCrLf
            SQL = SQL & "      ,ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode" & vbCrLf
            SQL = SQL & "      ,acvPrePayFlag" & vbCrLf
            SQL = SQL & "      ,acvMoney,acvAdjustMoney,acvMoney_Kind,acvMoney_ResFlag" & vbCrLf
            SQL = SQL & "      ,EV.acmYear,EV.acmNo" & vbCrLf
            SQL = SQL & "      ,ISNULL(M.acmBgtKind,'0') AS acmBgtKind" & vbCrLf
            SQL = SQL & "      ,ISNULL(acvMemo,M.acmMemo) AS acvMemo" & vbCrLf
            SQL = SQL & "      ,EV.acvNo2,EV.acpPayYear" & vbCrLf
            SQL = SQL & "      , EV.acpPayYear1 "
            ' OtherFieldKind 1, 2 and 3 add more columns cumulatively. The budget-only SELECT adds
            ' NULL or zero columns at the same levels, and the two lists must stay in step for the
            ' UNION ALL.
            If OtherFieldKind >= 1 Then
                SQL = SQL & "      ,ISNULL(M.acmWordNum,'') AS acmWordNum,ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') AS acmTopWordNum,ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') AS acmPayName" & vbCrLf
                SQL = SQL & "      ,EV.acvNo,acvSubNo,M.acmMarkDate,EV.acmMarkDateM1,EV.acmMarkDateM2,EV.acpMarkDateP,EV.acpMarkDateP1" & vbCrLf
                SQL = SQL & "      ,VMoney,V1Money,V2Money,PVMoney,PV1Money " & vbCrLf
                SQL = SQL & "      ,NULL AS acvBgtYear"
                SQL = SQL & "      ,NULL AS acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                SQL = SQL & "      ,EV.acmNo1,acvNo1,acmNo2,acpPayNo,acpPayNo1,acvSubNo1 " & vbCrLf
            End If
            If OtherFieldKind >= 3 Then
                SQL = SQL & "      ,acvMoney_Prv,acvMoney_Kind_Prv" & vbCrLf
            End If
            SQL = SQL & "FROM " & vbCrLf
            ' A ready table of payment details can be named instead of the GetPayDetailSQL
            ' subquery. It must supply the columns read here.
            If PayDetail_TmpTableName <> "" Then
                SQL = SQL & PayDetail_TmpTableName
            Else
                ' With SDateChkMarkFlag, no start date goes to GetPayDetailSQL, since the amounts
                ' test mark dates instead. That call also gets an OtherFieldKind of at least 1.
                If SDateChkMarkFlag = True Then
                    SQL = SQL & "(" & GetPayDetailSQL(EDate, Nothing, IIf(OtherFieldKind < 1, 1, OtherFieldKind), acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & ")"
                Else
                    SQL = SQL & "(" & GetPayDetailSQL(EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & ")"
                End If
            End If
            ' Vouchers are joined through acmNoPrv. The lines that follow extend this ON clause
            ' rather than a WHERE, which filters the same way for this inner join.
            SQL = SQL & " EV JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNoPrv" & vbCrLf
            ' Month window for the entries: a budget year before the voucher year counts as month
            ' 1 and a later one as month 12; otherwise acvBgtMonth or the voucher month is used.
            ' With SMonth 3, an entry with an earlier budget year fails because 1>=3 is false.
            ' SMonth is skipped with SDateChkMarkFlag, and -1 turns either bound off.
            If SMonth >= 0 AndAlso SDateChkMarkFlag = False Then
                SQL = SQL & "AND  ((EV.acvBgtYear<M.acmYear And 1>=" & SMonth & ") OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)>=" & SMonth & ") OR (EV.acvBgtYear>M.acmYear And 12>=" & SMonth & ") ) " & vbCrLf
            End If
            If EMonth >= 0 Then
                SQL = SQL & "AND  ((EV.acmYear<M.acmYear And 1<=" & EMonth & ") Or (EV.acvBgtYear<M.acmYear And 1<=" & EMonth & ")  OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)<=" & EMonth & ") OR (EV.acvBgtYear>M.acmYear And 12<=" & EMonth & ") ) " & vbCrLf
            End If
            ' These filters apply only to payment rows. When any of them is set, the budget-only
            ' rows are left out below.
            If acmWorkUserNo <> Nothing Then SQL = SQL & "AND ISNULL(M.acmWorkUserNo,'') LIKE @acmWorkUserNo " & vbCrLf
            If acmWordNum <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(ISNULL(acvNo,acvSubNo),0)) LIKE @acmWordNum " & vbCrLf
            If acmMemo <> Nothing Then SQL = SQL & "AND (ISNULL(EV.acvMemo,'') LIKE @acmMemo OR ISNULL(M.acmMemo,'') LIKE @acmMemo)" & vbCrLf
            If acmPayName <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') LIKE @acmPayName" & vbCrLf
            ' This adds an inner JOIN, so the AND pieces after it become part of its ON clause and
            ' still filter rows.
            If acmProdCaseNum <> Nothing Then SQL = SQL & " JOIN actMainProd MP ON MP.acmYear=M.acmYear AND MP.acmNo=M.acmNo AND MP.acmNo1=EV.acmNo1 AND MP.acmProdCaseNum LIKE @acmProdCaseNum " & vbCrLf
            If ChkV2Flag Then SQL = SQL & "AND EV.acvNo2>0 " & vbCrLf
            If ChkV2ResFlag Then SQL = SQL & "AND (acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2)) " & vbCrLf
            If ChkPrePayFlag Then SQL = SQL & "AND (EV.acvMoney_Kind>=10 AND EV.acvPrePayFlag='1')" & vbCrLf
            ' Only rows with an open remainder are kept. The base is acvMoney for kind 1 with
            ' ResFlag 2, else V1Money or VMoney, and acvMoney is subtracted for kinds above 10.
            ' For example, VMoney 1000 and a kind 11 row of 400 leave 600, which passes.
            If ChkNoFinalFlag Then
                SQL = SQL & " AND (EV.acvMoney_Kind<10 OR EV.acvMoney_ResFlag>0 OR EV.acvPrePayFlag='1')" & vbCrLf
                SQL = SQL & " AND (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) - (CASE WHEN acvMoney_Kind>10 THEN EV.acvMoney ELSE 0 END) > 0 " & vbCrLf
            End If

            ' parAccNoFlag "1" keeps rows with any of the three exchange numbers, and "2" rows
            ' with none. "0" applies no filter.
            If parAccNoFlag = "1" Then
                SQL = SQL & " And ( IsNull(EV.acvExchNoPV,'')<>'' Or IsNull(Ev.acvExchNoPV1,'') <>'' Or IsNull(EV.acvExchNo1PV1,'')<>'' ) "
            ElseIf parAccNoFlag = "2" Then
                SQL = SQL & " And ( IsNull(EV.acvExchNoPV,'')='' And IsNull(Ev.acvExchNoPV1,'') ='' And IsNull(EV.acvExchNo1PV1,'')='' ) "
            End If

            ' Filter is raw SQL joined with AND into the same ON clause, and may use EV and M.
            If Filter <> Nothing Then SQL = SQL & " AND " & Filter

            ' Without a year, the WHERE starts with 1=1 so every following test can begin with
            ' AND.
            If acmYear > 0 Then
                SQL = SQL & "WHERE EV.acmYear=@acmYear " & vbCrLf
            Else
                SQL = SQL & "WHERE 1=1 " & vbCrLf
            End If
            If acmTeaCode <> Nothing Then SQL = SQL & "AND ISNULL(M.acmTeaCode,'') LIKE @acmTeaCode " & vbCrLf
            If acvBgtSourceCode <> Nothing Then SQL = SQL & "AND EV.acvBgtSourceCode IN (" & acvBgtSourceCode & ") " & vbCrLf
            If acvAccKind <> Nothing Then SQL = SQL & "AND EV.acvAccKind IN (" & acvAccKind & ") " & vbCrLf
            If acmBgtUnitNo <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
            If acmWorkUnitNo <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') LIKE @acmWorkUnitNo " & vbCrLf
            If acvBizCode <> Nothing Then SQL = SQL & "AND EV.acvBizCode LIKE @acvBizCode " & vbCrLf
            If plnPlanCode <> Nothing Then SQL = SQL & "AND EV.acvPlanCode LIKE @plnPlanCode " & vbCrLf
            If oulOutlayCode <> Nothing Then SQL = SQL & "AND EV.acvOutlayCode LIKE @oulOutlayCode " & vbCrLf
            If FirstYear Then SQL = SQL & "AND EV.acvOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),EV.acvOutlayYear) " & vbCrLf
        End If

        '加入分配數
        If (acmWorkUserNo = Nothing AndAlso acmWordNum = Nothing AndAlso acmMemo = Nothing AndAlso acmPayName = Nothing AndAlso acmProdCaseNum = Nothing AndAlso ChkV2Flag = False AndAlso ChkV2ResFlag = False AndAlso ChkPrePayFlag = False AndAlso ChkNoFinalFlag = False) _
           OrElse Not (UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag) Then
            ' The budget-only part is added when none of the payment-only filters is set, since
            ' budget rows have no such fields, or when no payment rows are read at all. UNION ALL
            ' is written only if payment rows precede it.
            If UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag Then SQL = SQL & "UNION ALL" & vbCrLf
            ' Budget rows carry zero money and a NULL acmNo, so they add groups and budget matches
            ' without changing the sums. DISTINCT folds rows repeated by the joins below.
            SQL = SQL & "SELECT DISTINCT ISNULL(B.bgtTeaCode,'') AS acmTeaCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')  AS acmWorkUnitNo" & vbCrLf
            SQL = SQL & "      ,ISNULL(B.bgtPlanCode,'') AS acvPlanCode,ISNULL(B.bgtOutlayYear,0) AS acvOutlayYear,ISNULL(B.bgtOutlayCode,'') AS acvOutlayCode" & vbCrLf
            SQL = SQL & "      ,ISNULL(B.bgtBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(B.bgtAccKind,'') AS acvAccKind,ISNULL(B.bgtBizCode,'') AS acvBizCode" & vbCrLf
            SQL = SQL & "      ,'0' AS acvPrePayFlag" & vbCrLf
            SQL = SQL & "      ,0 AS acvMoney,0 AS acvAdjustMoney,0 AS acvMoney_Kind,0 AS acvMoney_ResFlag" & vbCrLf
            SQL = SQL & "      ,B.bgtYear AS acmYear,NULL AS acmNo" & vbCrLf
            SQL = SQL & "      ,'0' AS acmBgtKind" & vbCrLf
            SQL = SQL & "      ,'' AS acvMemo" & vbCrLf
            SQL = SQL & "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
            SQL = SQL & "       , Null As acpPayYear1 "
            If OtherFieldKind >= 1 Then
                SQL = SQL & "      ,'' AS acmWordNum,'' AS acmTopWordNum,'' AS acmPayName" & vbCrLf
                SQL = SQL & "      ,NULL AS acvNo,NULL AS acvSubNo,NULL AS acmMarkDate,NULL AS acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                SQL = SQL & "      ,NULL as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                SQL = SQL & "      ,NULL AS acvBgtYear"
                SQL = SQL & "      ,NULL AS acvBgtMonth" & vbCrLf
            End If
            If OtherFieldKind >= 2 Then
                SQL = SQL & "      ,NULL AS acmNo1,NULL AS acvNo1,NULL AS acmNo2" & vbCrLf
                SQL = SQL & "      ,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
            End If
            If OtherFieldKind >= 3 Then
                SQL = SQL & "      ,0 AS acvMoney_Prv,0 AS acvMoney_Kind_Prv" & vbCrLf
            End If
            SQL = SQL & "From" & vbCrLf
            ' When the temp table was built, it replaces bgtBudget here as well.
            If Budget_TmpTableName <> "" Then
                SQL = SQL & Budget_TmpTableName & " B LEFT OUTER JOIN" & vbCrLf
            Else
                SQL = SQL & "bgtBudget B LEFT OUTER JOIN" & vbCrLf
            End If
            ' Budget rows are left-joined to vouchers and payment visas, with PV1 values taking
            ' precedence over PV and PV over V. The WHERE keeps only rows with M.acmNo IS NULL, so
            ' only budget rows that no voucher matches are added.
            SQL = SQL & "(" & vbCrLf
            SQL = SQL & " ActMain M Join ActVisa V ON M.acmYear=V.acmYear And M.acmNo=V.acmNo" & vbCrLf
            SQL = SQL & " Left OUTER JOIN" & vbCrLf
            SQL = SQL & " (ActPayVisa PV Join ActPay P ON PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv, PV.acmNo) =P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
            SQL = SQL & "  LEFT OUTER JOIN" & vbCrLf
            SQL = SQL & "  ActPayVisa1 PV1 ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
            SQL = SQL & "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
            SQL = SQL & "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
            SQL = SQL & "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
            SQL = SQL & " )" & vbCrLf
            SQL = SQL & " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
            SQL = SQL & ")" & vbCrLf
            SQL = SQL & "ON  B.bgtYear=M.acmYear" & vbCrLf
            ' This test sits in the ON clause, so it narrows which budget rows can find a voucher.
            ' Rows of other kinds never match and pass the IS NULL test.
            If GroupOrder.IndexOf("流") >= 0 AndAlso UserRes1Flag = False AndAlso Kind1Res2_3_11Flag = False AndAlso Kind2Res3_11Flag = False AndAlso Kind3Res11Flag = False AndAlso Kind11Res12Flag = False Then SQL = SQL & "AND B.bgtKind='4' " & vbCrLf
            SQL = SQL & "AND B.bgtTeaCode=M.acmTeaCode" & vbCrLf
            SQL = SQL & "AND B.bgtDepCode=ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)" & vbCrLf
            SQL = SQL & "AND B.bgtWorkUnitNo=ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo)" & vbCrLf
            SQL = SQL & "AND B.bgtOutlayYear=ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V.acvOutlayYear)" & vbCrLf
            SQL = SQL & "AND B.bgtPlanCode=ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V.acvPlanCode)" & vbCrLf
            SQL = SQL & "AND B.bgtOutlayCode=ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V.acvOutlayCode)" & vbCrLf
            SQL = SQL & "AND B.bgtBgtSourceCode=ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V.acvBgtSourceCode)" & vbCrLf
            SQL = SQL & "AND B.bgtAccKind=ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V.acvAccKind)" & vbCrLf
            SQL = SQL & "AND B.bgtBizCode=ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V.acvBizCode)" & vbCrLf
            ' Date limits also go into the ON clause, so a voucher outside the range does not
            ' count as a match. Dates are rebuilt as text from year, month and day and compared
            ' with the date parameters. For example, year 105, month 3 and no day give
            ' '2016/03/01'.
            If SDate <> Nothing OrElse EDate <> Nothing Then
                If SDate <> Nothing AndAlso SDateChkMarkFlag = False Then
                    SQL = SQL & "AND B.bgtDate>=@SDate " & vbCrLf
                    SQL = SQL & "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
                End If
                If EDate <> Nothing Then
                    SQL = SQL & "AND B.bgtDate<=@EDate " & vbCrLf
                    SQL = SQL & "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
                End If
                ' Payment dates are rebuilt the same way from P's year, month and day.
                If SDate <> Nothing AndAlso SDateChkMarkFlag = False Then SQL = SQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
                If EDate <> Nothing Then SQL = SQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

                ' ActPay1 is joined only when a date range exists, with its own pay-date tests.
                ' DISTINCT above absorbs the extra rows it can produce.
                SQL = SQL & " LEFT OUTER JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf

                If SDate <> Nothing AndAlso SDateChkMarkFlag = False Then SQL = SQL & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear) +1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
                If EDate <> Nothing Then SQL = SQL & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear) +1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
            ' Budget-only rows need a plan or outlay code and exclude kinds '1' and '2', matching
            ' the budget subqueries.
            SQL = SQL & "WHERE M.acmNo IS NULL AND (ISNULL(B.bgtPlanCode,'')<>'' OR ISNULL(B.bgtOutlayCode,'')<>'') AND ISNULL(B.bgtKind,'0') NOT IN ('1','2')" & vbCrLf
            If SDate <> Nothing AndAlso SDateChkMarkFlag = False Then SQL = SQL & "AND B.bgtDate>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQL = SQL & "AND B.bgtDate<=@EDate " & vbCrLf
            If acmYear > 0 Then SQL = SQL & "AND B.bgtYear=@acmYear " & vbCrLf
            If acmTeaCode <> Nothing Then SQL = SQL & "AND ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode " & vbCrLf
            If acvBgtSourceCode <> Nothing Then SQL = SQL & "AND B.bgtBgtSourceCode IN (" & acvBgtSourceCode & ") " & vbCrLf
            If acvAccKind <> Nothing Then SQL = SQL & "AND B.bgtAccKind IN (" & acvAccKind & ") " & vbCrLf
            If acmBgtUnitNo <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
            If acmWorkUnitNo <> Nothing Then SQL = SQL & "AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @acmWorkUnitNo " & vbCrLf
            If acvBizCode <> Nothing Then SQL = SQL & "AND B.bgtBizCode LIKE @acvBizCode " & vbCrLf
            If plnPlanCode <> Nothing Then SQL = SQL & "AND B.bgtPlanCode LIKE @plnPlanCode " & vbCrLf
            If oulOutlayCode <> Nothing Then SQL = SQL & "AND B.bgtOutlayCode LIKE @oulOutlayCode " & vbCrLf

            ' parBgtKind "1" keeps budget outlay years before @acvOutlayYear, and "0" keeps the
            ' same year. Otherwise FirstYear applies the usual year test.
            If parBgtKind = "1" Then
                SQL = SQL & " AND B.bgtOutlayYear < ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
            ElseIf parBgtKind = "0" Then
                SQL = SQL & " AND B.bgtOutlayYear = ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
            ElseIf FirstYear Then
                SQL = SQL & " AND B.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
            End If
            ' Each grouped dimension must be non-empty in a budget-only row, mirroring the column
            ' list built above, so budget rows do not form groups with empty keys.
            For i = 0 To GroupOrder.Length - 1
                Select Case GroupOrder.Chars(i)
                    Case "版"
                        SQL = SQL & " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                    Case "用"
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then SQL = SQL & " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                        SQL = SQL & " AND NULLIF(B.bgtOutlayCode,'') IS NOT NULL "
                    Case "計"
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then SQL = SQL & " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                        SQL = SQL & " AND NULLIF(B.bgtPlanCode,'') IS NOT NULL "
                    Case "工"
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then SQL = SQL & " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                        SQL = SQL & " AND NULLIF(B.bgtPlanCode,'') IS NOT NULL "
                    Case "承"
                        If GroupOrder.IndexOf("版") < 0 AndAlso GroupOrder.IndexOfAny("承計用工".ToCharArray) >= i Then SQL = SQL & " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                        SQL = SQL & " AND NULLIF(B.bgtBizCode,'') IS NOT NULL "
                    Case "申"
                        SQL = SQL & " AND NULLIF(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') IS NOT NULL "
                    Case "預"
                        SQL = SQL & " AND NULLIF(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') IS NOT NULL "
                    Case "門"
                        SQL = SQL & " AND NULLIF(B.bgtAccKind,'') IS NOT NULL "
                    Case "來"
                        SQL = SQL & " AND NULLIF(B.bgtBgtSourceCode,'') IS NOT NULL "
                    Case "帳"
                        SQL = SQL & " AND NULLIF(B.bgtTeaCode,'') IS NOT NULL "
                    Case "年"
                        SQL = SQL & " AND NULLIF(B.bgtYear,0) IS NOT NULL "
                End Select
            Next
        End If
        SQL = SQL & ") EV" & vbCrLf
        ' Code tables are joined only when "計" or "用" is grouped (adGroupOrder 0, 1, 10 or 11),
        ' and the join order follows which comes first. With 9 or -1 none is joined, and the
        ' amount branch used in that case never names CP or CU.
        Select Case adGroupOrder
            Case 1, 11
                If GroupOrder.IndexOf("工") >= 0 Then
                    ' CPA takes every plan code that prefixes the entry's code, down to
                    ' SubPlanLevel, within the entry's outlay year.
                    SQL = SQL & "LEFT OUTER JOIN codPlanCode CPA" & vbCrLf
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') LIKE CPA.plnPlanCode+'%'" & vbCrLf
                    SQL = SQL & " AND CPA.codCodeVer=EV.acvOutlayYear" & vbCrLf
                    SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=" & SubPlanLevel & " " & vbCrLf
                End If
                SQL = SQL & "LEFT OUTER JOIN codPlanCode CP" & vbCrLf
                ' With rollup on the plan dimension, or a level list, the entry joins every
                ' ancestor code by prefix so each level can be subtotalled. Otherwise it joins
                ' only its own code. NULLIF makes an empty entry code match nothing.
                If (ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("計") >= 0) OrElse plnLevel <> "" Then
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') LIKE CP.plnPlanCode+'%'" & vbCrLf
                Else
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') = ISNULL(CP.plnPlanCode,'') " & vbCrLf
                End If
                SQL = SQL & " AND CP.codCodeVer=EV.acvOutlayYear" & vbCrLf
                ' With "工", CP is joined only alongside the CPA row at exactly SubPlanLevel and
                ' covers the deeper levels. With SubPlanLevel 3, CPA holds levels 1 to 3 and CP
                ' holds levels 4 and deeper, or 3 and deeper with "流".
                If GroupOrder.IndexOf("工") >= 0 Then
                    SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)=" & SubPlanLevel & " " & vbCrLf
                    If GroupOrder.IndexOf("流") >= 0 Then
                        SQL = SQL & " AND CP.plnLevel>=" & SubPlanLevel & " " & vbCrLf
                        SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=CP.plnLevel " & vbCrLf
                    Else
                        SQL = SQL & " AND CP.plnLevel>" & SubPlanLevel & " " & vbCrLf
                        SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<CP.plnLevel " & vbCrLf
                    End If
                End If
                SQL = SQL & "LEFT OUTER JOIN codOutlayCode CU" & vbCrLf
                If (ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("用") >= 0) OrElse oulLevel <> "" Then
                    SQL = SQL & " ON  NULLIF(EV.acvOutlayCode,'') LIKE CU.oulOutlayCode+'%'" & vbCrLf
                Else
                    SQL = SQL & " ON  NULLIF(EV.acvOutlayCode,'') = ISNULL(CU.oulOutlayCode,'') " & vbCrLf
                End If
                SQL = SQL & " AND CU.codCodeVer=EV.acvOutlayYear" & vbCrLf
            ' Same joins as above, with CU first. The CPA level test moves into CU's ON clause
            ' because CP follows it.
            Case 0, 10
                If GroupOrder.IndexOf("工") >= 0 Then
                    SQL = SQL & "LEFT OUTER JOIN codPlanCode CPA" & vbCrLf
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') LIKE CPA.plnPlanCode+'%'" & vbCrLf
                    SQL = SQL & " AND CPA.codCodeVer=EV.acvOutlayYear" & vbCrLf
                    SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=" & SubPlanLevel & " " & vbCrLf
                End If
                SQL = SQL & "LEFT OUTER JOIN codOutlayCode CU" & vbCrLf
                If (ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("用") >= 0) OrElse oulLevel <> "" Then
                    SQL = SQL & " ON  NULLIF(EV.acvOutlayCode,'') LIKE CU.oulOutlayCode+'%'" & vbCrLf
                Else
                    SQL = SQL & " ON  NULLIF(EV.acvOutlayCode,'') = ISNULL(CU.oulOutlayCode,'') " & vbCrLf
                End If
                SQL = SQL & " AND CU.codCodeVer=EV.acvOutlayYear" & vbCrLf
                If GroupOrder.IndexOf("工") >= 0 Then SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)=" & SubPlanLevel & " " & vbCrLf
                SQL = SQL & "LEFT OUTER JOIN codPlanCode CP" & vbCrLf
                If (ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("計") >= 0) OrElse plnLevel <> "" Then
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') LIKE CP.plnPlanCode+'%'" & vbCrLf
                Else
                    SQL = SQL & " ON  NULLIF(EV.acvPlanCode,'') = ISNULL(CP.plnPlanCode,'') " & vbCrLf
                End If
                SQL = SQL & " AND CP.codCodeVer=EV.acvOutlayYear" & vbCrLf
                If GroupOrder.IndexOf("工") >= 0 Then
                    If GroupOrder.IndexOf("流") >= 0 Then
                        SQL = SQL & " AND CP.plnLevel>=" & SubPlanLevel & " " & vbCrLf
                        SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=CP.plnLevel " & vbCrLf
                    Else
                        SQL = SQL & " AND CP.plnLevel>" & SubPlanLevel & " " & vbCrLf
                        SQL = SQL & " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<CP.plnLevel " & vbCrLf
                    End If
                End If
        End Select

        ' WITH ROLLUP adds a subtotal row for each prefix of the grouping list, plus a grand
        ' total. Without "總", HAVING drops rows where the first column is rolled up, which removes
        ' the grand total. For "acmTeaCode,acvOutlayYear" the test is GROUPING(acmTeaCode)=0.
        If txtTableFieldName <> Nothing Then
            SQL = SQL & vbCrLf & " GROUP BY " & txtTableFieldName & vbCrLf
            If ShowLevelFlag > 0 Then
                SQL = SQL & " WITH ROLLUP " & vbCrLf
                If GroupOrder.IndexOf("總") < 0 Then
                    If GroupByFieldStr <> "" Then GroupByFieldStr = GroupByFieldStr & " AND "
                    If txtTableFieldName.IndexOf(",") > 0 Then
                        GroupByFieldStr = GroupByFieldStr & " GROUPING(" & txtTableFieldName.Substring(0, txtTableFieldName.IndexOf(",")) & ") = 0 " & vbCrLf
                    Else
                        GroupByFieldStr = GroupByFieldStr & " GROUPING(" & txtTableFieldName & ") = 0 " & vbCrLf
                    End If
                End If
            End If

            MaxCPShowLevel = 0
            MinCPShowLevel = 0
            BudgetShowLevel = 0
            ' Listed outlay levels limit the rows shown. A row passes when one listed level lies
            ' between the lowest and highest levels of its CU codes. Case 1 also passes rows where
            ' CU is rolled up or null. Case 0 passes rows with a detailed plan code, and with "工"
            ' also rows whose outlay code is rolled up or null.
            If oulLevel <> Nothing AndAlso adGroupOrder >= 0 AndAlso adGroupOrder <> 9 Then
                If GroupByFieldStr <> "" Then GroupByFieldStr = GroupByFieldStr & " AND " & vbCrLf
                Select Case adGroupOrder
                    Case 1
                        GroupByFieldStr = GroupByFieldStr & "     ( GROUPING(CU.oulOutlayCode)=1 OR MAX(CU.oulOutlayCode) IS NULL " & vbCrLf
                        GroupByFieldStr = GroupByFieldStr & "       OR ("
                    Case 0
                        GroupByFieldStr = GroupByFieldStr & "     ( (GROUPING(CP.plnPlanCode)=0 AND MAX(CP.plnPlanCode) IS NOT NULL) " & vbCrLf
                        If GroupOrder.IndexOf("工") >= 0 Then GroupByFieldStr = GroupByFieldStr & "       OR (GROUPING(CU.oulOutlayCode)=1 OR MAX(CU.oulOutlayCode) IS NULL) " & vbCrLf
                        GroupByFieldStr = GroupByFieldStr & "       OR ("
                    Case Else
                        GroupByFieldStr = GroupByFieldStr & "     (("
                End Select
                ' For oulLevel "2,4" the test is (2 BETWEEN ...) OR (4 BETWEEN ...), and
                ' BudgetShowLevel becomes 4.
                oulLevelArr = oulLevel.Split(",")
                For i = 0 To oulLevelArr.Length - 1
                    If i > 0 Then GroupByFieldStr = GroupByFieldStr & "          OR "
                    MinCUShowLevel = StrFun.atoi(oulLevelArr(i))
                    If BudgetShowLevel < MinCUShowLevel Then BudgetShowLevel = MinCUShowLevel
                    GroupByFieldStr = GroupByFieldStr & " (" & MinCUShowLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) " & vbCrLf
                Next
                GroupByFieldStr = GroupByFieldStr & "     ) ) " & vbCrLf & vbCrLf
            End If
            ' Listed plan levels are applied the same way. With "工" they go first to CPA, keeping
            ' MinCPShowLevel as the largest listed level not deeper than SubPlanLevel. Then they
            ' go to CP, keeping MaxCPShowLevel as the largest deeper one. With SubPlanLevel 3 and
            ' plnLevel "2,4", these are 2 and 4.
            If plnLevel <> Nothing AndAlso adGroupOrder >= 0 AndAlso adGroupOrder <> 9 Then
                plnLevelArr = plnLevel.Split(",")
                If GroupOrder.IndexOf("工") >= 0 Then
                    If GroupByFieldStr <> "" Then GroupByFieldStr = GroupByFieldStr & " AND " & vbCrLf
                    GroupByFieldStr = GroupByFieldStr & "     (( "
                    For i = 0 To plnLevelArr.Length - 1
                        If i > 0 Then GroupByFieldStr = GroupByFieldStr & "        OR "
                        MinCUShowLevel = StrFun.atoi(plnLevelArr(i))
                        If MinCPShowLevel < MinCUShowLevel AndAlso MinCUShowLevel <= SubPlanLevel Then MinCPShowLevel = MinCUShowLevel
                        GroupByFieldStr = GroupByFieldStr & " (" & MinCUShowLevel & " BETWEEN MIN(CPA.plnLevel) AND MAX(ISNULL(CPA.plnLevelEnd,CPA.plnLevel))) " & vbCrLf
                    Next
                    GroupByFieldStr = GroupByFieldStr & "     )) " & vbCrLf
                End If
                If GroupByFieldStr <> "" Then GroupByFieldStr = GroupByFieldStr & " AND " & vbCrLf
                GroupByFieldStr = GroupByFieldStr & "     (( "
                For i = 0 To plnLevelArr.Length - 1
                    If i > 0 Then GroupByFieldStr = GroupByFieldStr & "        OR "
                    MinCUShowLevel = StrFun.atoi(plnLevelArr(i))
                    If MaxCPShowLevel < MinCUShowLevel AndAlso MinCUShowLevel > SubPlanLevel Then MaxCPShowLevel = MinCUShowLevel
                    GroupByFieldStr = GroupByFieldStr & " (" & MinCUShowLevel & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) " & vbCrLf
                Next
                ' Case 1 also passes a row when its outlay code is detailed at BudgetShowLevel.
                ' Case 0 adds the outlay level test when one was listed, and passes rows whose
                ' plan code is rolled up or null.
                Select Case adGroupOrder
                    Case 1
                        GroupByFieldStr = GroupByFieldStr & "      )"
                        GroupByFieldStr = GroupByFieldStr & " OR (GROUPING(CU.oulOutlayCode)=0 AND MAX(CU.oulOutlayCode) IS NOT NULL AND (" & BudgetShowLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) )" & vbCrLf
                        GroupByFieldStr = GroupByFieldStr & "     )" & vbCrLf & vbCrLf
                    Case 0
                        If BudgetShowLevel > 0 Then
                            GroupByFieldStr = GroupByFieldStr & "      ) AND (" & BudgetShowLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel )) " & vbCrLf & vbCrLf
                        End If
                        GroupByFieldStr = GroupByFieldStr & "      ) OR (GROUPING(CP.plnPlanCode)=1 OR MAX(CP.plnPlanCode) IS NULL) "
                        GroupByFieldStr = GroupByFieldStr & "     )" & vbCrLf & vbCrLf
                    Case Else
                        GroupByFieldStr = GroupByFieldStr & "      )" & vbCrLf
                        GroupByFieldStr = GroupByFieldStr & "     )" & vbCrLf & vbCrLf
                End Select
            End If
            ' These tests keep columns placed after "工", "計" or "用" from being broken down under
            ' every level of that code. Such a row must sit at the chosen level, or all of those
            ' later columns must be rolled up.
            If ShowLevelFlag > 0 Then
                If GroupOrder.IndexOf("流") < 0 Then
                    ' For columns after "工", the row must reach the chosen MinCPShowLevel, or else
                    ' have a CPA code ending at SubPlanLevel. The test is skipped with "流".
                    If txtCPLimit <> "" Then
                        If MinCPShowLevel > 0 Then
                            GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( (" & MinCPShowLevel & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) "
                        Else
                            GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( MAX(ISNULL(CPA.plnLevelEnd,CPA.plnLevel))=" & SubPlanLevel
                        End If
                        GroupByFieldStr = GroupByFieldStr & " OR (" & txtCPLimit & "))" & vbCrLf
                    End If
                End If

                ' For columns after "計", the row must reach MaxCPShowLevel if one was listed, or
                ' else have a joined plan code equal to the entry's own code. Later columns are
                ' then detailed only under leaf plan rows.
                If txtCULimit <> "" Then
                    If MaxCPShowLevel > 0 Then
                        GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( (" & MaxCPShowLevel & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) "
                    Else
                        GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( MAX(EV.acvPlanCode)=MAX(CP.plnPlanCode) "
                    End If
                    GroupByFieldStr = GroupByFieldStr & " OR (" & txtCULimit & "))" & vbCrLf
                End If
                ' For columns after "用", the row must reach BudgetShowLevel, or else have the
                ' entry's own outlay code.
                If BudgetLimit <> "" Then
                    If BudgetShowLevel > 0 Then
                        GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( (" & BudgetShowLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) "
                    Else
                        GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND ( MAX(EV.acvOutlayCode)=MAX(CU.oulOutlayCode) "
                    End If
                    GroupByFieldStr = GroupByFieldStr & " OR (" & BudgetLimit & "))" & vbCrLf
                End If
                ' When no outlay dimension is grouped, rows whose plan code found no code-table
                ' row are dropped unless rolled up. With only "用", the same holds for outlay
                ' codes.
                If GroupOrder.IndexOfAny("工計".ToCharArray) >= 0 Then
                    If GroupOrder.IndexOf("用") < 0 Then
                        If GroupOrder.IndexOf("工") >= 0 Then GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND (GROUPING(CPA.plnPlanCode)=1 OR CPA.plnPlanCode IS NOT NULL) " & vbCrLf
                        If GroupOrder.IndexOf("計") >= 0 Then GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND (GROUPING(CP.plnPlanCode)=1 OR CP.plnPlanCode IS NOT NULL) " & vbCrLf
                    End If
                ElseIf GroupOrder.IndexOf("用") >= 0 Then
                    GroupByFieldStr = GroupByFieldStr & vbCrLf & " AND (GROUPING(ouloutlayCode)=1 OR oulOutlayCode IS NOT NULL) " & vbCrLf
                End If
                ' With "承" and "辦", U is the column right after acvBizCode, and rows with the
                ' business code detailed but U rolled up are dropped. For
                ' "acvOutlayYear,acvBizCode,acmWorkUnitNo", U is acmWorkUnitNo. When acvBizCode is
                ' last, U is "" and no test is added.
                If GroupOrder.IndexOf("承") >= 0 AndAlso GroupOrder.IndexOf("辦") >= 0 Then
                    WBudget = txtTableFieldName.Substring(txtTableFieldName.IndexOf(",acvBizCode") + 11) & ","
                    U = WBudget.Split(",")(1)
                    If U <> "" Then
                        GroupByFieldStr = GroupByFieldStr & vbCrLf & " And (Not(Grouping(acvBizCode)=0 And Grouping(" & U & ")=1))      " & vbCrLf
                    End If
                End If

                ' With "流", rows with account kind and outlay year detailed but plan and outlay
                ' codes both rolled up are dropped. With "工", the test also requires CPA to be
                ' detailed.
                If GroupOrder.IndexOf("流") >= 0 Then
                    GroupByFieldStr = GroupByFieldStr & " And Not ( " & vbCrLf & "     Grouping(acvAcckind)=0 And  Grouping( acvOutlayYear)=0 " & vbCrLf
                    If GroupOrder.IndexOf("工") >= 0 Then GroupByFieldStr = GroupByFieldStr & " And Grouping(CPA.plnPlanCode)=0 " & vbCrLf
                    GroupByFieldStr = GroupByFieldStr & " And Grouping(CP.plnPlanCode)=1 And Grouping(oulOutlayCode)=1) " & vbCrLf
                End If
            End If

            ' Every condition collected above goes into one HAVING. The txtSameWhereField test
            ' keeps rows whose outlay year is rolled up or which have at least one non-empty code.
            If GroupByFieldStr <> "" Then
                SQL = SQL & "HAVING " & GroupByFieldStr
                If txtSameWhereField <> "" AndAlso ShowLevelFlag > 0 Then SQL = SQL & " AND (GROUPING(acvOutlayYear)=1 " & txtSameWhereField & "     )" & vbCrLf
            Else
                If txtSameWhereField <> "" AndAlso ShowLevelFlag > 0 Then
                    SQL = SQL & "HAVING (GROUPING(acvOutlayYear)=1 " & txtSameWhereField & "     )" & vbCrLf
                End If
            End If

            ' A replacing SelectField opened no wrapper, so only an ORDER BY taken from
            ' GroupFilter can follow.
            If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
                If GroupFilter <> Nothing Then
                    If LTrim(GroupFilter) <> "" Then
                        If InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 1 Then
                            SQL = SQL & " " & GroupFilter
                        End If
                    End If
                End If
            Else
                ' A GroupFilter starting with ORDER BY is appended as is. Any other text closes
                ' the wrapper opened above and filters its rows, so it must use the output column
                ' names.
                If GroupFilter <> Nothing Then
                    If LTrim(GroupFilter) <> "" Then
                        If InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 1 Then
                            SQL = SQL & " " & GroupFilter
                        Else
                            SQL = SQL & ") EV WHERE " & GroupFilter
                        End If
                    Else
                        ' Reached only for a whitespace-only GroupFilter, because VB treats "" as
                        ' equal to Nothing. The inner ORDER BY is allowed by the TOP added
                        ' earlier. The outer ORDER BY maps empty codes to 'zzzzzz' so they sort
                        ' last.
                        If TopCnt > 0 OrElse GroupOrder.IndexOf("工") >= 0 Then
                            If txtTableFieldName.Length <> 0 Then SQL = SQL & " ORDER BY " & txtTableFieldName2
                            SQL = SQL & ") EV " & vbCrLf
                            SQL = SQL & " ORDER BY " & txtTableFieldName.Replace("CPA.plnPlanCode", "(CASE WHEN CPA_plnPlanCode='' THEN 'zzzzzz' ELSE CPA_plnPlanCode END)").Replace("CP.plnPlanCode", "(CASE WHEN plnPlanCode='' THEN 'zzzzzz' ELSE plnPlanCode END)").Replace("oulOutlayCode", "(CASE WHEN oulOutlayCode='' THEN 'zzzzzz' ELSE oulOutlayCode END)")
                        End If
                    End If
                Else
                    ' The inner ORDER BY uses txtTableFieldName2, so subtotal rows come before
                    ' their details. When wrapped, the outer ORDER BY reuses the grouping list
                    ' with the renamed plan columns.
                    If txtTableFieldName.Length <> 0 Then SQL = SQL & " ORDER BY " & txtTableFieldName2
                    If TopCnt > 0 OrElse GroupOrder.IndexOf("工") >= 0 Then
                        SQL = SQL & ") EV " & vbCrLf
                        SQL = SQL & " ORDER BY " & txtTableFieldName.Replace("CPA.plnPlanCode", "(CASE WHEN CPA_plnPlanCode='' THEN 'zzzzzz' ELSE CPA_plnPlanCode END)").Replace("CP.plnPlanCode", "(CASE WHEN plnPlanCode='' THEN 'zzzzzz' ELSE plnPlanCode END)").Replace("oulOutlayCode", "(CASE WHEN oulOutlayCode='' THEN 'zzzzzz' ELSE oulOutlayCode END)")
                    End If
                End If
            End If
        End If

        ' CommandTimeOut from the app settings is passed on to GetDbTable, and a missing or zero
        ' value becomes -1.
        If RaiseConnFlag Then
            CommandTimeout = IIf(Val(ConfigurationSettings.AppSettings("CommandTimeOut") & "") = 0, -1, Val(ConfigurationSettings.AppSettings("CommandTimeOut") & ""))
            Return GetDbTable(SQL, Params, Conn, Nothing, CommandTimeout)
        Else
            ' The caller supplied Params, so it is left to run the text in SQL with those
            ' parameters.
            Return Nothing
        End If
    End Function

#End Region

End Class
