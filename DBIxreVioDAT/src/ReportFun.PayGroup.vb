Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Web

Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.ArrFun
Imports ToolsFun.SqlDbHelper
Imports ToolsFun.DbClass
Imports ToolsFun.JsonConvert
Imports ToolsFun.CommandFun
Imports ToolsFun.WebDateFun


Partial Public Class ReportFun

        ''' <summary>
        ''' Builds one SQL Server query that totals payment detail rows and unpaid budget lines per
        ''' group, and runs it only when it created the parameter collection itself. GroupOrder is a
        ''' string of single-character commands read left to right. Its characters set the GROUP BY
        ''' list, the sort list, the label column, the code-table joins and the HAVING clause, so
        ''' these parts must stay in step. Caller filters become @-parameters or raw WHERE text that
        ''' is repeated in each subquery. The derived table EV joins payment rows, by UNION ALL, to
        ''' budget lines that have no payment. When Params is passed in, the finished text comes
        ''' back only through the ByRef SQL argument and the function returns Nothing.
        ''' </summary>
        Public Shared Function GetPayGroupDT( _
                            Optional ByVal GroupOrder As String = Nothing, _
                            Optional ByVal EDateStr As String = Nothing, _
                            Optional ByVal SDateStr As String = Nothing, _
                            Optional ByVal acmYear As Integer = 0, _
                            Optional ByVal acmTeaCode As String = Nothing, _
                            Optional ByVal acvOutlayYear As Integer = 0, _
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
                            Optional ByVal OtherFieldKind As Integer = 0, _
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
                            Optional ByRef Conn As SqlClient.SqlConnection = Nothing, _
                            Optional ByVal Budget_TmpTableName As String = Nothing, Optional ByVal Budget_GetMonthFlag As Boolean = False, _
                            Optional ByVal PassMode As String = Nothing, Optional ByVal parBgtFilter As String = Nothing, Optional ByVal acpIsAudit As String = "1") As DataTable
            ' NewParams records whether this call owns the parameter collection. Only an owning
            ' call may create a budget temporary table, and only an owning call runs the query at
            ' the end. A caller that passes its own collection gets the parameters appended to it
            ' and reads the statement from SQL.
            Dim NewParams As Boolean
            If Params Is Nothing Then
                NewParams = True
                Params = New DbClass.ParameterCollection
            Else
                NewParams = False
            End If

            Dim Param As IDataParameter
            Dim SDate As String
            ' StrToDate gets 1 here and 31 for the end date below. In Visual Basic, a String
            ' compared with Nothing is equal when it is either Nothing or empty. So an empty
            ' SDateStr and a missing one behave the same in every '<> Nothing' test in this
            ' method.
            If SDateStr IsNot Nothing Then SDate = StrToDate(SDateStr, 1)

            If SDate <> Nothing Then
                Param = New SqlParameter("@SDate", SqlDbType.DateTime, 0)
                Param.Value = SDate
                Params.Add(Param)
            Else
                ' Without a start date, no @SDate parameter is declared. The mark-date measures
                ' chosen by SDateChkMarkFlag name @SDate, so clearing the flag here keeps the
                ' generated text from referring to an undeclared parameter.
                If SDateChkMarkFlag Then
                    SDateChkMarkFlag = False
                End If
            End If

            Dim EDate As String
            If EDateStr IsNot Nothing Then EDate = StrToDate(EDateStr, 31)
            ' @EDate is bound only when an end date resolves. Every later '<=@EDate' fragment is
            ' guarded by the same EDate test, so the declaration and its uses must change
            ' together.
            If EDate <> Nothing Then
                Param = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
                Param.Value = CDate(EDate)
                Params.Add(Param)
            End If

            ' acmYear has three meanings. -1 asks GetWorkCYear to derive the year from the end
            ' date. A positive year declares @acmYear and adds year filters on budget, payment and
            ' detail rows. 0 leaves the year open.
            If acmYear = -1 Then
                acmYear = GetWorkCYear(EDate, 0)
            End If
            If acmYear > 0 Then
                Param = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
                Param.Value = acmYear
                Params.Add(Param)
            End If

            ' Code filters are bound as LIKE prefixes, so 'A1' becomes 'A1%' and matches any code
            ' that starts with A1. Memo and payee name below put % on both sides, which gives a
            ' contains match instead.
            If acmTeaCode <> Nothing Then
                Param = New SqlParameter("@acmTeaCode", SqlDbType.VarChar, 0)
                Param.Value = acmTeaCode & "%"
                Params.Add(Param)
            End If


            ' A source code may carry an outlay year in the form 'year:codes'. When atoi on the
            ' whole text gives a positive number, that number overwrites acvOutlayYear, and only
            ' the segment after the first colon is kept. Business, plan and outlay codes accept
            ' the same form, so the last positive year parsed wins. The source code gets no
            ' parameter: it is pasted verbatim into IN (...) lists, so it must already be a
            ' comma-separated SQL value list.
            Dim I As Integer
            If acvBgtSourceCode <> Nothing Then
                If acvBgtSourceCode.IndexOf(":") >= 0 Then
                    I = atoi(acvBgtSourceCode)
                    If I > 0 Then acvOutlayYear = I
                    acvBgtSourceCode = acvBgtSourceCode.Split(":")(1)
                End If
            End If

            ' Budget unit and work unit are matched later against pairs of columns that fall back
            ' to each other (budget unit uses work unit when empty, and the reverse). Both use
            ' this prefix pattern.
            If acmBgtUnitNo <> Nothing Then
                Param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
                Param.Value = acmBgtUnitNo & "%"
                Params.Add(Param)
            End If

            If acmWorkUnitNo <> Nothing Then
                Param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
                Param.Value = acmWorkUnitNo & "%"
                Params.Add(Param)
            End If

            ' bUseProjFields turns on the '@acvOutlayYear' test on payment, budget and nested
            ' budget rows. A business code or plan code always sets it. An outlay code sets it
            ' only in 'year:code' form, or when acmYear already equals acvOutlayYear.
            Dim bUseProjFields As Boolean = False
            If acvBizCode <> Nothing Then
                bUseProjFields = True
                If acvBizCode.IndexOf(":") >= 0 Then
                    I = atoi(acvBizCode)
                    If I > 0 Then acvOutlayYear = I
                    acvBizCode = acvBizCode.Split(":")(1)
                End If
                ' The business code is bound after its colon part is removed, so '110:X1' is
                ' stored as 'X1%'. If atoi returns 110, the outlay year becomes 110.
                Param = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
                Param.Value = acvBizCode & "%"
                Params.Add(Param)
            End If

            If plnPlanCode <> Nothing Then
                bUseProjFields = True
                If plnPlanCode.IndexOf(":") >= 0 Then
                    I = atoi(plnPlanCode)
                    If I > 0 Then acvOutlayYear = I
                    plnPlanCode = plnPlanCode.Split(":")(1)
                End If

                Param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
                Param.Value = plnPlanCode & "%"
                Params.Add(Param)
            End If

            If oulOutlayCode <> Nothing Then
                If oulOutlayCode.IndexOf(":") >= 0 Then
                    I = atoi(oulOutlayCode)
                    If I > 0 Then acvOutlayYear = I
                    oulOutlayCode = oulOutlayCode.Split(":")(1)
                    bUseProjFields = True
                End If
                ' This test uses acvOutlayYear as left by any earlier 'year:code' parsing, so the
                ' block order matters. With acmYear 110 and acvOutlayYear 110 passed in, a plain
                ' outlay code still turns on the outlay-year filter. With acvOutlayYear 0 it does
                ' not.
                If acmYear = acvOutlayYear Then
                    bUseProjFields = True
                End If
                Param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
                Param.Value = oulOutlayCode & "%"
                Params.Add(Param)
            End If

            ' The outlay year is forced from acmYear, or from the end date when there is no year,
            ' in two cases. One is when parBgtKind selects a budget kind. The other is when the
            ' caller passed -1 together with a plan, outlay or business code. Because this runs
            ' after the colon parsing, any parBgtKind other than '-1' overrides a year given as
            ' 'year:code'.
            If parBgtKind <> "-1" Or (acvOutlayYear = -1 AndAlso (Not (plnPlanCode Is Nothing AndAlso oulOutlayCode Is Nothing) OrElse acvBizCode IsNot Nothing)) Then
                If acmYear > 0 Then
                    acvOutlayYear = acmYear
                Else
                    acvOutlayYear = GetWorkCYear(EDate, 0)
                End If
            End If

            ' The parameter is declared whenever bUseProjFields is on, even when the year is 0.
            ' The SQL always wraps it as ISNULL(NULLIF(@acvOutlayYear,0),column), so 0 turns into
            ' 'any outlay year'. The parBgtKind branches of the budget-only query also read it.
            If acvOutlayYear > 0 OrElse bUseProjFields Then
                Param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt, 0)
                Param.Value = acvOutlayYear
                Params.Add(Param)
            End If

            ' The worker number filters ActMain only. When it is set, it also removes the
            ' budget-only branch of EV.
            If acmWorkUserNo <> Nothing Then
                Param = New SqlParameter("@acmWorkUserNo", SqlDbType.NVarChar, 0)
                Param.Value = acmWorkUserNo & "%"
                Params.Add(Param)
            End If

            ' The memo text is matched against the detail memo, the detail's main memo and
            ' ActMain's memo, and any one of them containing it is enough.
            If acmMemo <> Nothing Then
                Param = New SqlParameter("@acmMemo", SqlDbType.NVarChar, 0)
                Param.Value = "%" & acmMemo & "%"
                Params.Add(Param)
            End If

            If acmPayName <> Nothing Then
                Param = New SqlParameter("@acmPayName", SqlDbType.NVarChar, 0)
                Param.Value = "%" & acmPayName & "%"
                Params.Add(Param)
            End If

            If acmWordNum <> Nothing Then
                Param = New SqlParameter("@acmWordNum", SqlDbType.VarChar, 0)
                Param.Value = acmWordNum & "%"
                Params.Add(Param)
            End If

            ' Unlike the other codes, the product case number gets no added %, even though it is
            ' compared with LIKE. Any wildcard therefore has to come from the caller.
            If acmProdCaseNum <> Nothing Then
                Param = New SqlParameter("@acmProdCaseNum", SqlDbType.VarChar, 0)
                Param.Value = acmProdCaseNum
                Params.Add(Param)
            End If

            ' @acpIsAudit is always declared, but it is read only when PayDetail_TmpTableName is
            ' given. The default '1' lets every row pass. Any other value keeps rows whose
            ' acpIsAudit, with null treated as '0', equals it.
            Param = New SqlParameter("@acpIsAudit", SqlDbType.VarChar, 0)
            Param.Value = acpIsAudit
            Params.Add(Param)

            ' The position of each character in GroupOrder sets its column's place in GROUP BY and
            ' ORDER BY. A Nothing or empty value becomes '' and yields no grouping. Otherwise, 項
            ' is appended when neither 群 nor 項 is present. A 項 with none of 帳來門預申承計用 then gets all
            ' eight appended, so '版' becomes '版項' and then '版項帳來門預申承計用'.
            If GroupOrder = "" Then
                If GroupOrder Is Nothing Then
                    GroupOrder = ""
                End If
            Else
                If GroupOrder.IndexOfAny("群項") < 0 Then
                    GroupOrder &= "項"
                End If
                If GroupOrder.IndexOf("項") >= 0 AndAlso GroupOrder.IndexOfAny("帳來門預申承計用") < 0 Then
                    GroupOrder &= "帳來門預申承計用"
                End If
            End If

            ' ShowLevelFlag0 starts as the position of 用 and is only compared with the position of
            ' 計 below, after 工 may have been rewritten.
            Dim ShowLevelFlag0 As Integer = GroupOrder.IndexOf("用")
            ' 工 survives only when it comes before the first of 計 and 用. Without 計, 工 is renamed
            ' to 計, so '工用' becomes '計用'. When 計 or 用 appears earlier, 工 is deleted, so '計工'
            ' becomes '計'. '工計' and '工用計' keep it.
            If GroupOrder.IndexOf("工") >= 0 Then
                If GroupOrder.IndexOf("計") < 0 Then
                    GroupOrder = GroupOrder.Replace("工", "計")
                ElseIf GroupOrder.IndexOfAny("計用") < GroupOrder.IndexOf("工") Then
                    GroupOrder = GroupOrder.Replace("工", "")
                End If
            End If

            ' ShowLevelFlag0 becomes 1 when 用 is present and 計 is absent or earlier ('計用', '用').
            ' It becomes 0 when 計 is present and 用 is absent or comes first ('用計', '計'). It
            ' becomes -1 when neither appears. The value selects the measure formulas and the
            ' order of the code-table joins.
            If ShowLevelFlag0 >= 0 Then
                If GroupOrder.IndexOf("計") < ShowLevelFlag0 Then
                    ShowLevelFlag0 = 1
                Else
                    ShowLevelFlag0 = 0
                End If
            ElseIf GroupOrder.IndexOf("計") >= 0 Then
                ShowLevelFlag0 = 0
            Else
                ShowLevelFlag0 = -1
            End If

            ' Without rollup the value rises by 10, giving 11, 10 or 9. This routes the measures
            ' to their plain form, and 9 is excluded from the level HAVING tests.
            If ShowLevelFlag = 0 Then
                ShowLevelFlag0 += 10
            End If

            ' SubPlanLevel is the plan code level at which the 工 column ends and the 計 column
            ' continues. It is 0 when 工 is absent; otherwise it is kept within 1..4, and any other
            ' value, such as 0 or 5, becomes 3.
            If GroupOrder.IndexOf("工") < 0 Then
                SubPlanLevel = 0
            Else
                If SubPlanLevel <= 0 OrElse SubPlanLevel >= 5 Then
                    SubPlanLevel = 3
                End If
            End If


            ' Level lists apply only to a dimension that is grouped. plnLevel needs 工 or 計 and
            ' oulLevel needs 用; otherwise they are cleared, so no level HAVING text is built for
            ' them.
            If plnLevel <> "" AndAlso GroupOrder.IndexOfAny("工計") < 0 Then plnLevel = ""
            If oulLevel <> "" AndAlso GroupOrder.IndexOf("用") < 0 Then oulLevel = ""

            Dim NewOrder As Boolean
            Dim GroupSQL As String
            Dim SubGroupSQL As String
            Dim NewSelectField As String
            Dim ProjectNewField As String = ""

            ' The marks are the last positions of 工, 計 and 用. Each grouped column after a mark
            ' adds 'GROUPING(col)=1' to SQL1, SQL2 or SQL3. HAVING uses these to allow rows below
            ' that dimension only when every later column is rolled up. A missing character, or
            ' ShowLevelFlag 0 (no rollup), moves the mark to the end, so nothing is collected for
            ' it.
            Dim GroupOrderMark As Integer = GroupOrder.LastIndexOf("工")
            Dim GroupOrderMark1 As Integer = GroupOrder.LastIndexOf("計")
            Dim GroupOrderMark2 As Integer = GroupOrder.LastIndexOf("用")
            If GroupOrderMark < 0 OrElse ShowLevelFlag = 0 Then GroupOrderMark = GroupOrder.Length
            If GroupOrderMark1 < 0 OrElse ShowLevelFlag = 0 Then GroupOrderMark1 = GroupOrder.Length
            If GroupOrderMark2 < 0 OrElse ShowLevelFlag = 0 Then GroupOrderMark2 = GroupOrder.Length
            Dim SQL1 As String
            Dim SQL2 As String
            Dim SQL3 As String
            ' One pass builds three lists in GroupOrder order: GroupSQL for GROUP BY, SubGroupSQL
            ' for the inner ORDER BY, and ProjectNewField with OR-ed NOT NULL tests. 項, 群, 總, 全, 流
            ' and 決 have no Case here and only steer later blocks. For example, '預計用' gives
            ' GroupSQL 'acmBgtUnitNo,acvOutlayYear,CP.plnPlanCode,oulOutlayCode'.
            For I = 0 To GroupOrder.Length - 1
                Select Case GroupOrder(I)
                    ' 版 groups by outlay year explicitly. Without 版, the year is added just before
                    ' the first project dimension, since the code tables are joined with
                    ' codCodeVer equal to the row's outlay year.
                    Case "版"
                        GroupSQL &= ",acvOutlayYear"
                        SubGroupSQL &= ",acvOutlayYear"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acvOutlayYear)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acvOutlayYear)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acvOutlayYear)=1 "
                        End If

                    Case "用"
                        If GroupOrder.IndexOf("版") < 0 Then
                            If GroupOrder.IndexOfAny("承計用工") >= I Then
                                GroupSQL &= ",acvOutlayYear"
                                SubGroupSQL &= ",acvOutlayYear"
                            End If
                        End If
                        ' ProjectNewField collects one 'OR code IS NOT NULL' test per project
                        ' dimension. In HAVING it follows 'GROUPING(acvOutlayYear)=1', so a row
                        ' stays only when the year is rolled up or at least one project code is
                        ' non-empty.
                        ProjectNewField &= "      OR NULLIF(oulOutlayCode,'') IS NOT NULL" & vbCrLf
                        GroupSQL &= ",oulOutlayCode"
                        ' With rollup, the sort key is NULL on rows where the code is rolled up.
                        ' On detail rows it is the code, or 'zzzzzz' when the code is empty. SQL
                        ' Server sorts NULL first in ascending order, so a subtotal comes before
                        ' its details and empty codes come last.
                        If ShowLevelFlag > 0 Then
                            SubGroupSQL &= ",(CASE WHEN GROUPING(oulOutlayCode)=0 THEN ISNULL(MAX(oulOutlayCode),'zzzzzz') END)"
                        Else
                            SubGroupSQL &= ",oulOutlayCode"
                        End If

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(oulOutlayCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(oulOutlayCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(oulOutlayCode)=1 "
                        End If
                    ' 計 groups by CP.plnPlanCode from codPlanCode, not by the payment's own code.
                    ' Under a prefix join, each ancestor plan code therefore becomes a group, and
                    ' ROLLUP adds a subtotal per level.
                    Case "計"
                        If GroupOrder.IndexOf("版") < 0 Then
                            If GroupOrder.IndexOfAny("承計用工") >= I Then
                                GroupSQL &= ",acvOutlayYear"
                                SubGroupSQL &= ",acvOutlayYear"
                            End If
                        End If
                        ProjectNewField &= "      OR NULLIF(CP.plnPlanCode,'') IS NOT NULL" & vbCrLf

                        GroupSQL &= ",CP.plnPlanCode"
                        If ShowLevelFlag > 0 Then
                            SubGroupSQL &= ",(CASE WHEN GROUPING(CP.plnPlanCode)=0 THEN ISNULL(MAX(CP.plnPlanCode),'zzzzzz') END)"
                        Else
                            SubGroupSQL &= ",CP.plnPlanCode"
                        End If

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(CP.plnPlanCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(CP.plnPlanCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(CP.plnPlanCode)=1 "
                        End If


                    ' 工 groups by a second copy of the plan table, CPA, limited to levels up to
                    ' SubPlanLevel. The upper plan levels then form their own column ahead of the
                    ' deeper CP levels.
                    Case "工"
                        If GroupOrder.IndexOf("版") < 0 Then
                            If GroupOrder.IndexOfAny("承計用工") >= I Then
                                GroupSQL &= ",acvOutlayYear"
                                SubGroupSQL &= ",acvOutlayYear"
                            End If
                        End If
                        ProjectNewField &= "      OR NULLIF(CPA.plnPlanCode,'') IS NOT NULL" & vbCrLf
                        GroupSQL &= ",CPA.plnPlanCode"
                        If ShowLevelFlag > 0 Then
                            SubGroupSQL &= ",(CASE WHEN GROUPING(CPA.plnPlanCode)=0 THEN ISNULL(MAX(CPA.plnPlanCode),'zzzzzz') END)"
                        Else
                            SubGroupSQL &= ",CPA.plnPlanCode"
                        End If

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(CPA.plnPlanCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(CPA.plnPlanCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(CPA.plnPlanCode)=1 "
                        End If


                    ' When 辦 is present, the business code stays in GROUP BY but is left out of
                    ' the sort list here. The 辦 Case adds it to the sort list at 辦's own position.
                    ' So 承 places the business code in the grouping and 辦 places it in the sort
                    ' order.
                    Case "承"
                        If GroupOrder.IndexOf("版") < 0 Then
                            If GroupOrder.IndexOfAny("承計用工") >= I Then
                                GroupSQL &= ",acvOutlayYear"
                                If GroupOrder.IndexOf("辦") < 0 Then
                                    SubGroupSQL &= ",acvOutlayYear"
                                End If
                            End If
                        End If
                        ProjectNewField &= "      OR NULLIF(acvBizCode,'') IS NOT NULL" & vbCrLf
                        GroupSQL &= ",acvBizCode"
                        If GroupOrder.IndexOf("辦") < 0 Then
                            SubGroupSQL &= ",acvBizCode"
                        End If

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acvBizCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acvBizCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acvBizCode)=1 "
                        End If

                    ' 辦 affects only the sort order and the 承辦部門 column. Without 承 the business
                    ' code is not grouped, so its sort key must be the aggregate MAX(acvBizCode),
                    ' together with MAX(acvOutlayYear), to be valid after GROUP BY.
                    Case "辦"
                        If GroupOrder.IndexOf("承") >= 0 Then
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then
                                    SubGroupSQL &= ",acvOutlayYear"
                                End If
                            End If
                            SubGroupSQL &= ",acvBizCode"
                        Else
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then
                                    SubGroupSQL &= ",Max(acvOutlayYear)"
                                End If
                            End If
                            SubGroupSQL &= ",MAX(acvBizCode)"
                        End If

                    ' Names such as acmWorkUnitNo are columns of the derived table EV. Both UNION
                    ' branches of EV must therefore expose them under these aliases.
                    Case "申"
                        GroupSQL &= ",acmWorkUnitNo"
                        SubGroupSQL &= ",acmWorkUnitNo"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acmWorkUnitNo)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acmWorkUnitNo)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acmWorkUnitNo)=1 "
                        End If

                    Case "預"
                        GroupSQL &= ",acmBgtUnitNo"
                        SubGroupSQL &= ",acmBgtUnitNo"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acmBgtUnitNo)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acmBgtUnitNo)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acmBgtUnitNo)=1 "
                        End If

                    Case "門"
                        GroupSQL &= ",acvAccKind"
                        SubGroupSQL &= ",acvAccKind"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acvAccKind)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acvAccKind)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acvAccKind)=1 "
                        End If

                    Case "來"
                        GroupSQL &= ",acvBgtSourceCode"
                        SubGroupSQL &= ",acvBgtSourceCode"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acvBgtSourceCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acvBgtSourceCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acvBgtSourceCode)=1 "
                        End If

                    Case "帳"
                        GroupSQL &= ",acmTeaCode"
                        SubGroupSQL &= ",acmTeaCode"

                        If GroupOrderMark < I Then
                            If SQL1 <> "" Then SQL1 &= " AND "
                            SQL1 &= " GROUPING(acmTeaCode)=1 "
                        End If

                        If GroupOrderMark1 < I Then
                            If SQL2 <> "" Then SQL2 &= " AND "
                            SQL2 &= " GROUPING(acmTeaCode)=1 "
                        End If

                        If GroupOrderMark2 < I Then
                            If SQL3 <> "" Then SQL3 &= " AND "
                            SQL3 &= " GROUPING(acmTeaCode)=1 "
                        End If

                    ' 年 groups by acmYear but never feeds SQL1 to SQL3, so rows are not limited by
                    ' the level marks for this column.
                    Case "年"
                        GroupSQL &= ",acmYear"
                        SubGroupSQL &= ",acmYear"
                End Select
            Next

            ' Each appended item starts with a comma, so the first character is dropped. GroupSQL
            ' stays Nothing when GroupOrder held no grouping character, and then no GROUP BY,
            ' HAVING or ORDER BY is written.
            If GroupSQL IsNot Nothing Then
                GroupSQL = GroupSQL.Substring(1)
                SubGroupSQL = SubGroupSQL.Substring(1)
            End If

            ' SQL is ByRef and extended with &=, so any text the caller passes in stays as a
            ' prefix of the returned statement.
            SQL &= "SELECT Top 100 Percent " & vbCrLf
            ' A SelectField without a leading comma replaces every computed column: budget, label
            ' and measures. A SelectField starting with a comma is appended after those columns
            ' further down.
            If SelectField IsNot Nothing AndAlso Not SelectField.StartsWith(",") Then
                SQL &= SelectField
            Else
                ' TopCnt -1 outside flow mode (no 流) skips the budget amount subqueries. It writes
                ' constants instead, with 預算金額 as the text '0;0;0', which has the same
                ' semicolon-joined shape the subqueries return.
                If TopCnt = -1 AndAlso GroupOrder.IndexOf("流") < 0 Then
                    SQL &= " '0;0;0' AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額,0 AS 累計分配數 " & vbCrLf
                Else
                    ' A name starting with '?' asks for a budget temporary table. The rest of the
                    ' name, or '##_TGTmp' when only '?' is given, is created by CreateBudgetTmpDT
                    ' on Conn, which is opened here if needed. Conn is ByRef and is handed to
                    ' GetDbTable at the end, so the query runs on the connection that created the
                    ' table. A call with caller-owned Params never runs the query, so it clears
                    ' the name and reads bgtBudget directly.
                    If Left(Budget_TmpTableName, 1) = "?" Then
                        If NewParams Then
                            If Budget_TmpTableName.Length > 1 Then
                                Budget_TmpTableName = Budget_TmpTableName.Substring(1)
                            Else
                                Budget_TmpTableName = "##_TGTmp"
                            End If
                            If Conn Is Nothing Then Conn = NewConn(Nothing, Nothing)
                            Budget_TmpTableName = CreateBudgetTmpDT(atoi(acmYear), EDateStr, SDateStr, -1, 0, 1, False, Budget_TmpTableName, Conn)
                        Else
                            Budget_TmpTableName = ""
                        End If
                    End If

                    ' K = 0 writes the budget amount column. K = 1 writes 累計分配數 in normal mode, or
                    ' 流入流出說明 in flow mode. Each is a correlated subquery over the budget source B.
                    ' When B is bgtBudget, unprefixed names such as acvOutlayYear, plnPlanCode and
                    ' acmBgtUnitNo are not bgtBudget columns, so SQL Server resolves them to the
                    ' outer grouped row.
                    For K As Integer = 0 To 1
                        If Budget_TmpTableName <> "" Then
                            ' With Budget_GetMonthFlag and a temporary table, the K = 0 text
                            ' already carries SUM(累計分配數) as its fourth value, so the second column
                            ' is skipped.
                            If K = 1 Then
                                If Budget_GetMonthFlag Then
                                    Exit For
                                End If
                                If GroupOrder.IndexOf("流") < 0 Then
                                    If ShowLevelFlag = 2 Then
                                        SQL &= " CASE WHEN GROUPING(" & GroupSQL.Substring(GroupSQL.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                        SQL &= "ISNULL((SELECT SUM(累計分配數) " & vbCrLf
                                    Else
                                        SQL &= ",ISNULL((SELECT SUM(累計分配數) " & vbCrLf
                                    End If
                                    SQL &= " FROM " & Budget_TmpTableName & " B" & vbCrLf
                                Else
                                    SQL &= ",ISNULL((SELECT MAX(流入流出說明) "
                                    SQL &= " FROM " & Budget_TmpTableName & " B " & vbCrLf
                                End If
                            Else
                                If ShowLevelFlag = 2 Then
                                    SQL &= " CASE WHEN GROUPING(" & GroupSQL.Substring(GroupSQL.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                End If
                                ' The subquery returns one text of three amounts, or four with
                                ' Budget_GetMonthFlag, each CONVERTed to VARCHAR(20) and joined by
                                ' ';'. When no budget row matches, the ISNULL default '0;0;0' or
                                ' '0;0;0;0' is used instead.
                                SQL &= "ISNULL((SELECT " & vbCrLf
                                If GroupOrder.IndexOf("流") < 0 Then
                                    SQL &= "     CONVERT(VARCHAR(20),SUM(預算金額))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(預備金或追加減預算金額))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(流入流出金額))"
                                    If Budget_GetMonthFlag Then
                                        SQL &= "+';'+CONVERT(VARCHAR(20),SUM(累計分配數))"
                                    End If
                                Else
                                    SQL &= "     CONVERT(VARCHAR(20),SUM(預算金額))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(流入金額))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(流出金額))"
                                    If Budget_GetMonthFlag Then
                                        SQL &= "+';'+MAX(流入流出說明)"
                                    End If
                                End If

                                SQL &= " FROM " & Budget_TmpTableName & " B" & vbCrLf
                            End If
                        Else
                            If K = 1 Then
                                ' Without a temporary table, the cumulative allocation sums
                                ' bgtmMoney from bgtMonth, which is left-joined on year and
                                ' number, and skips kinds '1' and '2'. Months are bounded by
                                ' MONTH() of the start and end date text, which is inserted as a
                                ' literal.
                                If GroupOrder.IndexOf("流") < 0 Then
                                    If ShowLevelFlag = 2 Then
                                        SQL &= " CASE WHEN GROUPING(" & GroupSQL.Substring(GroupSQL.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                        SQL &= "ISNULL((SELECT SUM(bgtmMoney) " & vbCrLf
                                    Else
                                        SQL &= ",ISNULL((SELECT SUM(bgtmMoney) " & vbCrLf
                                    End If
                                    SQL &= " FROM   bgtBudget B LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo " & vbCrLf
                                    SQL &= " AND ISNULL(bgtKind,'0') NOT IN ('1','2')" & vbCrLf
                                    If SDate <> Nothing Then SQL &= "AND BM.bgtmMonth>=MONTH('" & SDate & "')" & vbCrLf
                                    If EDate <> Nothing Then SQL &= "AND BM.bgtmMonth<=MONTH('" & EDate & "')" & vbCrLf
                                Else
                                    ' In flow mode the second column takes the budget memo, or the
                                    ' budget-set memo when that is null, from a kind '4' row whose
                                    ' source code is in the listed set. MAX picks one memo when
                                    ' several rows qualify.
                                    SQL &= ",ISNULL((SELECT MAX((CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN ISNULL(B.bgtMemo,BS.bgsMemo) END)) "
                                    SQL &= " FROM   bgtBudget B LEFT OUTER JOIN bgtBudgetSet BS ON B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo " & vbCrLf
                                End If
                            Else
                                If ShowLevelFlag = 2 Then
                                    SQL &= " CASE WHEN GROUPING(" & GroupSQL.Substring(GroupSQL.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                                End If
                                SQL &= "ISNULL((SELECT " & vbCrLf
                                If GroupOrder.IndexOf("流") < 0 Then
                                    ' The three amounts split bgtMoney by source code and kind.
                                    ' The first takes listed source codes with a kind other than
                                    ' 1, 2 or 4. The second takes the same kinds for every other
                                    ' source code. The third takes kind 4 rows. A null source code
                                    ' or kind counts as '0'.
                                    SQL &= "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0')     IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END))"
                                Else
                                    ' Flow mode uses only listed source codes. It splits them into
                                    ' a base amount (kinds other than 1, 2 and 4), positive kind 4
                                    ' amounts, and negative kind 4 amounts made positive with *-1.
                                    SQL &= "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END))"
                                    SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END))"
                                End If

                                SQL &= " FROM   bgtBudget B" & vbCrLf
                            End If
                        End If

                        ' This WHERE is assembled from fragments that each end in ' AND '.
                        ' parBgtKind '0' keeps budget rows whose year equals their outlay year,
                        ' '1' keeps rows where the two differ, and any other value adds no test.
                        SQL &= " WHERE" & vbCrLf
                        If parBgtKind = "0" Then
                            SQL &= " B.bgtYear = B.bgtOutlayYear  And "
                        ElseIf parBgtKind = "1" Then
                            SQL &= " B.bgtYear <> B.bgtOutlayYear  And "
                        End If

                        ' These caller filters repeat the ones on the payment rows, so each budget
                        ' total covers the same scope. acvBgtSourceCode, acvAccKind and
                        ' parBgtFilter go in as raw SQL text; the other filters use the parameters
                        ' declared above.
                        If EDate <> Nothing Then SQL &= " B.bgtDate<=@EDate AND " & vbCrLf
                        If acmYear > 0 Then SQL &= " B.bgtYear=@acmYear AND " & vbCrLf
                        If acmTeaCode <> Nothing Then SQL &= " ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode AND " & vbCrLf
                        If acvBgtSourceCode <> Nothing Then SQL &= " ISNULL(B.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") AND " & vbCrLf
                        If acvAccKind <> Nothing Then SQL &= " ISNULL(B.bgtAccKind,'') IN (" & acvAccKind & ") AND " & vbCrLf
                        If acmBgtUnitNo <> Nothing Then SQL &= " ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo AND " & vbCrLf
                        If acmWorkUnitNo <> Nothing Then SQL &= " ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @acmWorkUnitNo AND " & vbCrLf
                        If acvBizCode <> Nothing Then SQL &= " ISNULL(B.bgtBizCode,'') LIKE @acvBizCode And " & vbCrLf
                        If plnPlanCode <> Nothing Then SQL &= " ISNULL(B.bgtPlanCode,'') LIKE @plnPlanCode AND " & vbCrLf
                        If oulOutlayCode <> Nothing Then SQL &= " ISNULL(B.bgtOutlayCode,'') LIKE @oulOutlayCode AND " & vbCrLf
                        If bUseProjFields Then SQL &= " B.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear) AND " & vbCrLf
                        If parBgtFilter <> Nothing Then SQL &= " 1=1 " & parBgtFilter & " And "
                        ' A budget row is summed into the outer group when either of two branches
                        ' holds. The first branch requires exact equality on every dimension, and
                        ' a dimension missing from GroupOrder must be empty. So a line stored
                        ' exactly at the group's codes counts, while a more detailed line does not
                        ' count through this branch.
                        SQL &= " (((1=1 " & vbCrLf
                        If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                        If GroupOrder.IndexOf("計") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtPlanCode, '')  = ISNULL(plnPlanCode,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtPlanCode, '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("用") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtOutlayCode, '') = ISNULL(oulOutlayCode,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtOutlayCode, '') = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("預") >= 0 Then
                            SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(acmBgtUnitNo,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("申") >= 0 Then
                            SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(acmWorkUnitNo,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("帳") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtTeaCode, '')  = ISNULL(acmTeaCode,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtTeaCode, '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("來") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  = ISNULL(acvBgtSourceCode,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("門") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtAccKind, '')  = ISNULL(acvAccKind,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtAccKind, '')  = ''" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("承") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtBizCode, '')  = ISNULL(acvBizCode,'')" & vbCrLf
                        Else
                            SQL &= "  AND ISNULL(B.bgtBizCode, '')  = ''" & vbCrLf
                        End If

                        SQL &= " )" & vbCrLf
                        SQL &= " OR" & vbCrLf
                        SQL &= " (1=1 " & vbCrLf
                        ' The second branch only requires each grouped code of the outer row to be
                        ' a prefix of the row's code, and dimensions outside GroupOrder are left
                        ' free. Source code and account kind match anything when the outer value
                        ' is empty (LIKE '%').
                        If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                        If GroupOrder.IndexOf("計") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("用") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("預") >= 0 Then
                            SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("申") >= 0 Then
                            SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("帳") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("來") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("門") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("承") >= 0 Then
                            SQL &= "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf
                        End If

                        ' Prefix matches are further limited by bgtIndepFlag. '0' or null always
                        ' counts, '2' counts only under the test below, and any other value never
                        ' counts through this branch.
                        SQL &= "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" & vbCrLf
                        SQL &= "      OR (ISNULL(B.bgtIndepFlag,'0')='2' " & vbCrLf

#Region "      AND only bottom subtotal"
                        ' The flag-2 test has two forms. With a temporary table, only rows whose
                        ' 上層 column is 0 qualify. With bgtBudget, the row qualifies only when no
                        ' in-scope row BZ exists whose codes are all prefixes of its own codes,
                        ' whose kind matches, and whose dimension tuple differs. So a flag-2 line
                        ' is skipped whenever a line at one of its ancestor codes is also in
                        ' scope.
                        If Budget_TmpTableName <> "" Then
                            SQL &= "          AND (上層=0" & vbCrLf
                        Else
                            SQL &= "          AND NOT EXISTS" & vbCrLf
                            SQL &= "          (SELECT * FROM bgtBudget BZ" & vbCrLf
                            SQL &= "           WHERE 1=1 " & vbCrLf
                            If EDate <> Nothing Then SQL &= "             AND BZ.bgtDate<=@EDate " & vbCrLf
                            If acmYear > 0 Then SQL &= "             AND BZ.bgtYear=@acmYear " & vbCrLf
                            If acmTeaCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtTeaCode,'') LIKE @acmTeaCode " & vbCrLf
                            If acvBgtSourceCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") " & vbCrLf
                            If acvAccKind <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtAccKind,'') IN (" & acvAccKind & ") " & vbCrLf
                            If acmBgtUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
                            If acmWorkUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'') LIKE @acmWorkUnitNo " & vbCrLf
                            If acvBizCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBizCode,'') LIKE @acvBizCode " & vbCrLf
                            If plnPlanCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtPlanCode,'') LIKE @plnPlanCode " & vbCrLf
                            If oulOutlayCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtOutlayCode,'') LIKE @oulOutlayCode " & vbCrLf
                            If bUseProjFields Then SQL &= "             AND BZ.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),BZ.bgtOutlayYear) " & vbCrLf
                            If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf
                            If GroupOrder.IndexOf("計") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                            If GroupOrder.IndexOf("用") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                            If GroupOrder.IndexOf("預") >= 0 Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                            If GroupOrder.IndexOf("申") >= 0 Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                            If GroupOrder.IndexOf("帳") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                            If GroupOrder.IndexOf("來") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                            If GroupOrder.IndexOf("門") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                            If GroupOrder.IndexOf("承") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf

                            SQL &= "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf
                            SQL &= "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf
                            SQL &= "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf
                            SQL &= "                     )" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf
                            SQL &= "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf
                            SQL &= "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf
                            SQL &= "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf
                        End If
                        ' The closing parentheses here and just below pair with '(((', '(1=1', the
                        ' two bgtIndepFlag groups and the subquery of the NOT EXISTS form. Both
                        ' forms of the flag-2 test leave one parenthesis open, so both close the
                        ' same way.
                        SQL &= "         ))" & vbCrLf
#End Region

                        SQL &= "     )" & vbCrLf
                        SQL &= " )))" & vbCrLf

                        ' The K = 1 column closes with ISNULL(...,0) AS 累計分配數, or with '' AS
                        ' 流入流出說明. The K = 0 column closes with its semicolon default and is
                        ' followed by constant 0.0 columns whose names depend on flow mode and
                        ' Budget_GetMonthFlag.
                        If K = 1 Then
                            If GroupOrder.IndexOf("流") < 0 Then
                                If ShowLevelFlag = 2 Then
                                    SQL &= " ELSE 0 END) AS 累計分配數" & vbCrLf
                                Else
                                    SQL &= "),0) AS 累計分配數" & vbCrLf
                                End If
                            Else
                                SQL &= "),'') AS 流入流出說明" & vbCrLf
                            End If
                        Else
                            If Budget_GetMonthFlag Then
                                If ShowLevelFlag = 2 Then
                                    SQL &= " ELSE 0 END) " & vbCrLf
                                Else
                                    SQL &= "),'0;0;0;0')" & vbCrLf
                                End If
                                If GroupOrder.IndexOf("流") < 0 Then
                                    SQL &= " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額" & vbCrLf
                                    SQL &= ",0.0 AS 累計分配數" & vbCrLf
                                Else
                                    SQL &= " AS 原分配預算數,0.0 AS 流入金額,0.0 AS 流入百分比,0.0 AS 流出金額,0.0 AS 流出百分比,0.0 AS 流用後分配預算數 " & vbCrLf
                                    SQL &= ",'' AS 流入流出說明" & vbCrLf
                                End If
                            Else
                                If ShowLevelFlag = 2 Then
                                    SQL &= " ELSE 0 END) " & vbCrLf
                                Else
                                    SQL &= "),'0;0;0')" & vbCrLf
                                End If
                                If GroupOrder.IndexOf("流") < 0 Then
                                    SQL &= " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額" & vbCrLf
                                Else
                                    SQL &= " AS 原分配預算數,0.0 AS 流入金額,0.0 AS 流入百分比,0.0 AS 流出金額,0.0 AS 流出百分比,0.0 AS 流用後分配預算數 " & vbCrLf
                                End If
                            End If
                        End If
                    Next
                End If

                ' In normal mode a further column, 凍結節約刪減數, joins the freeze, saving and cut
                ' amounts of kinds other than 1, 2 and 4 as 'a;b;c'. It uses the same WHERE and
                ' prefix rules as the budget amount and is followed by the constant columns 凍結數,
                ' 節約數 and 刪減數.
                If GroupOrder.IndexOf("流") < 0 Then
                    If Budget_TmpTableName <> "" Then
                    Else
                        If ShowLevelFlag = 2 Then
                            SQL &= " CASE WHEN GROUPING(" & GroupSQL.Substring(GroupSQL.LastIndexOf(",") + 1) & ") = 0 WHEN " & vbCrLf
                        End If
                        SQL &= ", ISNULL((SELECT " & vbCrLf
                        If GroupOrder.IndexOf("流") < 0 Then
                            SQL &= "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtFreezeMoney ELSE 0 END))"
                            SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtSavingMoney ELSE 0 END))"
                            SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtCutMoney ELSE 0 END))"
                        Else
                            SQL &= "     CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))"
                            SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END))"
                            SQL &= "+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END))"
                        End If

                        SQL &= " FROM   bgtBudget B" & vbCrLf
                    End If
                    SQL &= " WHERE" & vbCrLf
                    If parBgtKind = "0" Then
                        SQL &= " B.bgtYear = B.bgtOutlayYear  And "
                    ElseIf parBgtKind = "1" Then
                        SQL &= " B.bgtYear <> B.bgtOutlayYear  And "
                    End If

                    If EDate <> Nothing Then SQL &= " B.bgtDate<=@EDate AND " & vbCrLf
                    If acmYear > 0 Then SQL &= " B.bgtYear=@acmYear AND " & vbCrLf
                    If acmTeaCode <> Nothing Then SQL &= " ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode AND " & vbCrLf
                    If acvBgtSourceCode <> Nothing Then SQL &= " ISNULL(B.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") AND " & vbCrLf
                    If acvAccKind <> Nothing Then SQL &= " ISNULL(B.bgtAccKind,'') IN (" & acvAccKind & ") AND " & vbCrLf
                    If acmBgtUnitNo <> Nothing Then SQL &= " ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo AND " & vbCrLf
                    If acmWorkUnitNo <> Nothing Then SQL &= " ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @acmWorkUnitNo AND " & vbCrLf
                    If acvBizCode <> Nothing Then SQL &= " ISNULL(B.bgtBizCode,'') LIKE @acvBizCode And " & vbCrLf
                    If plnPlanCode <> Nothing Then SQL &= " ISNULL(B.bgtPlanCode,'') LIKE @plnPlanCode AND " & vbCrLf
                    If oulOutlayCode <> Nothing Then SQL &= " ISNULL(B.bgtOutlayCode,'') LIKE @oulOutlayCode AND " & vbCrLf
                    If bUseProjFields Then SQL &= " B.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear) AND " & vbCrLf
                    If parBgtFilter <> Nothing Then SQL &= " 1=1 " & parBgtFilter & " And "
                    SQL &= " (((1=1 " & vbCrLf
                    If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                    If GroupOrder.IndexOf("計") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtPlanCode, '')  = ISNULL(plnPlanCode,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtPlanCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("用") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtOutlayCode, '') = ISNULL(oulOutlayCode,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtOutlayCode, '') = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("預") >= 0 Then
                        SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(acmBgtUnitNo,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("申") >= 0 Then
                        SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(acmWorkUnitNo,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("帳") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtTeaCode, '')  = ISNULL(acmTeaCode,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtTeaCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("來") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  = ISNULL(acvBgtSourceCode,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("門") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtAccKind, '')  = ISNULL(acvAccKind,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtAccKind, '')  = ''" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("承") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtBizCode, '')  = ISNULL(acvBizCode,'')" & vbCrLf
                    Else
                        SQL &= "  AND ISNULL(B.bgtBizCode, '')  = ''" & vbCrLf
                    End If

                    SQL &= " )" & vbCrLf
                    SQL &= " OR" & vbCrLf
                    SQL &= " (1=1 " & vbCrLf
                    If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                    If GroupOrder.IndexOf("計") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("用") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("預") >= 0 Then
                        SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("申") >= 0 Then
                        SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("帳") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("來") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("門") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                    End If
                    If GroupOrder.IndexOf("承") >= 0 Then
                        SQL &= "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf
                    End If
                    SQL &= "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" & vbCrLf
                    SQL &= "      OR (ISNULL(B.bgtIndepFlag,'0')='2' " & vbCrLf

#Region "          AND only bottom subtotal"
                    If Budget_TmpTableName <> "" Then
                        SQL &= "          AND (上層=0" & vbCrLf
                    Else
                        SQL &= "          AND NOT EXISTS" & vbCrLf
                        SQL &= "          (SELECT * FROM bgtBudget BZ" & vbCrLf
                        SQL &= "           WHERE 1=1 " & vbCrLf
                        If EDate <> Nothing Then SQL &= "             AND BZ.bgtDate<=@EDate " & vbCrLf
                        If acmYear > 0 Then SQL &= "             AND BZ.bgtYear=@acmYear " & vbCrLf
                        If acmTeaCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtTeaCode,'') LIKE @acmTeaCode " & vbCrLf
                        If acvBgtSourceCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBgtSourceCode,'') IN (" & acvBgtSourceCode & ") " & vbCrLf
                        If acvAccKind <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtAccKind,'') IN (" & acvAccKind & ") " & vbCrLf
                        If acmBgtUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
                        If acmWorkUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'') LIKE @acmWorkUnitNo " & vbCrLf
                        If acvBizCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBizCode,'') LIKE @acvBizCode " & vbCrLf
                        If plnPlanCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtPlanCode,'') LIKE @plnPlanCode " & vbCrLf
                        If oulOutlayCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtOutlayCode,'') LIKE @oulOutlayCode " & vbCrLf
                        If bUseProjFields Then SQL &= "             AND BZ.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),BZ.bgtOutlayYear) " & vbCrLf
                        If GroupOrder.IndexOfAny("承計用工") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf
                        If GroupOrder.IndexOf("計") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("用") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("預") >= 0 Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(acmBgtUnitNo,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("申") >= 0 Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(acmWorkUnitNo,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("帳") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(acmTeaCode,'')+'%'" & vbCrLf
                        If GroupOrder.IndexOf("來") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(acvBgtSourceCode,''),'%')" & vbCrLf
                        If GroupOrder.IndexOf("門") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')" & vbCrLf
                        If GroupOrder.IndexOf("承") >= 0 Then SQL &= "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'" & vbCrLf

                        SQL &= "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf
                        SQL &= "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf
                        SQL &= "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf
                        SQL &= "                     )" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf
                        SQL &= "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf
                        SQL &= "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf
                        SQL &= "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf
                    End If

                    SQL &= "         ))" & vbCrLf
#End Region

                    SQL &= "     )" & vbCrLf
                    SQL &= " )))" & vbCrLf
                    If Budget_GetMonthFlag Then
                        If ShowLevelFlag = 2 Then
                            SQL &= " ELSE 0 END) " & vbCrLf
                        Else
                            SQL &= "),'0;0;0;0')" & vbCrLf
                        End If
                        If GroupOrder.IndexOf("流") < 0 Then
                            SQL &= " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額" & vbCrLf
                            SQL &= ",0.0 AS 累計分配數" & vbCrLf
                        Else
                            SQL &= " AS 原分配預算數,0.0 AS 流入金額,0.0 AS 流入百分比,0.0 AS 流出金額,0.0 AS 流出百分比,0.0 AS 流用後分配預算數 " & vbCrLf
                            SQL &= ",'' AS 流入流出說明" & vbCrLf
                        End If
                    Else
                        If ShowLevelFlag = 2 Then
                            SQL &= " ELSE 0 END) " & vbCrLf
                        Else
                            SQL &= "),'0;0;0')" & vbCrLf
                        End If
                        SQL &= " AS [凍結節約刪減數], 0.0 As [凍結數], 0.0 As [節約數], 0.0 As [刪減數]" & vbCrLf
                    End If
                End If

                ' The main query becomes a derived table in three cases: a positive TOP count, a
                ' GroupFilter without 'ORDER BY' (used later as a WHERE on the inner aliases), or
                ' a grouped 工. The budget columns written so far stay in the outer SELECT, and '*'
                ' brings up every inner column. The TOP inside allows the inner ORDER BY, which
                ' SQL Server rejects in a derived table without TOP.
                If TopCnt > 0 OrElse (GroupFilter <> Nothing AndAlso InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 0) OrElse GroupOrder.IndexOf("工") >= 0 Then
                    SQL &= ",* FROM ( SELECT " & vbCrLf
                    If TopCnt > 0 Then
                        SQL &= " TOP " & TopCnt & vbCrLf
                    ElseIf GroupOrder.IndexOf("工") >= 0 Then
                        SQL &= " TOP 100 PERCENT " & vbCrLf
                    End If
                    ' NewOrder tells each following column block whether it needs a leading comma.
                    ' It is False right after 'SELECT TOP ...', where nothing has been written
                    ' yet, and True when budget columns already precede.
                    NewOrder = False
                Else
                    NewOrder = True
                End If

                ' 承辦部門 shows a business name only when the group holds one business code, that is,
                ' when MAX equals MIN. The name is looked up in codBizName for that code and the
                ' group's highest outlay year, using bizAliasName before BizName; mixed groups get
                ' ''. With 計 present, the last grouping column must also not be rolled up.
                If GroupOrder.IndexOf("辦") >= 0 Then
                    If NewOrder Then
                        SQL &= ","
                    Else
                        NewOrder = True
                    End If

                    ' The last element of the split is the last grouping column, so
                    ' '...,CP.plnPlanCode,oulOutlayCode' yields oulOutlayCode.
                    Dim SubGroupSQLHead() As String = GroupSQL.Split(",")
                    Dim SubGroupSQL1 As String = SubGroupSQLHead(UBound(SubGroupSQLHead))
                    If GroupOrder.IndexOf("計") >= 0 Then
                        If SubGroupSQL1 <> Nothing Then
                            SQL &= " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) And Grouping( " & SubGroupSQL1 & " )=0 THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                        Else
                            SQL &= " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                        End If
                    Else
                        SQL &= " (CASE WHEN Max(acvBizCode)= Min(acvBizCode) THEN ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=MAX(acvOutlayYear) AND Z.BizCode=MAX(acvBizCode) Order By z.BizCode),'') " & vbCrLf
                    End If

                    SQL &= "  ELSE ("
                    SQL &= " '' " & vbCrLf
                    SQL &= ") END) as 承辦部門 " & vbCrLf
                End If

                ' The grouping columns themselves are output when 群 is present, when there is no
                ' rollup, or when the query was wrapped, because the outer ORDER BY and
                ' GroupFilter then name them. The two plan columns are aliased CPA_plnPlanCode and
                ' plnPlanCode because both tables call the column plnPlanCode, and a derived table
                ' cannot expose the same name twice.
                If GroupOrder.IndexOf("群") >= 0 OrElse ShowLevelFlag = 0 OrElse TopCnt > 0 OrElse (GroupFilter <> Nothing AndAlso InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 0) OrElse GroupOrder.IndexOf("工") >= 0 Then
                    If NewOrder Then
                        SQL &= ","
                    Else
                        NewOrder = True
                    End If
                    SQL &= GroupSQL.Replace("CPA.plnPlanCode", "CPA.plnPlanCode AS CPA_plnPlanCode").Replace("CP.plnPlanCode", "CP.plnPlanCode AS plnPlanCode")
                End If


                ' The unit name is filled only when the group holds exactly one distinct unit;
                ' otherwise the count test fails and the value is NULL. Both lines use the alias
                ' 執行單位.
                If GroupOrder.IndexOf("申") >= 0 Then SQL &= vbCrLf & ",   (select dptName from codDepartName cDN where cDN.dptCode=max(EV.acmWorkUnitNo) and count(DISTINCT EV.acmWorkUnitNo)=1 ) AS 執行單位 " & vbCrLf
                If GroupOrder.IndexOf("預") >= 0 Then SQL &= vbCrLf & ",   (select dptName from codDepartName cDN where cDN.dptCode=max(EV.acmBgtUnitNo) and count(DISTINCT EV.acmBgtUnitNo)=1 ) AS 執行單位 " & vbCrLf
                ' 項 builds the label column from one GetGroupOrder_SQL piece per character. With
                ' rollup the pieces sit inside a CASE whose ELSE is '總計'. In the joined-text form
                ' they are chained, separated by '－' whenever the next piece is non-empty.
                If GroupOrder.IndexOf("項") >= 0 Then
                    If NewOrder Then
                        SQL &= ","
                    Else
                        NewOrder = True
                    End If
                    ' GroupStartLevel counts the label levels used by earlier characters and is
                    ' passed to GetGroupOrder_SQL for the next one. 總 reserves one level for the
                    ' total before the loop starts.
                    Dim GroupStartLevel As Integer = 0
                    If ShowLevelFlag > 0 Then
                        SQL &= "    (CASE" & vbCrLf
                        If GroupOrder.IndexOf("總") >= 0 Then
                            GroupStartLevel += 1
                        End If
                    End If

                    ' ShowLevelStr is a String holding ShowLevelFlag0, and Visual Basic converts
                    ' it to a number for '< 9' and '+= 10'. Below 9 (rollup forms -1, 0 and 1),
                    ' each piece is prepended, so later and more detailed characters are tested
                    ' first in the CASE. At 9 or above the joined-text form applies.
                    Dim ShowLevelStr As String = ShowLevelFlag0
                    Dim PrevSelectField As String
                    Dim GroupItemSQL As String
                    For I = 0 To GroupOrder.Length - 1
                        ' The third argument is true for characters up to and including the first
                        ' of 承計用工. This is the same rule that decides where the outlay year is
                        ' placed in GroupSQL.
                        GroupItemSQL = GetGroupOrder_SQL(GroupOrder(I), GroupStartLevel, GroupOrder.IndexOfAny("承計用工") >= I, ShowLevelStr, SubPlanLevel)
                        If GroupItemSQL <> "" Then
                            ' The level count grows only when a piece came back non-empty. 工 uses
                            ' SubPlanLevel levels and 計 uses the remaining 5 - SubPlanLevel, so
                            ' the two together span five plan levels. 用 uses one level per
                            ' oulLevel entry, or 4, and every other character uses 1. For '工計用'
                            ' with SubPlanLevel 3, the levels start at 0, 3 and 5.
                            If GroupOrder(I) = "工" Then
                                GroupStartLevel += SubPlanLevel
                            ElseIf GroupOrder(I) = "計" Then
                                GroupStartLevel += 5 - SubPlanLevel
                            ElseIf GroupOrder(I) = "用" Then
                                If oulLevel <> "" Then
                                    GroupStartLevel += oulLevel.Split(",").Length
                                Else
                                    GroupStartLevel += 4
                                End If
                            Else
                                GroupStartLevel += 1
                            End If

                            If ShowLevelStr < 9 Then
                                ' A 全 right after the current character switches the rest of the
                                ' loop to the joined-text form. ShowLevelStr rises by 10, the CASE
                                ' pieces collected so far move to PrevSelectField, and the current
                                ' piece starts the new text.
                                If GroupOrder.Length > I + 1 AndAlso GroupOrder(I + 1) = "全" Then
                                    ShowLevelStr += 10
                                    PrevSelectField = NewSelectField
                                    NewSelectField = ""
                                End If

                                NewSelectField = GroupItemSQL & NewSelectField
                            Else
                                ' In the joined-text form, 承 adds nothing to the label when 辦 is
                                ' present, because the 承辦部門 column is written instead.
                                If Not (GroupOrder(I) = "承" AndAlso GroupOrder.IndexOf("辦") >= 0) Then
                                    If NewSelectField <> "" Then
                                        NewSelectField &= "+(CASE WHEN " & GroupItemSQL & "<>'' THEN '－'+" & GroupItemSQL & " ELSE '' END)"
                                    Else
                                        NewSelectField &= GroupItemSQL
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' PrevSelectField, which holds the CASE pieces collected before a 全, is
                    ' written after the joined text.
                    SQL &= NewSelectField & PrevSelectField & vbCrLf

                    ' The ELSE branch gives '總計' to rows that no collected piece matches, such as
                    ' the grand total of the rollup.
                    If ShowLevelFlag > 0 Then
                        SQL &= "     ELSE '總計' END)" & vbCrLf
                    End If
                    SQL &= " AS 項目" & vbCrLf
                End If

                If GroupOrder.IndexOf("流") < 0 Then
                    If NewOrder Then
                        SQL &= ","
                    Else
                        NewOrder = True
                    End If

                    ' GroupOrder2 is true when both plan and outlay are grouped. It adds a first
                    ' CASE branch for rows where both codes are rolled up, and that branch matches
                    ' both codes against the payment's own codes.
                    Dim GroupOrder2 As Boolean = GroupOrder.IndexOf("用") >= 0 And GroupOrder.IndexOf("計") >= 0
                    ' Measures are SUMs of EV.acvMoney, or of acvAdjustMoney for 繳回款, filtered by
                    ' money kind, flags and year. Under a prefix join, each payment row repeats
                    ' once per matching code level. So on rows where that code is rolled up, the
                    ' sum keeps only the copy whose code equals the payment's own code, which
                    ' counts each payment once. Case 1 applies this to the outlay code CU.
                    Select Case ShowLevelFlag0
                        ' 實支數 counts money of kind 11 and above that is not prepaid (acvPrePayFlag
                        ' other than '1'). The row's acmYear must equal the pay year, which is
                        ' acpPayYear1 when set and acpPayYear otherwise.
                        Case 1
                            SQL &= "(CASE "
                            If GroupOrder2 Then
                                SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= "AND ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1,acpPayYear) THEN EV.acvMoney ELSE 0 END)) END) AS 實支數" & vbCrLf
                            ' 暫付數 takes prepaid rows (flag '1') of kind 11 and above. In this Case
                            ' it has no pay-year test.
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= "  WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')    THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 THEN EV.acvMoney ELSE 0 END)) END) AS 暫付數" & vbCrLf
                            ' 未核銷會簽數, 執行率 and 可動支餘額 are written as constant 0.0 columns by this
                            ' query.
                            SQL &= ",0.0 AS 未核銷會簽數" & vbCrLf
                            ' 會簽數 takes every row except kinds 1 and 2 with acvMoney_ResFlag 3;
                            ' those rows are summed separately as 標餘款. 決標未執行數 takes kind 3, and
                            ' 繳回款 takes acvAdjustMoney of kind 12 rows in the pay year.
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 會簽數" & vbCrLf
                            SQL &= ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) END) AS 決標未執行數" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= "  WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 標餘款" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1,acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CU.oulOutlayCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear)  AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')  THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) END) AS 繳回款" & vbCrLf

                            ' 決標數 is written when GroupOrder contains 決, or when GroupOrder is
                            ' empty, since '' equals Nothing in a Visual Basic string comparison.
                            ' In this Case it sums rows whose main record has acmBgtKind '1'.
                            If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = Nothing Then
                                SQL &= ",(CASE "
                                If GroupOrder2 Then
                                    SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                    SQL &= "AND EV.acmBgtKind='1' THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                                End If
                                SQL &= " WHEN GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN EV.acmBgtKind='1' AND ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                                SQL &= "       ELSE SUM((CASE WHEN EV.acmBgtKind='1' THEN EV.acvMoney ELSE 0 END)) END) AS 決標數" & vbCrLf
                            End If

                        ' Case 0 follows Case 1 but tests the rolled-up plan code CP instead of
                        ' the outlay code. Its 決標數 sums rows of kind 3 and above with a positive
                        ' acvNo2.
                        Case 0
                            SQL &= " (CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')     THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) END) AS 實支數" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= " AND ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN EV.acvMoney ELSE 0 END)) END) AS 暫付數" & vbCrLf
                            SQL &= ",0.0 AS 未核銷會簽數" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= "AND (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 會簽數" & vbCrLf
                            SQL &= ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= "AND  acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')  THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) END) AS 決標未執行數" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= "AND  acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')   THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) END) AS 標餘款" & vbCrLf
                            SQL &= ",(CASE "
                            If GroupOrder2 Then
                                SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                SQL &= "AND acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                            End If
                            SQL &= "  WHEN GROUPING(CP.plnPlanCode) = 1 "
                            SQL &= "       THEN SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'')    THEN EV.acvAdjustMoney ELSE 0 END))" & vbCrLf
                            SQL &= "       ELSE SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) END) AS 繳回款" & vbCrLf

                            If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = Nothing Then
                                SQL &= ",(CASE "
                                If GroupOrder2 Then
                                    SQL &= "WHEN GROUPING(CP.plnPlanCode) = 1 AND GROUPING(CU.oulOutlayCode) = 1 THEN SUM((CASE WHEN ISNULL(CU.oulOutlayCode,'') = ISNULL(EV.acvOutlayCode,'') AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') "
                                    SQL &= "AND acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                                End If
                                SQL &= " WHEN GROUPING(CP.plnPlanCode) = 1 THEN SUM((CASE WHEN acvMoney_Kind=3 AND ISNULL(acvNo2,0)>0 AND ISNULL(CP.plnPlanCode,'') = ISNULL(EV.acvPlanCode,'') THEN EV.acvMoney ELSE 0 END))" & vbCrLf
                                SQL &= "       ELSE SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END)) END) AS 決標數" & vbCrLf
                            End If
                        ' For ShowLevelFlag0 -1 and all no-rollup values (9, 10, 11), no
                        ' prefix-join copies need removing, so plain conditional sums are used.
                        Case Else

                            ' With SDateChkMarkFlag, the start date is applied through mark dates
                            ' rather than through the detail query. Kind 11 uses acpMarkDateP and
                            ' kind 12 uses acpMarkDateP1. 會簽數 and 標餘款 use the first non-null of
                            ' acmMarkDateM2, acmMarkDateM1 and acmMarkDate, and 決標未執行數 uses
                            ' acmMarkDateM2; each must be on or after @SDate.
                            If SDateChkMarkFlag Then
                                SQL &= "SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear) And ((acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 實支數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 And ((acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 暫付數" & vbCrLf
                                SQL &= ",0.0 AS 未核銷會簽數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN (acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)) And ISNULL(ISNULL(acmMarkDateM2,acmMarkDateM1),acmMarkDate)>=@SDate THEN EV.acvMoney ELSE 0 END)) AS 會簽數" & vbCrLf
                                SQL &= ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_Kind=3 And acmMarkDateM2>=@SDate THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) And ISNULL(ISNULL(acmMarkDateM2,acmMarkDateM1),acmMarkDate)>=@SDate THEN EV.acvMoney  ELSE 0 END)) AS 標餘款" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_Kind=12 AND acmYear=IsNull(acpPayYear1, acpPayYear) And acpMarkDateP1>=@SDate THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款" & vbCrLf
                                If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = Nothing Then
                                    SQL &= ",SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 And ((acvMoney_Kind=3 And acmMarkDateM2>=@SDate) OR (acvMoney_Kind=11 And acpMarkDateP>=@SDate) OR (acvMoney_Kind=12 And acpMarkDateP1>=@SDate)) THEN EV.acvMoney ELSE 0 END)) AS 決標數" & vbCrLf
                                End If
                            Else
                                SQL &= "SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 實支數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN EV.acvMoney ELSE 0 END)) AS 暫付數" & vbCrLf
                                SQL &= ",0.0 AS 未核銷會簽數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 會簽數" & vbCrLf
                                SQL &= ",0.0 AS 執行率,0.0 AS 可動支餘額" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 標餘款" & vbCrLf
                                SQL &= ",SUM((CASE WHEN acvMoney_Kind=12 AND acmYear= IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款" & vbCrLf

                                If GroupOrder.IndexOf("決") >= 0 OrElse GroupOrder = Nothing Then
                                    SQL &= ",SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END)) AS 決標數" & vbCrLf
                                End If

                            End If
                    End Select
                End If

                ' A SelectField starting with a comma is appended after the computed columns.
                If SelectField <> Nothing Then
                    SQL &= vbCrLf & SelectField & vbCrLf
                End If
            End If

            ' EV is a derived table of up to two UNION ALL branches with the same column list:
            ' payment detail rows, and budget lines with no payment. The payment branch is written
            ' when any of the five result flags is on.
            SQL &= " FROM (" & vbCrLf
            If UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag Then
                ' The unit columns fall back to each other, and acmBgtUnitNo prefers the detail
                ' row's acvBgtDepCode. The budget branch builds the same aliases from bgtDepCode
                ' and bgtWorkUnitNo.
                SQL &= "SELECT ISNULL(M.acmTeaCode,'') AS acmTeaCode " & vbCrLf
                SQL &= " , IsNull(EV.acvBgtDepCode, ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'')) AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo" & vbCrLf
                SQL &= "      ,ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode" & vbCrLf
                SQL &= "      ,ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode" & vbCrLf
                SQL &= "      ,acvPrePayFlag" & vbCrLf
                SQL &= "      ,acvMoney,acvAdjustMoney,acvMoney_Kind,acvMoney_ResFlag" & vbCrLf
                SQL &= "      ,EV.acmYear,EV.acmNo" & vbCrLf
                SQL &= "      ,ISNULL(M.acmBgtKind,'0') AS acmBgtKind" & vbCrLf
                SQL &= "      ,ISNULL(acvMemo,M.acmMemo) AS acvMemo" & vbCrLf
                SQL &= "      ,EV.acvNo2,EV.acpPayYear" & vbCrLf
                SQL &= "      , EV.acpPayYear1 "
                ' OtherFieldKind adds columns in cumulative tiers 1, 2 and 3. The budget branch
                ' adds the same tiers as NULL or 0 columns. UNION ALL needs both lists to match in
                ' count and order, so a column added here needs a counterpart there.
                If OtherFieldKind >= 1 Then

                    SQL &= "      ,ISNULL(M.acmWordNum,'') AS acmWordNum,ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') AS acmTopWordNum,ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') AS acmPayName" & vbCrLf
                    SQL &= "      ,EV.acvNo,acvSubNo,M.acmMarkDate,EV.acmMarkDateM1,EV.acmMarkDateM2,EV.acpMarkDateP,EV.acpMarkDateP1" & vbCrLf
                    SQL &= "      ,VMoney,V1Money,V2Money,PVMoney,PV1Money " & vbCrLf

                    SQL &= "      ,NULL AS acvBgtYear"
                    SQL &= "      ,NULL AS acvBgtMonth" & vbCrLf
                End If

                If OtherFieldKind >= 2 Then
                    SQL &= "      ,EV.acmNo1,acvNo1,acmNo2,acpPayNo,acpPayNo1,acvSubNo1 " & vbCrLf
                End If

                If OtherFieldKind >= 3 Then
                    SQL &= "      ,acvMoney_Prv,acvMoney_Kind_Prv" & vbCrLf
                End If

                SQL &= "FROM " & vbCrLf
                ' PayDetail_TmpTableName replaces the detail subquery. Otherwise GetPayDetailSQL
                ' builds it. With SDateChkMarkFlag, that call gets no start date and an
                ' OtherFieldKind of at least 1, so the start bound is applied later through the
                ' mark dates.
                If PayDetail_TmpTableName <> "" Then
                    SQL &= PayDetail_TmpTableName
                Else
                    If SDateChkMarkFlag Then
                        SQL &= "(" & GetPayDetailSQL(EDate, Nothing, IIf(OtherFieldKind < 1, 1, OtherFieldKind), acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & ")"
                    Else
                        SQL &= "(" & GetPayDetailSQL(EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & ")"
                    End If
                End If
                ' The join uses EV.acmNoPrv, not EV.acmNo. The conditions appended next extend
                ' this inner join's ON clause, where they filter as a WHERE would, and they must
                ' all come before the WHERE written below.
                SQL &= " EV JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNoPrv" & vbCrLf

                ' SMonth keeps rows by budget year and month relative to the main record's year.
                ' Earlier budget years pass only when SMonth is 1 or less. The same year passes
                ' when the month (the budget month, else the main month) is at least SMonth. Later
                ' years pass when SMonth is 12 or less. For example, SMonth 3 drops earlier-year
                ' rows and keeps month 3 onward. The test is skipped when mark dates carry the
                ' start date.
                If SMonth >= 0 AndAlso Not SDateChkMarkFlag Then SQL &= "AND  ((EV.acvBgtYear<M.acmYear And 1>=" & SMonth & ") OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)>=" & SMonth & ") OR (EV.acvBgtYear>M.acmYear And 12>=" & SMonth & ") ) " & vbCrLf

                ' EMonth is the matching upper bound. With EMonth 6, earlier-year rows pass,
                ' same-year rows need month 6 or less, and later-year rows pass only when EMonth
                ' is 12 or more. The default of -1 turns either bound off.
                If EMonth >= 0 Then SQL &= "AND  ((EV.acmYear<M.acmYear And 1<=" & EMonth & ") Or (EV.acvBgtYear<M.acmYear And 1<=" & EMonth & ")  OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)<=" & EMonth & ") OR (EV.acvBgtYear>M.acmYear And 12<=" & EMonth & ") ) " & vbCrLf

                If acmWorkUserNo <> Nothing Then SQL &= "AND ISNULL(M.acmWorkUserNo,'') LIKE @acmWorkUserNo " & vbCrLf
                ' The document number is built from the top number, else the source number, else
                ' acmWordNum. Then '-' and acvNo (or acvSubNo) are added, and the result is
                ' matched against the caller's prefix pattern.
                If acmWordNum <> Nothing Then SQL &= "AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(ISNULL(acvNo,acvSubNo),0)) LIKE @acmWordNum " & vbCrLf
                If acmMemo <> Nothing Then SQL &= "AND (ISNULL(EV.acvMemo,'') LIKE @acmMemo Or IsNull(EV.acmMemo, '') Like @acmMemo  OR ISNULL(M.acmMemo,'') LIKE @acmMemo)" & vbCrLf
                If acmPayName <> Nothing Then SQL &= "AND ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') LIKE @acmPayName" & vbCrLf
                ' The product case join is inserted among the ON conditions. Any condition
                ' appended after it belongs to this join's ON clause rather than ActMain's. Both
                ' are inner joins, so the rows removed are the same.
                If acmProdCaseNum <> Nothing Then
                    SQL &= " JOIN actMainProd MP ON MP.acmYear=M.acmYear AND MP.acmNo=M.acmNo AND MP.acmNo1=EV.acmNo1 AND MP.acmProdCaseNum LIKE @acmProdCaseNum " & vbCrLf
                End If
                ' ChkV2Flag keeps rows with a positive acvNo2. ChkV2ResFlag keeps kinds 1 and 2
                ' with result flag 3. ChkPrePayFlag keeps prepaid rows of kind 10 and above.
                If ChkV2Flag Then
                    SQL &= "AND EV.acvNo2>0 " & vbCrLf
                End If
                If ChkV2ResFlag Then SQL &= "AND (acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2)) " & vbCrLf
                If ChkPrePayFlag Then   '過渡時期會有一筆代轉總帳時優先傳票
                    SQL &= "AND (EV.acvMoney_Kind>=10 AND EV.acvPrePayFlag='1')" & vbCrLf
                End If
                ' ChkNoFinalFlag keeps rows that are below kind 10, have a result flag, or are
                ' prepaid. It then adds the text that GetAcmFinalFlagSqlTxt returns for PassMode.
                If ChkNoFinalFlag Then
                    SQL &= " AND (EV.acvMoney_Kind<10 OR EV.acvMoney_ResFlag>0 OR EV.acvPrePayFlag='1')" & vbCrLf
                    SQL &= GetAcmFinalFlagSqlTxt(PassMode)
                End If

                ' parAccNoFlag '1' keeps rows with at least one of the three exchange numbers set,
                ' '2' keeps rows with none set, and the default '0' adds no test.
                If parAccNoFlag = "1" Then
                    SQL &= " And ( IsNull(EV.acvExchNoPV,'')<>'' Or IsNull(Ev.acvExchNoPV1,'') <>'' Or IsNull(EV.acvExchNo1PV1,'')<>'' ) "
                ElseIf parAccNoFlag = "2" Then
                    SQL &= " And ( IsNull(EV.acvExchNoPV,'')='' And IsNull(Ev.acvExchNoPV1,'') ='' And IsNull(EV.acvExchNo1PV1,'')='' ) "
                End If

                ' Filter is raw SQL joined with AND into the same ON clause, so it may use EV and
                ' M columns.
                If Filter <> Nothing Then SQL &= " AND " & Filter
                '資料型態只能用acmYear
                If acmYear > 0 Then
                    ' The WHERE starts with either the year filter or '1=1', so every later
                    ' condition can begin with AND.
                    SQL &= "WHERE EV.acmYear=@acmYear " & vbCrLf
                Else
                    SQL &= "WHERE 1=1 " & vbCrLf
                End If
                ' The audit test is applied only when the detail rows come from a temporary table.
                If PayDetail_TmpTableName <> "" Then
                    SQL &= " AND (ISNULL(@acpIsAudit, '0') = ISNULL(EV.acpIsAudit, '0') OR @acpIsAudit = '1')"
                End If

                '資料型態只能用acmTeaCode
                If acmTeaCode <> Nothing Then SQL &= "AND ISNULL(M.acmTeaCode,'') LIKE @acmTeaCode " & vbCrLf
                ' Source codes and account kinds go into IN lists as given. The other filters
                ' mirror those on the budget subqueries and use the same parameters.
                If acvBgtSourceCode <> Nothing Then SQL &= "AND EV.acvBgtSourceCode IN (" & acvBgtSourceCode & ") " & vbCrLf
                If acvAccKind <> Nothing Then SQL &= "AND EV.acvAccKind IN (" & acvAccKind & ") " & vbCrLf
                If acmBgtUnitNo <> Nothing Then
                    SQL &= "AND IsNull(EV.acvBgtDepCode, ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'')) LIKE @acmBgtUnitNo " & vbCrLf
                End If
                If acmWorkUnitNo <> Nothing Then SQL &= "AND ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') LIKE @acmWorkUnitNo " & vbCrLf
                If acvBizCode <> Nothing Then SQL &= "AND EV.acvBizCode LIKE @acvBizCode " & vbCrLf
                If plnPlanCode <> Nothing Then SQL &= "AND EV.acvPlanCode LIKE @plnPlanCode " & vbCrLf
                If oulOutlayCode <> Nothing Then SQL &= "AND EV.acvOutlayCode LIKE @oulOutlayCode " & vbCrLf
                ' NULLIF turns an outlay year of 0 into NULL, so ISNULL falls back to the row's
                ' own year and 0 matches every year.
                If bUseProjFields Then SQL &= "AND EV.acvOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),EV.acvOutlayYear) " & vbCrLf

            End If
            ' The budget-only branch is added unless a payment-only filter is set (worker,
            ' document number, memo, payee, product case or any Chk flag), since none of those is
            ' applied in that branch. It is always added when all five result flags are off and
            ' the payment branch is missing.
            If Not (acmWorkUserNo <> Nothing OrElse acmWordNum <> Nothing OrElse acmMemo <> Nothing OrElse acmPayName <> Nothing OrElse acmProdCaseNum <> Nothing OrElse ChkV2Flag OrElse ChkV2ResFlag OrElse ChkPrePayFlag OrElse ChkNoFinalFlag) OrElse (Not UserRes1Flag AndAlso Not Kind1Res2_3_11Flag AndAlso Not Kind2Res3_11Flag AndAlso Not Kind3Res11Flag AndAlso Not Kind11Res12Flag) Then
                ' UNION ALL is written only when the payment branch precedes.
                If UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag Then
                    SQL &= "UNION ALL" & vbCrLf
                End If
                ' DISTINCT merges budget lines that share every output value. Their amounts are 0,
                ' so these rows only make groups appear, and the budget columns supply the totals.
                SQL &= "SELECT DISTINCT ISNULL(B.bgtTeaCode,'') AS acmTeaCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'')  AS acmWorkUnitNo" & vbCrLf
                SQL &= "      ,ISNULL(B.bgtPlanCode,'') AS acvPlanCode,ISNULL(B.bgtOutlayYear,0) AS acvOutlayYear,ISNULL(B.bgtOutlayCode,'') AS acvOutlayCode" & vbCrLf
                SQL &= "      ,ISNULL(B.bgtBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(B.bgtAccKind,'') AS acvAccKind,ISNULL(B.bgtBizCode,'') AS acvBizCode" & vbCrLf
                SQL &= "      ,'0' AS acvPrePayFlag" & vbCrLf
                SQL &= "      ,0 AS acvMoney,0 AS acvAdjustMoney,0 AS acvMoney_Kind,0 AS acvMoney_ResFlag" & vbCrLf
                SQL &= "      ,B.bgtYear AS acmYear,NULL AS acmNo" & vbCrLf
                SQL &= "      ,'0' AS acmBgtKind" & vbCrLf
                SQL &= "      ,'' AS acvMemo" & vbCrLf
                SQL &= "      ,NULL AS acvNo2,NULL AS acpPayYear" & vbCrLf
                SQL &= "       , Null As acpPayYear1 "
                If OtherFieldKind >= 1 Then
                    SQL &= "      ,'' AS acmWordNum,'' AS acmTopWordNum,'' AS acmPayName" & vbCrLf
                    SQL &= "      ,NULL AS acvNo,NULL AS acvSubNo,NULL AS acmMarkDate,NULL AS acmMarkDateM1,NULL AS acmMarkDateM2,NULL AS acpMarkDateP,NULL AS acpMarkDateP1" & vbCrLf
                    SQL &= "      ,NULL as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
                    SQL &= "      ,NULL AS acvBgtYear"
                    SQL &= "      ,NULL AS acvBgtMonth" & vbCrLf
                End If
                If OtherFieldKind >= 2 Then
                    SQL &= "      ,NULL AS acmNo1,NULL AS acvNo1,NULL AS acmNo2" & vbCrLf
                    SQL &= "      ,NULL AS acpPayNo,NULL AS acpPayNo1,NULL AS acvSubNo1" & vbCrLf
                End If
                If OtherFieldKind >= 3 Then
                    SQL &= "      ,0 AS acvMoney_Prv,0 AS acvMoney_Kind_Prv" & vbCrLf
                End If
                SQL &= "From" & vbCrLf

                ' Budget lines are left-joined to the main, visa and payment chain on year, units
                ' and every code. For each code, the first non-null of ActPayVisa1, ActPayVisa and
                ' ActVisa is used. The WHERE below keeps only lines that matched no main record
                ' (M.acmNo IS NULL).
                If Budget_TmpTableName <> Nothing Then
                    SQL &= Budget_TmpTableName & " B LEFT OUTER JOIN" & vbCrLf
                Else
                    SQL &= "bgtBudget B LEFT OUTER JOIN" & vbCrLf
                End If
                SQL &= "(" & vbCrLf
                SQL &= " ActMain M Join ActVisa V ON M.acmYear=V.acmYear And M.acmNo=V.acmNo" & vbCrLf
                SQL &= " Left OUTER JOIN" & vbCrLf
                SQL &= " (ActPayVisa PV Join ActPay P ON PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv, PV.acmNo) =P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
                SQL &= "  LEFT OUTER JOIN" & vbCrLf
                SQL &= "  ActPayVisa1 PV1 ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
                SQL &= "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
                SQL &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
                SQL &= "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
                SQL &= " )" & vbCrLf
                SQL &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
                SQL &= ")" & vbCrLf
                SQL &= "ON  B.bgtYear=M.acmYear" & vbCrLf
                ' In flow mode without the payment branch, only kind '4' lines can match in this
                ' ON clause.
                If GroupOrder.IndexOf("流") >= 0 AndAlso Not (UserRes1Flag OrElse Kind1Res2_3_11Flag OrElse Kind2Res3_11Flag OrElse Kind3Res11Flag OrElse Kind11Res12Flag) Then SQL &= "AND B.bgtKind='4' " & vbCrLf
                SQL &= "AND B.bgtTeaCode=M.acmTeaCode" & vbCrLf
                SQL &= "AND B.bgtDepCode=ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)" & vbCrLf
                SQL &= "AND B.bgtWorkUnitNo=ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo)" & vbCrLf
                SQL &= "AND B.bgtOutlayYear=ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V.acvOutlayYear)" & vbCrLf
                SQL &= "AND B.bgtPlanCode=ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V.acvPlanCode)" & vbCrLf
                SQL &= "AND B.bgtOutlayCode=ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V.acvOutlayCode)" & vbCrLf
                SQL &= "AND B.bgtBgtSourceCode=ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V.acvBgtSourceCode)" & vbCrLf
                SQL &= "AND B.bgtAccKind=ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V.acvAccKind)" & vbCrLf
                SQL &= "AND B.bgtBizCode=ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V.acvBizCode)" & vbCrLf
                ' Dates are compared as text built as year plus 1911, then zero-padded month and
                ' day in the 'yyyy/MM/dd' pattern; a missing main day counts as 1. These
                ' conditions sit in the ON clause, so they decide which payments count as a match,
                ' not which budget lines are listed.
                If SDate <> Nothing OrElse EDate <> Nothing Then
                    If SDate <> Nothing AndAlso Not SDateChkMarkFlag Then
                        SQL &= "AND B.bgtDate>=@SDate " & vbCrLf
                        SQL &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
                    End If
                    If EDate <> Nothing Then
                        SQL &= "AND B.bgtDate<=@EDate " & vbCrLf
                        SQL &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
                    End If
                    If SDate <> Nothing AndAlso Not SDateChkMarkFlag Then SQL &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
                    If EDate <> Nothing Then SQL &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
                    SQL &= " LEFT OUTER JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
                    If SDate <> Nothing AndAlso Not SDateChkMarkFlag Then SQL &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear) +1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
                    If EDate <> Nothing Then SQL &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear) +1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
                End If
                ' Only lines with a plan or outlay code and a kind other than 1 or 2 become
                ' placeholder rows. The caller's filters apply to them as in the payment branch.
                SQL &= "WHERE M.acmNo IS NULL AND (ISNULL(B.bgtPlanCode,'')<>'' OR ISNULL(B.bgtOutlayCode,'')<>'') AND ISNULL(B.bgtKind,'0') NOT IN ('1','2')" & vbCrLf
                If SDate <> Nothing AndAlso Not SDateChkMarkFlag Then SQL &= "AND B.bgtDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then SQL &= "AND B.bgtDate<=@EDate " & vbCrLf
                If acmYear > 0 Then SQL &= "AND B.bgtYear=@acmYear " & vbCrLf
                If acmTeaCode <> Nothing Then SQL &= "AND ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode " & vbCrLf
                If acvBgtSourceCode <> Nothing Then SQL &= "AND B.bgtBgtSourceCode IN (" & acvBgtSourceCode & ") " & vbCrLf
                If acvAccKind <> Nothing Then SQL &= "AND B.bgtAccKind IN (" & acvAccKind & ") " & vbCrLf
                If acmBgtUnitNo <> Nothing Then SQL &= "AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
                If acmWorkUnitNo <> Nothing Then SQL &= "AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @acmWorkUnitNo " & vbCrLf

                If acvBizCode <> Nothing Then SQL &= "AND B.bgtBizCode LIKE @acvBizCode " & vbCrLf
                If plnPlanCode <> Nothing Then SQL &= "AND B.bgtPlanCode LIKE @plnPlanCode " & vbCrLf
                If oulOutlayCode <> Nothing Then SQL &= "AND B.bgtOutlayCode LIKE @oulOutlayCode " & vbCrLf
                'GetDepPayment used
                If parBgtFilter <> Nothing Then SQL &= parBgtFilter

                '此為過渡時期決算書作法用
                If parBgtKind = "1" Then
                    ' parBgtKind '1' keeps lines whose outlay year is before @acvOutlayYear, and
                    ' '0' keeps the same year. Otherwise the year test follows bUseProjFields.
                    SQL &= " AND B.bgtOutlayYear < ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
                ElseIf parBgtKind = "0" Then
                    SQL &= " AND B.bgtOutlayYear = ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
                Else
                    If bUseProjFields Then
                        SQL &= " AND B.bgtOutlayYear=ISNULL(NULLIF(@acvOutlayYear,0),B.bgtOutlayYear)  " & vbCrLf
                    End If
                End If

                ' Each grouped dimension must be non-empty on a budget-only line, so these lines
                ' never form groups with empty keys. The outlay-year test follows the same
                ' first-of-承計用工 rule as GroupSQL.
                For I = 0 To GroupOrder.Length - 1
                    Select Case GroupOrder(I)
                        Case "版"
                            SQL &= " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                        Case "用"
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then SQL &= " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                            End If
                            SQL &= " AND NULLIF(B.bgtOutlayCode,'') IS NOT NULL "
                        Case "計"
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then SQL &= " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                            End If
                            SQL &= " AND NULLIF(B.bgtPlanCode,'') IS NOT NULL "
                        Case "工"
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then SQL &= " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                            End If
                            SQL &= " AND NULLIF(B.bgtPlanCode,'') IS NOT NULL "

                        Case "承"
                            If GroupOrder.IndexOf("版") < 0 Then
                                If GroupOrder.IndexOfAny("承計用工") >= I Then SQL &= " AND NULLIF(B.bgtOutlayYear,0) IS NOT NULL "
                            End If
                            SQL &= " AND NULLIF(B.bgtBizCode,'') IS NOT NULL "
                        Case "申"
                            SQL &= " AND NULLIF(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') IS NOT NULL "
                        Case "預"
                            SQL &= " AND NULLIF(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') IS NOT NULL "
                        Case "門"
                            SQL &= " AND NULLIF(B.bgtAccKind,'') IS NOT NULL "
                        Case "來"
                            SQL &= " AND NULLIF(B.bgtBgtSourceCode,'') IS NOT NULL "
                        Case "帳"
                            SQL &= " AND NULLIF(B.bgtTeaCode,'') IS NOT NULL "
                        Case "年"
                            SQL &= " AND NULLIF(B.bgtYear,0) IS NOT NULL "
                    End Select
                Next
            End If
            ' This closes EV. The code tables joined next supply the CPA, CP and CU columns used
            ' by GROUP BY, the label and the measures.
            SQL &= ") EV" & vbCrLf
            ' ShowLevelFlag0 1 or 11 joins CPA, CP and then CU. 0 or 10 joins CPA, CU and then CP.
            ' -1 and 9 join no code table; GroupSQL then holds no plan or outlay column, because a
            ' lone 工 has already been renamed to 計.
            Select Case ShowLevelFlag0
                Case 1, 11
                    If GroupOrder.IndexOf("工") >= 0 Then
                        ' CPA joins every plan code that is a prefix of the payment's plan code,
                        ' up to SubPlanLevel. The level used is plnLevelEnd when set, else
                        ' plnLevel.
                        SQL &= "LEFT OUTER JOIN codPlanCode CPA" & vbCrLf
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') LIKE CPA.plnPlanCode+'%'" & vbCrLf
                        SQL &= " AND CPA.codCodeVer=EV.acvOutlayYear" & vbCrLf
                        SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=" & SubPlanLevel & " " & vbCrLf
                    End If

                    SQL &= "LEFT OUTER JOIN codPlanCode CP" & vbCrLf

                    ' With rollup and 計, or with a plnLevel list, CP joins by prefix, so each
                    ' payment row joins every ancestor plan code and is grouped at each level.
                    ' Otherwise only the exact code joins. For example, plan 'A0102' joins 'A',
                    ' 'A01' and 'A0102' when all three exist for that outlay year.
                    If ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("計") >= 0 OrElse plnLevel <> "" Then
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') LIKE CP.plnPlanCode+'%'" & vbCrLf
                    Else
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') = ISNULL(CP.plnPlanCode,'') " & vbCrLf
                    End If
                    SQL &= " AND CP.codCodeVer=EV.acvOutlayYear" & vbCrLf
                    ' With 工, CP rows join only when the CPA row sits exactly at SubPlanLevel and
                    ' the CP level is deeper. Outside flow mode it must be strictly deeper; in
                    ' flow mode the same level is also allowed. So CPA supplies the upper plan
                    ' levels and CP the lower ones.
                    If GroupOrder.IndexOf("工") >= 0 Then
                        SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)=" & SubPlanLevel & " " & vbCrLf
                        If GroupOrder.IndexOf("流") >= 0 Then
                            SQL &= " AND CP.plnLevel>=" & SubPlanLevel & " " & vbCrLf
                            SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=CP.plnLevel " & vbCrLf
                        Else
                            SQL &= " AND CP.plnLevel>" & SubPlanLevel & " " & vbCrLf
                            SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<CP.plnLevel " & vbCrLf
                        End If
                    End If

                    ' CU follows the same prefix-or-exact rule for outlay codes, chosen by 用 or by
                    ' an oulLevel list.
                    SQL &= "LEFT OUTER JOIN codOutlayCode CU" & vbCrLf
                    If ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("用") >= 0 OrElse oulLevel <> "" Then
                        SQL &= " ON  NULLIF(EV.acvOutlayCode,'') LIKE CU.oulOutlayCode+'%'" & vbCrLf
                    Else
                        SQL &= " ON  NULLIF(EV.acvOutlayCode,'') = ISNULL(CU.oulOutlayCode,'') " & vbCrLf
                    End If
                    SQL &= " AND CU.codCodeVer=EV.acvOutlayYear" & vbCrLf

                ' Case 0 joins CU before CP and attaches the exact CPA level test to CU's ON
                ' clause, not CP's.
                Case 0, 10
                    If GroupOrder.IndexOf("工") >= 0 Then
                        SQL &= "LEFT OUTER JOIN codPlanCode CPA" & vbCrLf
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') LIKE CPA.plnPlanCode+'%'" & vbCrLf
                        SQL &= " AND CPA.codCodeVer=EV.acvOutlayYear" & vbCrLf
                        SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=" & SubPlanLevel & " " & vbCrLf
                    End If
                    SQL &= "LEFT OUTER JOIN codOutlayCode CU" & vbCrLf
                    If ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("用") >= 0 OrElse oulLevel <> "" Then
                        SQL &= " ON  NULLIF(EV.acvOutlayCode,'') LIKE CU.oulOutlayCode+'%'" & vbCrLf
                    Else
                        SQL &= " ON  NULLIF(EV.acvOutlayCode,'') = ISNULL(CU.oulOutlayCode,'') " & vbCrLf
                    End If
                    SQL &= " AND CU.codCodeVer=EV.acvOutlayYear" & vbCrLf
                    If GroupOrder.IndexOf("工") >= 0 Then SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)=" & SubPlanLevel & " " & vbCrLf

                    SQL &= "LEFT OUTER JOIN codPlanCode CP" & vbCrLf
                    If ShowLevelFlag > 0 AndAlso GroupOrder.IndexOf("計") >= 0 OrElse plnLevel <> "" Then
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') LIKE CP.plnPlanCode+'%'" & vbCrLf
                    Else
                        SQL &= " ON  NULLIF(EV.acvPlanCode,'') = ISNULL(CP.plnPlanCode,'') " & vbCrLf
                    End If
                    SQL &= " AND CP.codCodeVer=EV.acvOutlayYear" & vbCrLf
                    If GroupOrder.IndexOf("工") >= 0 Then
                        If GroupOrder.IndexOf("流") >= 0 Then
                            SQL &= " AND CP.plnLevel>=" & SubPlanLevel & " " & vbCrLf
                            SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<=CP.plnLevel " & vbCrLf
                        Else
                            SQL &= " AND CP.plnLevel>" & SubPlanLevel & " " & vbCrLf
                            SQL &= " AND ISNULL(CPA.plnLevelEnd,CPA.plnLevel)<CP.plnLevel " & vbCrLf
                        End If
                    End If
            End Select

            ' Budget_Having starts as Nothing, which the '<> ""' tests treat as empty until the
            ' first fragment is added.
            Dim Budget_Having As String
            ' With rollup, ROLLUP adds a subtotal row for each leading part of GroupSQL. Without
            ' 總, the grand total is removed by requiring the first grouping column not to be
            ' rolled up. For example, 'acvAccKind,acvOutlayYear' gives 'GROUPING(acvAccKind) = 0'.
            If GroupSQL <> Nothing Then
                SQL &= vbCrLf & " GROUP BY " & GroupSQL & vbCrLf
                If ShowLevelFlag > 0 Then
                    SQL &= " WITH ROLLUP " & vbCrLf
                    If GroupOrder.IndexOf("總") < 0 Then
                        If Budget_Having <> "" Then Budget_Having &= " AND "
                        If GroupSQL.IndexOf(",") > 0 Then
                            Budget_Having &= " GROUPING(" & GroupSQL.Substring(0, GroupSQL.IndexOf(",")) & ") = 0 " & vbCrLf
                        Else
                            Budget_Having &= " GROUPING(" & GroupSQL & ") = 0 " & vbCrLf
                        End If
                    End If
                End If
                ' These counters record the highest requested levels: SubPlanLevel2 for CPA,
                ' SubPlanLevel1 for CP and OutlayLevel for CU. The SQL1 to SQL3 tests below use
                ' them.
                Dim SubPlanLevel1 As Integer = 0
                Dim SubPlanLevel2 As Integer = 0
                Dim OutlayLevel As Integer = 0
                Dim SubLevel As Integer
                ' oulLevel is a comma list of outlay levels to show. A group passes when a
                ' requested level lies between the lowest oulLevel and the highest oulLevelEnd
                ' (else oulLevel) of its CU rows. For example, '1,3' gives two OR-ed BETWEEN tests
                ' and OutlayLevel 3. Case 1 also passes rows with a rolled-up or unmatched outlay
                ' code. Case 0 passes rows with a matched plan code and, with 工, rows with a
                ' rolled-up or unmatched outlay code.
                If oulLevel <> Nothing AndAlso ShowLevelFlag0 >= 0 AndAlso ShowLevelFlag0 <> 9 Then
                    If Budget_Having <> "" Then Budget_Having &= " AND " & vbCrLf
                    Select Case ShowLevelFlag0
                        Case 1
                            Budget_Having &= "     ( GROUPING(CU.oulOutlayCode)=1 OR MAX(CU.oulOutlayCode) IS NULL " & vbCrLf
                            Budget_Having &= "       OR ("
                        Case 0
                            Budget_Having &= "     ( (GROUPING(CP.plnPlanCode)=0 AND MAX(CP.plnPlanCode) IS NOT NULL) " & vbCrLf
                            If GroupOrder.IndexOf("工") >= 0 Then Budget_Having &= "       OR (GROUPING(CU.oulOutlayCode)=1 OR MAX(CU.oulOutlayCode) IS NULL) " & vbCrLf
                            Budget_Having &= "       OR ("
                        Case Else
                            Budget_Having &= "     (("
                    End Select
                    Dim OutlayLeveArr() As String = oulLevel.Split(",")
                    For I = 0 To OutlayLeveArr.Length - 1
                        If I > 0 Then Budget_Having &= "          OR "
                        SubLevel = atoi(OutlayLeveArr(I))
                        If OutlayLevel < SubLevel Then OutlayLevel = SubLevel
                        Budget_Having &= " (" & SubLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) " & vbCrLf
                    Next
                    Budget_Having &= "     ) ) " & vbCrLf & vbCrLf
                End If
                ' plnLevel works the same way for plan codes. With 工, the levels are tested on CPA
                ' first, and SubPlanLevel2 keeps the highest level at or below SubPlanLevel. The
                ' CP test then keeps the highest level above it in SubPlanLevel1. For example,
                ' SubPlanLevel 3 and plnLevel '2,4,5' give SubPlanLevel2 2 and SubPlanLevel1 5.
                If plnLevel <> Nothing AndAlso ShowLevelFlag0 >= 0 AndAlso ShowLevelFlag0 <> 9 Then
                    Dim PlanLevelArr() As String = plnLevel.Split(",")
                    If GroupOrder.IndexOf("工") >= 0 Then
                        If Budget_Having <> "" Then Budget_Having &= " AND " & vbCrLf
                        Budget_Having &= "     (( "
                        For I = 0 To PlanLevelArr.Length - 1
                            If I > 0 Then Budget_Having &= "        OR "
                            SubLevel = atoi(PlanLevelArr(I))
                            If SubPlanLevel2 < SubLevel AndAlso SubLevel <= SubPlanLevel Then SubPlanLevel2 = SubLevel
                            Budget_Having &= " (" & SubLevel & " BETWEEN MIN(CPA.plnLevel) AND MAX(ISNULL(CPA.plnLevelEnd,CPA.plnLevel))) " & vbCrLf
                        Next
                        Budget_Having &= "     )) " & vbCrLf
                    End If

                    If Budget_Having <> "" Then Budget_Having &= " AND " & vbCrLf
                    Budget_Having &= "     (( "
                    For I = 0 To PlanLevelArr.Length - 1
                        If I > 0 Then Budget_Having &= "        OR "
                        SubLevel = atoi(PlanLevelArr(I))
                        If SubPlanLevel1 < SubLevel AndAlso SubLevel > SubPlanLevel Then SubPlanLevel1 = SubLevel
                        Budget_Having &= " (" & SubLevel & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) " & vbCrLf

                    Next
                    ' Case 1 also passes rows with a matched, non-rolled-up outlay code at
                    ' OutlayLevel. Case 0 requires the outlay level when OutlayLevel is set, and
                    ' also passes rows with a rolled-up or unmatched plan code. Each branch closes
                    ' the two parentheses opened by '(( '.
                    Select Case ShowLevelFlag0
                        Case 1
                            Budget_Having &= "      )"
                            Budget_Having &= " OR (GROUPING(CU.oulOutlayCode)=0 AND MAX(CU.oulOutlayCode) IS NOT NULL AND (" & OutlayLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) )" & vbCrLf
                            Budget_Having &= "     )" & vbCrLf & vbCrLf
                        Case 0
                            If OutlayLevel > 0 Then
                                Budget_Having &= "      ) AND (" & OutlayLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel )) " & vbCrLf & vbCrLf
                            End If
                            Budget_Having &= "      ) OR (GROUPING(CP.plnPlanCode)=1 OR MAX(CP.plnPlanCode) IS NULL) "
                            Budget_Having &= "     )" & vbCrLf & vbCrLf
                        Case Else
                            Budget_Having &= "      )" & vbCrLf
                            Budget_Having &= "     )" & vbCrLf & vbCrLf
                    End Select
                Else
                    ' ' 1=1 ' gives the later ' AND ...' fragments something to attach to when no
                    ' level list produced text.
                    If String.IsNullOrEmpty(Budget_Having) Then Budget_Having &= " 1=1 "
                End If

                ' SQL1 to SQL3 limit how deeper columns break out under a 工, 計 or 用 column. A row
                ' is kept when that column sits at the chosen level, or when every later column is
                ' rolled up. Without a level list, the level is SubPlanLevel for 工 and the
                ' payment's own code for 計 and 用. Intermediate code levels therefore show only
                ' their subtotal.
                If ShowLevelFlag > 0 Then
                    If GroupOrder.IndexOf("流") < 0 Then
                        If SQL1 <> "" Then
                            If SubPlanLevel2 > 0 Then
                                Budget_Having &= vbCrLf & " AND ( (" & SubPlanLevel2 & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) "
                            Else
                                Budget_Having &= vbCrLf & " AND ( MAX(ISNULL(CPA.plnLevelEnd,CPA.plnLevel))=" & SubPlanLevel
                            End If
                            Budget_Having &= " OR (" & SQL1 & "))" & vbCrLf
                        End If
                    End If
                    If SQL2 <> "" Then
                        If SubPlanLevel1 > 0 Then
                            Budget_Having &= vbCrLf & " AND ( (" & SubPlanLevel1 & " BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) "
                        Else
                            Budget_Having &= vbCrLf & " AND ( MAX(EV.acvPlanCode)=MAX(CP.plnPlanCode) "
                        End If
                        Budget_Having &= " OR (" & SQL2 & "))" & vbCrLf
                    End If
                    If SQL3 <> "" Then
                        If OutlayLevel > 0 Then
                            Budget_Having &= vbCrLf & " AND ( (" & OutlayLevel & " BETWEEN Min(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) "
                        Else
                            Budget_Having &= vbCrLf & " AND ( MAX(EV.acvOutlayCode)=MAX(CU.oulOutlayCode) "
                        End If
                        Budget_Having &= " OR (" & SQL3 & "))" & vbCrLf
                    End If

                    ' A row whose plan or outlay code found no code-table row (NULL) is dropped
                    ' unless that column is rolled up. The test is made only when plan is grouped
                    ' without outlay, or outlay without plan.
                    If GroupOrder.IndexOfAny("工計") >= 0 Then
                        If GroupOrder.IndexOf("用") < 0 Then
                            If GroupOrder.IndexOf("工") >= 0 Then
                                Budget_Having &= vbCrLf & " AND (GROUPING(CPA.plnPlanCode)=1 OR CPA.plnPlanCode IS NOT NULL) " & vbCrLf
                            End If
                            If GroupOrder.IndexOf("計") >= 0 Then
                                Budget_Having &= vbCrLf & " AND (GROUPING(CP.plnPlanCode)=1 OR CP.plnPlanCode IS NOT NULL) " & vbCrLf
                            End If

                        End If
                    ElseIf GroupOrder.IndexOf("用") >= 0 Then
                        Budget_Having &= vbCrLf & " AND (GROUPING(ouloutlayCode)=1 OR oulOutlayCode IS NOT NULL) " & vbCrLf
                    End If

                    ' With both 承 and 辦, rows where the business code is kept but the next column
                    ' is rolled up are removed. The next column is found by cutting GroupSQL after
                    ' ',acvBizCode' and splitting. For example, '...,acvBizCode,CP.plnPlanCode'
                    ' yields 'CP.plnPlanCode', while a trailing acvBizCode yields '' and adds
                    ' nothing.
                    If GroupOrder.IndexOf("承") >= 0 AndAlso GroupOrder.IndexOf("辦") >= 0 Then
                        Dim SubGroupSQL2 As String
                        SubGroupSQL2 = GroupSQL.Substring(GroupSQL.IndexOf(",acvBizCode") + 11) & ","
                        SubGroupSQL2 = SubGroupSQL2.Split(",")(1)
                        If SubGroupSQL2 <> Nothing Then
                            Budget_Having &= vbCrLf & " And (Not(Grouping(acvBizCode)=0 And Grouping(" & SubGroupSQL2 & ")=1))      " & vbCrLf
                        End If
                    End If

                    ' In flow mode, rows are removed when account kind and outlay year (and CPA
                    ' under 工) are grouped while both plan and outlay are rolled up.
                    If GroupOrder.IndexOf("流") >= 0 Then
                        Budget_Having &= " And Not ( " & vbCrLf & "     Grouping(acvAcckind)=0 And  Grouping( acvOutlayYear)=0 " & vbCrLf
                        If GroupOrder.IndexOf("工") >= 0 Then Budget_Having &= " And Grouping(CPA.plnPlanCode)=0 " & vbCrLf
                        Budget_Having &= " And Grouping(CP.plnPlanCode)=1 And Grouping(oulOutlayCode)=1) " & vbCrLf
                    End If
                End If

                ' The ProjectNewField test is attached only with rollup. It keeps a row when the
                ' outlay year is rolled up or at least one grouped project code is non-empty.
                If Budget_Having <> "" Then
                    SQL &= "HAVING " & Budget_Having
                    If ProjectNewField <> "" AndAlso ShowLevelFlag > 0 Then SQL &= " AND (GROUPING(acvOutlayYear)=1 " & ProjectNewField & "     )" & vbCrLf
                Else
                    If ProjectNewField <> "" AndAlso ShowLevelFlag > 0 Then SQL &= "HAVING (GROUPING(acvOutlayYear)=1 " & ProjectNewField & "     )" & vbCrLf
                End If


                ' With a replacing SelectField, only a GroupFilter starting with ORDER BY is
                ' appended. The wrapping derived table is opened only in the computed-column path.
                If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
                    If GroupFilter <> Nothing Then If LTrim(GroupFilter) <> "" Then If InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 1 Then SQL &= " " & GroupFilter

                Else
                    ' A GroupFilter starting with 'ORDER BY' is appended as given. Any other
                    ' non-blank text closes the derived table opened for it and becomes its WHERE,
                    ' so it may use output aliases such as 項目 or 實支數.
                    If GroupFilter <> Nothing Then
                        If LTrim(GroupFilter) <> "" Then
                            If InStr(LTrim(GroupFilter), "ORDER BY ", CompareMethod.Text) = 1 Then
                                SQL &= " " & GroupFilter
                            Else
                                SQL &= ") EV WHERE " & GroupFilter
                            End If
                        ElseIf TopCnt > 0 OrElse GroupOrder.IndexOf("工") >= 0 Then
                            ' A blank filter on a wrapped query orders the inner rows by
                            ' SubGroupSQL. The outer rows are then ordered by GroupSQL, rewritten
                            ' to the CPA_plnPlanCode, plnPlanCode and oulOutlayCode names with
                            ' empty codes mapped to 'zzzzzz', so they sort after real codes.
                            If GroupSQL.Length <> 0 Then SQL &= " ORDER BY " & SubGroupSQL
                            SQL &= ") EV " & vbCrLf
                            SQL &= " ORDER BY " & GroupSQL.Replace("CPA.plnPlanCode", "(CASE WHEN CPA_plnPlanCode='' THEN 'zzzzzz' ELSE CPA_plnPlanCode END)").Replace("CP.plnPlanCode", "(CASE WHEN plnPlanCode='' THEN 'zzzzzz' ELSE plnPlanCode END)").Replace("oulOutlayCode", "(CASE WHEN oulOutlayCode='' THEN 'zzzzzz' ELSE oulOutlayCode END)")
                        End If

                    Else
                        ' Without a GroupFilter, SubGroupSQL orders the statement directly. When
                        ' the query is wrapped, the inner TOP permits that ORDER BY, and the outer
                        ' ORDER BY decides the final order.
                        If GroupSQL.Length <> 0 Then SQL &= " ORDER BY " & SubGroupSQL
                        If TopCnt > 0 OrElse GroupOrder.IndexOf("工") >= 0 Then
                            SQL &= ") EV " & vbCrLf
                            SQL &= " ORDER BY " & GroupSQL.Replace("CPA.plnPlanCode", "(CASE WHEN CPA_plnPlanCode='' THEN 'zzzzzz' ELSE CPA_plnPlanCode END)").Replace("CP.plnPlanCode", "(CASE WHEN plnPlanCode='' THEN 'zzzzzz' ELSE plnPlanCode END)").Replace("oulOutlayCode", "(CASE WHEN oulOutlayCode='' THEN 'zzzzzz' ELSE oulOutlayCode END)")
                        End If
                    End If
                End If
            End If


            ' Only an owning call runs the query. CommandTimeOut from appSettings is passed on,
            ' and -1 is passed when the setting is missing, empty or 0. Conn may be the connection
            ' opened for the temporary budget table, so the query runs where that table was
            ' created.
            If NewParams Then
                Dim CmdTimeOut As Integer = IIf(Val(If(ConfigurationSettings.AppSettings("CommandTimeOut"), "")) = 0, -1, Val(If(ConfigurationSettings.AppSettings("CommandTimeOut"), "")))
                Return GetDbTable(SQL, Params, Conn, Nothing, CmdTimeOut)
            End If
        End Function

End Class
