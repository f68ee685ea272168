Imports System.Data.SqlClient

''' <summary>
''' Holds shared routines that build budget queries over bgtBudget, return budget rows, and decide
''' whether a new amount goes over a budget. The over-budget checks return either "OK" or a string
''' that starts with "0;" followed by a message.
''' </summary>
Public Class BudgetDAT
    ''' <summary>
    ''' Builds a SELECT statement on bgtBudget with alias A. Lookup tables are joined only when the
    ''' select list names their alias. The caller's filter and ordering text go after a fixed "where
    ''' 1=1".
    ''' </summary>
    Public Shared Function GetBudgetSql(Optional ByVal parField As String = Nothing, _
                                   Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing) As String
        Dim sqlTxt As String

        ' In VB, comparing a string with Nothing by <> treats Nothing and "" as equal. So an empty
        ' field list also falls back to "Select A.* ".
        If parField <> Nothing Then
            sqlTxt = parField
        Else
            sqlTxt = "Select A.* "
        End If
        ' Every join below keys on columns of alias A, so the select list and any filter text must
        ' use A for budget columns.
        sqlTxt += "FROM  bgtBudget A "

        ' The joins are chosen by plain substring tests on the select list. For example, a list
        ' containing "BO.orgName" also passes the "O." test below and gets the outlay-code join.
        If Not parField Is Nothing Then
            ' IndexOf returns -1 when the text is absent and 0 when it is the first character. The
            ' "> 0" test therefore needs the alias to appear after the start, which holds for
            ' lists that begin with " SELECT".
            If parField.IndexOf("D.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codDepartName D ON A.bgtDepCode = D.dptCode "
            End If
            If parField.IndexOf("P.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codPlanCode P ON A.bgtOutlayYear = P.codCodeVer AND A.bgtPlanCode = P.plnPlanCode "
            End If
            If parField.IndexOf("O.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codOutlayCode O ON O.oulOutlayCode = A.bgtOutlayCode AND O.codCodeVer = A.bgtOutlayYear"
            End If
            If parField.IndexOf("D1.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codDepartName D1 ON A.bgtWorkUnitNo = D1.dptCode "
            End If
            If parField.IndexOf("BO.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codBgtOrigin BO ON A.bgtBgtSourceCode = BO.orgCode  "
            End If
            If parField.IndexOf("AK.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codAccKindName AK ON A.bgtAccKind = AK.accKind "
            End If
            If parField.IndexOf("BZ.") > 0 Then
                sqlTxt += " LEFT OUTER JOIN codBizName BZ ON A.bgtBizCode = BZ.BizCode And A.bgtOutlayYear = BZ.codCodeVer"
            End If
            ' This is an inner join, unlike the others. Budget rows with no bgtMonth row drop out,
            ' and a budget with several months yields one row per month.
            If parField.IndexOf("M.") > 0 Then
                sqlTxt += " Inner Join bgtMonth M on M.bgtYear=A.bgtYear  and M.bgtNo=A.bgtNo "
            End If
        End If
        ' The constant true condition lets every filter fragment start with " and" whatever else
        ' is present.
        sqlTxt &= " where 1=1 "
        ' The filter text is appended as is, so it must begin with its own " and". The same <> ""
        ' comparison skips both Nothing and empty text.
        If parWhereTxt <> "" Then
            sqlTxt += parWhereTxt
        End If
        ' The order text is appended directly after the filters, so it must carry its own "Order
        ' by" keyword.
        If parOrderTxt <> "" Then
            sqlTxt += parOrderTxt
        End If
        Return sqlTxt

    End Function

    ''' <summary>
    ''' Picks a column set by parFlag, builds filters from the other arguments, and runs the query
    ''' from GetBudgetSql. For flags 1, 4, 5 and 6 it also sets the ordering. Any other flag leaves
    ''' the column list Nothing, so GetBudgetSql uses "Select A.* ".
    ''' </summary>
    Public Shared Function GetBudgetDT(Optional ByVal parFlag As String = Nothing, _
                                    Optional ByVal parBudgetNo As String = Nothing, _
                                    Optional ByVal parYear As String = Nothing, _
                                    Optional ByVal parPlanCode As String = Nothing, _
                                    Optional ByVal parSearchTxt As String = Nothing, _
                                    Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' A missing or empty year defaults to ToolsFun.WebDateFun.GetWorkCYear, so a year filter
        ' is added below whenever that call returns a non-empty value.
        If parYear = Nothing Then
            parYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        Dim firstText, lastText As String
        ' Flag "1" selects the full detail row with names from the department, plan, outlay,
        ' work-unit, source, account-kind and business joins. Nullable amounts are turned into 0
        ' and the pass flag into '0'.
        If parFlag = "1" Then
            firstText = " SELECT A.bgtNo, A.bgtYear, D.dptName AS DepName, P.plnPlanName AS PlanName, O.oulOutlayName AS OulName , IsNull(A.bgtMoney,0) as bgtMoney, " & _
                        "A.bgtDate, A.bgtMemo, isnull(A.PassFlag, '0') as PassFlag, A.bgtDepCode , A.bgtPlanCode, A.bgtOutlayYear , A.bgtOutlayCode, " & _
                        "A.bgtKind , isnull( A.bgtIndepFlag,0) as bgtIndepFlag  , " & _
                        "A.bgtWorkUnitNo, D1.dptName as WorkDepName, A.bgtBgtSourceCode, BO.orgName, A.bgtAccKind, AK.accKindName , " & _
                        "A.bgtBizCode, BZ.BizName, A.bgtKindSet " & vbCrLf & _
                        ", A.bgtCutMoney, A.bgtSavingMoney, bgtFreezeMoney" & vbCrLf
            ' A caller's ordering replaces the default, newest date then highest number.
            If parOrderTxt <> Nothing Then
                lastText = parOrderTxt
            Else
                lastText = " Order by bgtDate Desc, bgtNo Desc"
            End If
        ElseIf parFlag = "2" Then

            ' Flag "2" selects monthly rows. The "M." in the list triggers the inner join on
            ' bgtMonth, and no ordering is set.
            firstText = " SELECT M.bgtYear, M.bgtNo, M.bgtmMonth, isnull(M.bgtmMoney,0) as bgtmMoney  "

        ElseIf parFlag = "3" Then

            ' Flag "3" uses DISTINCT without bgtNo, so rows that differ only in their number
            ' collapse into one, and no ordering is set.
            firstText = " SELECT distinct  A.bgtYear, D.dptName AS DepName, P.plnPlanName AS PlanName, isnull(A.bgtMoney,0) as bgtMoney, " & _
                        "A.bgtMemo, isnull(A.PassFlag, '0') as PassFlag, A.bgtDepCode, A.bgtPlanCode, A.bgtOutlayYear ,  A.bgtKind , isnull( A.bgtIndepFlag,0) as bgtIndepFlag  "

        ElseIf parFlag = "4" Then

            ' Flags "4" to "6" return distinct lookup lists of department, outlay code or plan
            ' code, each ordered by its code.
            firstText = " SELECT distinct D.dptName AS DepName, A.bgtDepCode "
            lastText = " Order by A.bgtDepCode "

        ElseIf parFlag = "5" Then

            firstText = " SELECT distinct O.oulOutlayName as oulName , A.bgtOutlayYear , A.bgtOutlayCode  "
            lastText = " Order by A.bgtOutlayCode  "

        ElseIf parFlag = "6" Then

            firstText = " SELECT distinct P.plnPlanName AS PlanName , A.bgtOutlayYear , A.bgtPlanCode  "
            lastText = " Order by A.bgtPlanCode  "

        End If

        ' paramText starts as Nothing. VB's &= treats that as empty, and if no filter applies it
        ' stays Nothing and GetBudgetSql adds no filter.
        Dim paramText As String
        If parPlanCode <> Nothing Then
            ' A plan code of the form "year:code" filters both columns, e.g. "112:A01" gives
            ' bgtOutlayYear '112' and bgtPlancode 'A01'. A leading colon (index 0) fails the test,
            ' and the whole string is then used as the code.
            If parPlanCode.IndexOf(":") > 0 Then
                paramText &= " and A.bgtOutlayYear ='" & Replace(parPlanCode.Split(":")(0), "'", "''") & "' "
                paramText &= " and A.bgtPlancode ='" & Replace(parPlanCode.Split(":")(1), "'", "''") & "' "
            Else
                paramText &= " and A.bgtPlancode ='" & Replace(parPlanCode, "'", "''") & "' "
            End If
        End If
        If parBudgetNo <> Nothing Then
            ' Single quotes are doubled so the value stays inside its SQL string literal.
            paramText &= " and  A.bgtNo ='" & Replace(parBudgetNo, "'", "''") & "'  "
        End If
        If parYear <> Nothing Then
            ' Val reads the leading digits only, so "113" and "113x" both give 113, and text with
            ' no digits gives 0.
            paramText &= " and A.bgtYear =" & Val(parYear) & "  "
        End If
        ' The search text is appended verbatim after the built filters and must start with its own
        ' " and".
        If Not parSearchTxt Is Nothing Then
            paramText &= parSearchTxt
        End If
        ' firstText is reused to hold the finished statement before it runs.
        firstText = GetBudgetSql(firstText, paramText, lastText)
        Return SqlDbHelper.GetDbTable(firstText, Nothing, Nothing, Nothing, -1)

    End Function
    ''' <summary>
    ''' Checks whether adding parMoney to the spending already signed keeps within the total budget
    ''' or, failing that, within the amount allocated so far. The totals come from row 0 of
    ''' ReportFun.GetPayGroupDT. With parCheckMonth set, the answer can also report that budgets
    ''' with monthly rows exist but nothing has been allocated yet.
    ''' </summary>
    Public Shared Function CheckOverBudget(Optional ByVal parBDate As String = Nothing, _
                                      Optional ByVal parEDate As String = Nothing, _
                                      Optional ByVal parBMonth As Integer = -1, _
                                      Optional ByVal parEMonth As Integer = -1, _
                                      Optional ByVal parAcmYear As Integer = 0, _
                                      Optional ByVal parTeamCode As String = Nothing, _
                                      Optional ByVal parPlanCode As String = Nothing, _
                                      Optional ByVal parOulYear As Integer = 0, _
                                      Optional ByVal parOulCode As String = Nothing, _
                                      Optional ByVal parBizCode As String = Nothing, _
                                      Optional ByVal parBgtSource As String = Nothing, _
                                      Optional ByVal parAccKind As String = Nothing, _
                                      Optional ByVal parBgtDepCode As String = Nothing, _
                                      Optional ByVal parWorkDepCode As String = Nothing, _
                                      Optional ByVal parMoney As Double = 0, _
                                      Optional ByVal parGetUpLevel As Boolean = True, _
                                      Optional ByVal parCheckMonth As Boolean = False, _
                                      Optional ByVal parCn As SqlConnection = Nothing, _
                                      Optional ByVal PayDetailTmpTableName1 As String = Nothing) As String

        Dim reSult As String
        Dim DT As DataTable
        Dim bgtsource As String = parBgtSource
        Dim AccKind As String = parAccKind
        Dim lboPlan As String

        If parPlanCode <> Nothing Then
            lboPlan = DB.IxreVio.DAT.BudgetDAT.GetMonthBudgetPlan(parAcmYear, parPlanCode, parAccKind, parBgtSource)
        End If

        ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, Nothing, parOulYear, parBgtSource, parAccKind, _
                                parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)

        ' Only the first row of the returned table is read below. A table with no rows makes
        ' Rows(0) throw.
        DT = ReportFun.GetPayGroupDT(Nothing, parEDate, parBDate, parAcmYear, Nothing, parOulYear, _
                                     parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                     Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, parEMonth, parBMonth, Nothing, _
                                     True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                     PayDetailTmpTableName1, parCn, Nothing, False, Nothing, Nothing, "1")

        ' The budget amount column is read as text holding at least three semicolon-separated
        ' numbers. Fewer parts make the split indexes throw.
        Dim orgMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(0))
        Dim OtMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(1))
        Dim IndepMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(2))
        ' Appending "" turns a DBNull value into an empty string, which Val reads as 0.
        Dim signMoney As Double = Val(DT.Rows(0)("會簽數") & "")
        ' Total budget is the sum of the three parts, e.g. "1000;200;50" gives 1250.
        Dim totMon As Double = Val(DT.Rows(0)("預算金額").split(";")(0)) + Val(DT.Rows(0)("預算金額").split(";")(1)) + Val(DT.Rows(0)("預算金額").split(";")(2))
        ' Headroom is the total minus the signed amount plus parMoney, e.g. 1250 - 1400 + 0 =
        ' -150. A negative value counts as over budget. parMoney passes through a text round trip
        ' with commas stripped before Val reads it.
        Dim ad_overBgt As Double = totMon - Val(DT.Rows(0)("會簽數") & "") + Val(Replace(parMoney, ",", ""))

        If ad_overBgt < 0 Then '超出計算
            If Val(DT.Rows(0)("累計分配數") & "") > 0 Then '有分配數了。
                ' When an allocation exists, the same headroom test is repeated against the
                ' cumulative allocation instead of the total, e.g. 1000 - 1400 + 0 = -400.
                Dim ad_checkOverMon As Double = Val(DT.Rows(0)("累計分配數") & "") - Val(DT.Rows(0)("會簽數") & "") + parMoney

                If ad_checkOverMon < 0 Then '超出累計分配數
                    ' The "#,0" format keeps the minus sign and groups thousands, e.g. -1500 shows
                    ' as "-1,500".
                    reSult = "0;超出累計分配數 (" & Format(ad_checkOverMon, "#,0") & ") 元"
                Else
                    reSult = "OK" '尚未超出累計分配數
                End If

            Else  '沒曾分配總預算過

                ' With no allocation yet, a count above 0 from CheckBgtMonth means monthly budget
                ' rows exist, so the message reports that nothing was allocated before this month
                ' rather than an overrun.
                If parCheckMonth = True Then
                    If BudgetDAT.CheckBgtMonth(parAcmYear, Nothing, parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                        reSult = "0;累計分配數在本月以前尚未分配。"
                    Else
                        reSult = "0;超出總預算 (" & Format(ad_overBgt, "#,0") & ") 元"
                    End If
                Else
                    reSult = "0;超出總預算 (" & Format(ad_overBgt, "#,0") & ") 元"
                End If

            End If

        Else
            '沒有超出計算

            If Val(DT.Rows(0)("累計分配數") & "") = 0 Then
                ' Within the total, only a zero allocation combined with parCheckMonth can still
                ' fail, through the same monthly-row count. A negative allocation falls to "OK".
                If parCheckMonth = True Then
                    If BudgetDAT.CheckBgtMonth(parAcmYear, Nothing, parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                        reSult = "0;累計分配數在本月以前尚未分配。"
                    Else
                        reSult = "OK"
                    End If
                Else
                    reSult = "OK"
                End If
            Else
                reSult = "OK"
            End If
        End If

        DT = Nothing

        ' Both branches return the same value.
        If reSult = "OK" Then
            Return "OK"
        Else
            Return reSult
        End If
    End Function

    ''' <summary>
    ''' Does the same checks as CheckOverBudget, but passes no connection or temporary table name to
    ''' GetPayGroupDT.
    ''' </summary>
    Public Shared Function CheckOverBudgetV1(Optional ByVal parBDate As String = Nothing, _
                                     Optional ByVal parEDate As String = Nothing, _
                                     Optional ByVal parBMonth As Integer = -1, _
                                     Optional ByVal parEMonth As Integer = -1, _
                                     Optional ByVal parAcmYear As Integer = 0, _
                                     Optional ByVal parTeamCode As String = Nothing, _
                                     Optional ByVal parPlanCode As String = Nothing, _
                                     Optional ByVal parOulYear As Integer = 0, _
                                     Optional ByVal parOulCode As String = Nothing, _
                                     Optional ByVal parBizCode As String = Nothing, _
                                     Optional ByVal parBgtSource As String = Nothing, _
                                     Optional ByVal parAccKind As String = Nothing, _
                                     Optional ByVal parBgtDepCode As String = Nothing, _
                                     Optional ByVal parWorkDepCode As String = Nothing, _
                                     Optional ByVal parMoney As Double = 0, _
                                     Optional ByVal parGetUpLevel As Boolean = True, _
                                     Optional ByVal parCheckMonth As Boolean = False) As String

        Dim reSult As String
        Dim DT As DataTable

        ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, Nothing, parOulYear, parBgtSource, parAccKind, _
                                parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)

        DT = ReportFun.GetPayGroupDT(Nothing, parEDate, parBDate, parAcmYear, Nothing, parOulYear, _
                                     parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                     Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, parEMonth, parBMonth, Nothing, _
                                     True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                     Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

        Dim orgMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(0))
        Dim OtMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(1))
        Dim IndepMoney As Double = Val(DT.Rows(0)("預算金額").split(";")(2))
        Dim signMoney As Double = Val(DT.Rows(0)("會簽數") & "")
        Dim totMon As Double = Val(DT.Rows(0)("預算金額").split(";")(0)) + Val(DT.Rows(0)("預算金額").split(";")(1)) + Val(DT.Rows(0)("預算金額").split(";")(2))
        Dim ad_overBgt As Double = totMon - Val(DT.Rows(0)("會簽數") & "") + Val(Replace(parMoney, ",", ""))

        If ad_overBgt < 0 Then '超出計算
            If Val(DT.Rows(0)("累計分配數") & "") > 0 Then '有分配數了。
                Dim ad_checkOverMon As Double = Val(DT.Rows(0)("累計分配數") & "") - Val(DT.Rows(0)("會簽數") & "") + parMoney

                If ad_checkOverMon < 0 Then '超出累計分配數
                    reSult = "0;超出累計分配數 (" & Format(ad_checkOverMon, "#,0") & ") 元"
                Else
                    reSult = "OK" '尚未超出累計分配數
                End If

            Else  '沒曾分配總預算過

                If parCheckMonth = True Then
                    If BudgetDAT.CheckBgtMonth(parAcmYear, Nothing, parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                        reSult = "0;累計分配數在本月以前尚未分配。"
                    Else
                        reSult = "0;超出總預算 (" & Format(ad_overBgt, "#,0") & ") 元"
                    End If
                Else
                    reSult = "0;超出總預算 (" & Format(ad_overBgt, "#,0") & ") 元"
                End If

            End If

        Else
            '沒有超出計算

            If Val(DT.Rows(0)("累計分配數") & "") > 0 Then
                reSult = "OK"
            Else
                ' Unlike CheckOverBudget, any allocation that is not above 0, including a negative
                ' one, goes through the monthly-row check here.
                If parCheckMonth = True Then
                    If BudgetDAT.CheckBgtMonth(parAcmYear, Nothing, parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                        reSult = "0;累計分配數在本月以前尚未分配。"
                    Else
                        reSult = "OK"
                    End If
                Else
                    reSult = "OK"
                End If
            End If
            DT = Nothing
        End If
        Return reSult
    End Function

    ''' <summary>
    ''' Makes the total and allocation checks without the monthly-row check. Unlike the other two,
    ''' it forwards parTeamCode to GetPayGroupDT. Each branch returns at once.
    ''' </summary>
    Public Shared Function CheckOverBudgetSelf(Optional ByVal parBDate As String = Nothing, _
                                     Optional ByVal parEDate As String = Nothing, _
                                     Optional ByVal parBMonth As Integer = -1, _
                                     Optional ByVal parEMonth As Integer = -1, _
                                     Optional ByVal parAcmYear As Integer = 0, _
                                     Optional ByVal parTeamCode As String = Nothing, _
                                     Optional ByVal parPlanCode As String = Nothing, _
                                     Optional ByVal parOulYear As Integer = 0, _
                                     Optional ByVal parOulCode As String = Nothing, _
                                     Optional ByVal parBizCode As String = Nothing, _
                                     Optional ByVal parBgtSource As String = Nothing, _
                                     Optional ByVal parAccKind As String = Nothing, _
                                     Optional ByVal parBgtDepCode As String = Nothing, _
                                     Optional ByVal parWorkDepCode As String = Nothing, _
                                     Optional ByVal parMoney As Double = 0) As String

        Dim DT As DataTable

        ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, Nothing, parOulYear, parBgtSource, parAccKind, _
                                parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)

        ' The result is read the same way as in CheckOverBudget: row 0, the three-part budget
        ' amount, the signed amount and the cumulative allocation.
        DT = ReportFun.GetPayGroupDT(Nothing, parEDate, parBDate, parAcmYear, parTeamCode, parOulYear, _
                                     parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                     Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, parEMonth, parBMonth, Nothing, _
                                     True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                     Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

        Dim totMon As Double = Val(DT.Rows(0)("預算金額").split(";")(0)) + Val(DT.Rows(0)("預算金額").split(";")(1)) + Val(DT.Rows(0)("預算金額").split(";")(2))
        Dim ad_overBgt As Double = totMon - Val(DT.Rows(0)("會簽數") & "") + Val(Replace(parMoney, ",", ""))

        If ad_overBgt < 0 Then

            If Val(DT.Rows(0)("累計分配數") & "") > 0 Then

                Dim ad_checkOverMon As Double = Val(DT.Rows(0)("累計分配數") & "") - Val(DT.Rows(0)("會簽數") & "") + parMoney

                If ad_checkOverMon < 0 Then '超出累計分配數
                    Return "0;超出累計分配數 (" & Format(ad_checkOverMon, "#,0") & ") 元"
                Else
                    Return "OK" '尚未超出累計分配數
                End If
            Else  '沒曾分配總預算過
                ' With no allocation, any overrun is reported against the total budget.
                Return "0;超出總預算 (" & Format(ad_overBgt, "#,0") & ") 元"
            End If
        Else
            Return "OK"
        End If


    End Function

    ''' <summary>
    ''' Counts the bgtMonth rows joined to budgets that match the given filters. A result above 0
    ''' means monthly budget rows exist for that selection.
    ''' </summary>
    Public Shared Function CheckBgtMonth(Optional ByVal parAcmYear As Integer = 0, _
                                         Optional ByVal parTeamCode As String = Nothing, _
                                         Optional ByVal parPlanCode As String = Nothing, _
                                         Optional ByVal parOulYear As Integer = 0, _
                                         Optional ByVal parOulCode As String = Nothing, _
                                         Optional ByVal parBizCode As String = Nothing, _
                                         Optional ByVal parBgtSource As String = Nothing, _
                                         Optional ByVal parAccKind As String = Nothing, _
                                         Optional ByVal parBgtDepCode As String = Nothing, _
                                         Optional ByVal parWorkDepCode As String = Nothing, _
                                         Optional ByVal parCn As SqlConnection = Nothing) As Integer
        Dim sqlstring, planCodeTmp, OulCodeTmp As String
        Dim starMonth As Integer = 0
        Dim Params As New List(Of SqlParameter)

        ' The inner join counts one row per month of each matching budget, not one per budget.
        sqlstring = " SELECT Count(*) " & vbCrLf & _
                    " From bgtBudget B " & vbCrLf & _
                    " JOIN bgtMonth M ON B.bgtYear = M.bgtYear AND B.bgtNo = M.bgtNo " & vbCrLf & _
                    " Where  1=1 "
        sqlstring &= " "

        ' A year of 0 or less adds no year filter.
        If parAcmYear > 0 Then
            sqlstring &= " And  B.bgtYear= " & parAcmYear & vbCrLf
        End If
        ' The team code goes in as a parameter and is matched with LIKE, so any wildcards in it
        ' take effect.
        If parTeamCode <> Nothing Then
            sqlstring &= " And  ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode   " & vbCrLf
            Params.Add(New SqlParameter("@acmTeaCode", parTeamCode))
        End If
        ' Source and account kind are inserted unchanged inside IN (...), so the caller must pass
        ' an already quoted list, e.g. "'01','02'".
        If parBgtSource <> Nothing Then
            sqlstring &= " And  ISNULL(B.bgtBgtSourceCode,'') IN (" & parBgtSource & ")   " & vbCrLf
        End If
        If parAccKind <> Nothing Then
            sqlstring &= " And  ISNULL(B.bgtAccKind,'') IN (" & parAccKind & ")   " & vbCrLf
        End If
        ' A missing department code falls back to the work-unit number, and the work-unit filter
        ' below falls back the other way, so each filter still matches rows where only one of the
        ' two is set.
        If parBgtDepCode <> Nothing Then
            sqlstring &= " And  ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE '" & Replace(parBgtDepCode, "'", "''") & "'   " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            sqlstring &= " And  ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE '" & Replace(parWorkDepCode, "'", "''") & "'    " & vbCrLf
        End If
        If parBizCode <> Nothing Then
            sqlstring &= " And  ISNULL(B.bgtBizCode,'') LIKE '" & Replace(parBizCode, "'", "''") & "'   " & vbCrLf
        End If
        ' For "year:code" input only the code part is used. The year is not applied here.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                planCodeTmp = parPlanCode.Split(":")(1)
            Else
                planCodeTmp = parPlanCode
            End If
            sqlstring &= " And  ISNULL(B.bgtPlanCode,'') LIKE '" & Replace(planCodeTmp, "'", "''") & "'   " & vbCrLf
        End If
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                OulCodeTmp = parOulCode.Split(":")(1)
            Else
                OulCodeTmp = parOulCode
            End If
            sqlstring &= " And  ISNULL(B.bgtOutlayCode,'') LIKE '" & Replace(OulCodeTmp, "'", "''") & "'   " & vbCrLf
        End If
        ' starMonth is always 0 here, so the clause is added only for a positive parOulYear.
        ' NULLIF then never returns NULL, and the test reduces to equality.
        If parOulYear > 0 OrElse starMonth > 0 Then
            sqlstring &= " And B.bgtOutlayYear=ISNULL(NULLIF(" & parOulYear & ",0),B.bgtOutlayYear)  " & vbCrLf
        End If
        ' The scalar from SqlDbHelper.GetDbVal is returned as the Integer count.
        Return SqlDbHelper.GetDbVal(sqlstring, Params, parCn, Nothing, -1)
    End Function

    ''' <summary>
    ''' Looks up, in budgets that have monthly rows, a stored plan code that is a prefix of the
    ''' given one, limited by outlay year and optionally by account kind and budget source.
    ''' </summary>
    Public Shared Function GetMonthBudgetPlan(ByVal parBgtYear As Integer, ByVal parPlanCode As String, Optional parAccKind As String = Nothing, Optional parBgtSource As String = Nothing) As String
        Dim sqlString, planCode, beginTime As String
        Dim plnYear As Integer = 0

        ' "year:code" input sets the outlay year from its first part, e.g. "112:A0102" gives 112
        ' and "A0102". CInt throws if that part is not numeric. Otherwise the budget year is used.
        If parPlanCode.IndexOf(":") > 0 Then
            plnYear = CInt(parPlanCode.Split(":")(0))
            planCode = parPlanCode.Split(":")(1)
        Else
            If plnYear = 0 Then
                plnYear = parBgtYear
            End If
            planCode = parPlanCode
        End If


        ' The LIKE runs the other way round: the given code is matched against each stored code
        ' plus '%'. So "A0102" matches stored "A01" and "A0102".
        sqlString = " Select Distinct bgtPlanCode " &
        " From bgtBudget B" &
        "           Join bgtMonth M ON B.bgtYear = M.bgtYear AND B.bgtNo = M.bgtNo  " &
        "  Where B.bgtYear =" & parBgtYear & " And '" & Replace(planCode, "'", "''") & "' Like bgtPlanCode + '%' "

        ' When neither a "year:" prefix nor a positive budget year is given, no outlay-year filter
        ' is added.
        If plnYear > 0 Then
            sqlString &= " And bgtOutlayYear=" & plnYear
        End If

        ' Here the account kind and source are compared as single quoted values with =, not as IN
        ' lists as in CheckBgtMonth.
        If parAccKind <> Nothing Then
            sqlString &= " And bgtAccKind ='" & Replace(parAccKind, "'", "''") & "'"
        End If

        If parBgtSource <> Nothing Then
            sqlString &= " And bgtBgtSourceCode ='" & Replace(parBgtSource, "'", "''") & "'"
        End If
        ' DISTINCT can leave several prefix codes. The scalar that SqlDbHelper.GetDbVal returns
        ' from them is what comes back.
        Return SqlDbHelper.GetDbVal(sqlString, Nothing, Nothing, Nothing, -1)
    End Function

End Class
