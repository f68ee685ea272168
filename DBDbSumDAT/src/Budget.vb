Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings
Imports System.Data.SqlClient

Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.RdlcFun
Imports ToolsFun.WebDateFun

Imports DB.CarryOver.DAT

''' <summary>
''' Builds SQL SELECT text, without running it, for budget rows (bgtBudget) and for vouchers
''' (actMain) joined to their visa, payment, payment-visa or transfer rows. Each public builder
''' works the same way. It starts from SELECT with the caller's column list or a default, adds LEFT
''' OUTER JOINs that its flags ask for, and falls back to GetWorkCYear when no year is given. It
''' then appends one AND condition per optional argument, in a fixed order. Text arguments placed
''' between quotes go through SqlLiteral first. The "year:code" parsing of PlanCode/OutlayCode and
''' the codMapUnit join used with MapFlag appear in several builders, so changing one copy usually
''' means changing the others.
''' </summary>
Public Class Budget
    ''' <summary>
    ''' Returns a query over bgtBudget for a single bgtYear. The WHERE clause ends in a bracketed
    ''' group. Rows whose bgtIndepFlag is not '1' are matched by code prefix and department pattern.
    ''' Once a plan or outlay code is given, an OR branch is added that ignores bgtIndepFlag and
    ''' matches exact codes instead. So a row flagged '1' can only be reached through that
    ''' exact-match branch.
    ''' </summary>
    Public Shared Function GetBudgetSQL(Optional SelectField As String = Nothing, _
                                        Optional ByVal OkFlag As Integer = 2, _
                                        Optional ByVal WorkYear As Integer = 0, _
                                        Optional EDate As String = Nothing, _
                                        Optional SDate As String = Nothing, _
                                        Optional ValKind As String = Nothing, _
                                        Optional DepCode As String = Nothing, _
                                        Optional PlanCode As String = Nothing, _
                                        Optional OutlayCode As String = Nothing, _
                                        Optional oulYear As Integer = 0, _
                                        Optional EMonth As Integer = 0, _
                                        Optional SMonth As Integer = 0, _
                                        Optional ByVal JoinCodeFlag As String = ":", _
                                        Optional ByVal MapFlag As Boolean = False) As String
        Dim strSQL As String
        Dim tmpCode As Integer, Param() As String

        ' VB compares Nothing and "" as equal, so an empty SelectField also becomes "*". The same
        ' holds for every "<> Nothing" test below: an empty string counts as not given.
        If SelectField = Nothing Then
            SelectField = "*"
        End If

        strSQL = "SELECT " & SelectField & " FROM bgtBudget A "

        ' The bgtMonth join is added for any nonzero month, but the month filters further down
        ' need values above zero. A negative month therefore adds the join and no filter.
        If EMonth <> 0 Or SMonth <> 0 Then
            strSQL &= " LEFT OUTER JOIN bgtMonth B ON A.bgtYear=B.bgtYear AND A.bgtNo=B.bgtNo"
        End If

        ' The year worked out here is used in three places: the WHERE on bgtYear, the codMapUnit
        ' year, and the outlay year used when a row or map entry holds 0 or NULL.
        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(EDate, 0)
        End If

        ' Attaches codMapUnit entries for the same year and the same outlay year, where 0 or NULL
        ' on either side counts as WorkYear. An entry's plan and outlay codes must be prefixes of
        ' the budget row's codes. An entry with no map row leaves the M columns NULL, so the later
        ' ISNULL(NULLIF(M.cmuMap...)) tests fall back to the row's own codes.
        If MapFlag = True Then
            strSQL &= " LEFT OUTER JOIN codMapUnit M ON "
            strSQL &= " M.cmuYear=" & WorkYear & _
                             " AND ISNULL(NULLIF(A.bgtOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(M.cmuOutlayYear,0)," & WorkYear & ")"
            strSQL &= " AND ISNULL(A.bgtPlanCode,'') LIKE ISNULL(M.cmuPlanCode,'')+'%'"
            strSQL &= " AND ISNULL(A.bgtOutlayCode,'') LIKE ISNULL(M.cmuOutlayCode,'')+'%'"
            ' A blank cmuWorkUnitNo becomes the pattern '%', so that map entry applies to every
            ' department. A non-blank one is used as a LIKE pattern against bgtDepCode.
            strSQL &= " AND ISNULL(A.bgtDepCode,'') LIKE ISNULL(NULLIF(M.cmuWorkUnitNo,''),'%')"
        End If

        strSQL &= " WHERE A.bgtYear=" & WorkYear
        ' OkFlag 0 adds no pass filter. OkFlag 1 keeps rows whose PassFlag is not '1', with NULL
        ' counted as not passed. Any other value, including the default 2, keeps only rows whose
        ' PassFlag is '1'.
        If OkFlag <> 0 Then
            If OkFlag <> 1 Then
                strSQL &= " AND A.PassFlag ='1'"
            Else
                strSQL &= " AND ISNULL(A.PassFlag,'')<>'1'"
            End If
        End If

        If EMonth > 0 Or SMonth > 0 Then
            If EMonth > 0 Then
                strSQL &= " AND B.bgtmMonth<=" & EMonth
            End If
            If SMonth > 0 Then
                strSQL &= " AND B.bgtmMonth>=" & SMonth
            End If
        End If

        ' With no ValKind, rows of kind '1' and '2' are left out, and NULL counts as '0'. A
        ' ValKind containing a comma or quote is pasted in as a ready-made IN list, for example
        ' "'0','3'" gives IN ('0','3'). Any other ValKind is quoted as a single value. In both
        ' cases a blank or NULL bgtKind is compared as '0'.
        If ValKind = Nothing Then
            strSQL &= " AND ISNULL(A.bgtKind,'0')<>'1' AND ISNULL(A.bgtKind,'0')<>'2' "
        Else
            If ValKind.IndexOf(",") >= 0 Or ValKind.IndexOf("'") >= 0 Then
                strSQL &= " AND ISNULL(NULLIF(A.bgtKind,''),'0') IN (" & ValKind & ")"
            Else
                strSQL &= " AND ISNULL(NULLIF(A.bgtKind,''),'0')='" & SqlLiteral(ValKind) & "'"
            End If
        End If

        ' Dates are compared as text. A NULL bgtDate becomes '', which always passes this end
        ' bound. The same row fails the start bound below, because '' sorts before any non-empty
        ' SDate.
        If EDate <> Nothing Then
            strSQL &= " AND ISNULL(A.bgtDate,'') <='" & SqlLiteral(EDate) & "'"
        End If

        If SDate <> Nothing Then
            strSQL &= " AND ISNULL(A.bgtDate,'') >='" & SqlLiteral(SDate) & "'"
        End If

        '-----------------------------------
        '主、獨' 
        strSQL &= " AND ((ISNULL(A.bgtIndepFlag,'')<>'1'"

        ' Code filters are only built when a plan or outlay code is given. The later OR branch
        ' depends on the same test, which keeps the brackets balanced.
        If PlanCode <> Nothing Or OutlayCode <> Nothing Then
            If JoinCodeFlag <> "" Then
                tmpCode = 0
                ' A code holding JoinCodeFlag is read as "year:code". atoi gives the year from the
                ' whole string. Only when that year is nonzero does oulYear take it and PlanCode
                ' shrink to the text after the first separator, so "x:A01:B" keeps "A01". With a
                ' zero year, PlanCode keeps its separator and is matched as written.
                If PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(PlanCode)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                        Param = PlanCode.Split(JoinCodeFlag)
                        PlanCode = Param(1)
                    End If
                End If
                ' Unlike PlanCode, OutlayCode is cut down to its second segment whether or not a
                ' nonzero year was read. When both codes carry a year, the OutlayCode year wins
                ' because it is assigned last.
                If OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(OutlayCode)
                    Param = OutlayCode.Split(JoinCodeFlag)
                    OutlayCode = Param(1)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                    End If
                End If
            End If
            ' With no year from the arguments or from the codes, the outlay year defaults to the
            ' budget year. Rows whose bgtOutlayYear is 0 or NULL are then treated as having that
            ' year.
            If oulYear = 0 Then
                oulYear = WorkYear
            End If
            ' With MapFlag, a non-blank mapped value (cmuMapOutlayYear, cmuMapPlanCode,
            ' cmuMapOutlayCode) replaces the row's own value before comparing. Plan and outlay
            ' codes are matched as prefixes through the appended '%'.
            If MapFlag = True Then
                If oulYear > 0 Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapOutlayYear,0),ISNULL(NULLIF(A.bgtOutlayYear,0)," & oulYear & ")) =" & oulYear
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapPlanCode,''),ISNULL(A.bgtPlanCode,'')) like '" & SqlLiteral(PlanCode) & "%'"
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(A.bgtOutlayCode,'')) like '" & SqlLiteral(OutlayCode) & "%'"
                End If
            Else
                If oulYear > 0 Then
                    strSQL &= " AND ISNULL(NULLIF(A.bgtOutlayYear,0)," & oulYear & ")=" & oulYear
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND ISNULL(A.bgtPlanCode,'') like '" & SqlLiteral(PlanCode) & "%'"
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= " AND ISNULL(A.bgtOutlayCode,'') like '" & SqlLiteral(OutlayCode) & "%'"
                End If
            End If
        End If
        ' DepCode is used as a LIKE pattern with no '%' added, so the caller supplies any
        ' wildcards. A row with a blank department always passes this test. SqlLiteral leaves %
        ' and _ untouched, so they keep their LIKE meaning.
        If DepCode <> Nothing Then
            If MapFlag = True Then
                strSQL &= " AND (ISNULL(NULLIF(M.cmuMapWorkUnitNo,''),ISNULL(A.bgtDepCode,''))='' OR " & _
                          " ISNULL(NULLIF(M.cmuMapWorkUnitNo,''),A.bgtDepCode) Like '" & SqlLiteral(DepCode) & "')"
            Else
                strSQL &= " AND (ISNULL(A.bgtDepCode,'')='' OR " & _
                          " A.bgtDepCode Like '" & SqlLiteral(DepCode) & "')"
            End If
        End If

        '-----------------------------------
        '主、獨' 
        Dim Soperator As String = ") OR ("
        ' This is the second branch of the bracketed group. Soperator supplies ") OR (" before the
        ' first exact-match condition and " AND " after it. Example: PlanCode "A01" with oulYear 5
        ' gives "...plan LIKE 'A01%') OR ( outlayYear=5 AND plan = 'A01'". When oulYear is not
        ' above zero, the PlanCode test opens the branch instead.
        If MapFlag = True Then
            If PlanCode <> Nothing Or OutlayCode <> Nothing Then
                If oulYear > 0 Then
                    strSQL &= Soperator & " ISNULL(NULLIF(M.cmuMapOutlayYear,0),ISNULL(NULLIF(A.bgtOutlayYear,0)," & oulYear & "))=" & oulYear
                    Soperator = " AND "
                End If
                If PlanCode <> Nothing Then
                    strSQL &= Soperator & "ISNULL(NULLIF(M.cmuMapPlanCode,''),ISNULL(A.bgtPlanCode,'')) = '" & SqlLiteral(PlanCode) & "'"
                    Soperator = " AND "
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= Soperator & "ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(A.bgtOutlayCode,'')) = '" & SqlLiteral(OutlayCode) & "'"
                    Soperator = " AND "
                End If
            End If

            ' The exact department test is appended with a plain AND. It therefore joins the OR
            ' branch when a code was given, and otherwise lands in the first branch beside the
            ' LIKE test.
            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(NULLIF(M.cmuMapWorkUnitNo,''),ISNULL(A.bgtDepCode,'')) = '" & SqlLiteral(DepCode) & "'"
            End If
        Else
            If PlanCode <> Nothing Or OutlayCode <> Nothing Then
                If oulYear > 0 Then
                    strSQL &= Soperator & " ISNULL(NULLIF(A.bgtOutlayYear,0)," & oulYear & ")=" & oulYear
                    Soperator = " AND "
                End If
                If PlanCode <> Nothing Then
                    strSQL &= Soperator & "ISNULL(A.bgtPlanCode,'') = '" & SqlLiteral(PlanCode) & "'"
                    Soperator = " AND "
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= Soperator & "ISNULL(A.bgtOutlayCode,'') = '" & SqlLiteral(OutlayCode) & "'"
                    Soperator = " AND "
                End If
            End If

            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(A.bgtDepCode,'') = '" & SqlLiteral(DepCode) & "'"
            End If
        End If

        ' Closes both the OR branch and the outer "((" opened before the code filters. With no
        ' codes given, this closes the single first branch and its outer bracket.
        strSQL &= "))"
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns a query over actMain joined to actVisa rows for a single acmYear. Every code, month
    ''' and date filter lets through mains that have no visa row (B.acmNo IS NULL). OkFlag defaults
    ''' to 0 here, so no pass filter is applied unless the caller asks for one.
    ''' </summary>
    Public Shared Function GetActVisaSQL(Optional SelectField As String = Nothing, _
                                    Optional ByVal OkFlag As Integer = 0, _
                                    Optional WordNum As String = Nothing, _
                                    Optional ByVal WorkYear As Integer = 0, _
                                    Optional EDate As String = Nothing, _
                                    Optional SDate As String = Nothing, _
                                    Optional ValKind As String = Nothing, _
                                    Optional DepCode As String = Nothing, _
                                    Optional PlanCode As String = Nothing, _
                                    Optional OutlayCode As String = Nothing, _
                                    Optional oulYear As Integer = 0, _
                                    Optional EMonth As Integer = 0, _
                                    Optional SMonth As Integer = 0, _
                                    Optional RepayKind As String = Nothing, _
                                    Optional WordNumSubNo As Integer = -1, _
                                    Optional ByVal JoinCodeFlag As String = ":", _
                                    Optional TeamCode As String = Nothing, _
                                    Optional JoinPay As Boolean = False, _
                                    Optional MapFlag As Boolean = False) As String

        Dim strSQL As String
        Dim tmpCode As Integer, Param() As String

        If SelectField = Nothing Then
            SelectField = "*"
        End If

        ' The LEFT join yields one row per visa line. A main with no visa lines still appears
        ' once, with all B columns NULL.
        strSQL = "SELECT " & SelectField & " FROM actMain A LEFT OUTER JOIN actVisa B ON A.acmYear=B.acmYear AND A.acmNo=B.acmNo"

        ' When requested, each visa line is joined to payment visas that share its year, voucher
        ' number and acvNo.
        If JoinPay = True Then
            strSQL &= " LEFT OUTER JOIN actPayVisa PV ON B.acmYear=PV.acmYear AND B.acmNo=PV.acmNo AND B.acvNo=PV.acvNo"
        End If

        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(EDate, 0)
        End If

        ' The same codMapUnit matching as in GetBudgetSQL, but keyed to the visa line's outlay
        ' year and codes. The unit compared is the main's acmWorkUnitNo, or acmMarkUnitNo when
        ' that is NULL.
        If MapFlag = True Then
            strSQL &= " LEFT OUTER JOIN codMapUnit M ON "
            strSQL &= " M.cmuYear=" & WorkYear & _
                             " AND ISNULL(NULLIF(B.acvOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(M.cmuOutlayYear,0)," & WorkYear & ")"
            strSQL &= " AND ISNULL(B.acvPlanCode,'') LIKE ISNULL(M.cmuPlanCode,'')+'%'"
            strSQL &= " AND ISNULL(B.acvOutlayCode,'') LIKE ISNULL(M.cmuOutlayCode,'')+'%'"
            strSQL &= " AND ISNULL(ISNULL(A.acmWorkUnitNo,A.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(M.cmuWorkUnitNo,''),'%')"
        End If

        strSQL &= " WHERE A.acmYear=" & WorkYear
        ' "@" followed by a number selects one voucher by acmNo. CLng throws if the rest is not
        ' numeric. Any other value is used as a LIKE pattern on acmWordNum.
        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then
                strSQL &= " AND A.acmNo = " & CLng(WordNum.Substring(1))
            Else
                strSQL &= " AND ISNULL(A.acmWordNum,'') Like '" & SqlLiteral(WordNum) & "'"
            End If
        End If
        ' The default of -1 skips this filter. Zero or above matches that sub-number, with NULL
        ' counted as 0.
        If WordNumSubNo >= 0 Then
            strSQL &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        End If
        ' A blank or NULL acmRepayKind is compared as '0'.
        If RepayKind <> Nothing Then
            strSQL &= " AND ISNULL(NULLIF(A.acmRepayKind,''),'0') = '" & SqlLiteral(RepayKind) & "'"
        End If

        ' OkFlag 1 keeps mains not passed, and any other nonzero value keeps mains whose
        ' acmPassFlag is '1'.
        If OkFlag <> 0 Then
            If OkFlag <> 1 Then
                strSQL &= " AND A.acmPassFlag ='1'"
            Else
                strSQL &= " AND ISNULL(A.acmPassFlag,'')<>'1'"
            End If
        End If

        If ValKind <> Nothing Then
            strSQL &= " AND A.acmKidNum Like '" & SqlLiteral(ValKind) & "'"
        End If

        '--------------------------------------------------
        '傳票中科目年月
        If EMonth <> 0 Or SMonth <> 0 Then
            ' The budget year and month come from the visa line, or from the main when the line
            ' leaves them NULL. Example with WorkYear 5 and EMonth 3: a line with year 4 and month
            ' 11 passes because 4 < 5. A line with year 5 and month 4 fails. With both months set,
            ' the two tests are joined by AND.
            strSQL &= " AND (B.acmNo is NULL or "
            If EMonth > 0 Then
                strSQL &= " (ISNULL(B.acvBgtYear,A.acmYear)<" & WorkYear & " or (ISNULL(B.acvBgtYear,A.acmYear)=" & WorkYear & " AND ISNULL(B.acvBgtMonth,A.acmMonth)<=" & EMonth & ")) "
            End If
            If SMonth > 0 Then
                If EMonth > 0 Then
                    strSQL &= " AND "
                End If
                strSQL &= " (ISNULL(B.acvBgtYear,A.acmYear)>" & WorkYear & " or (ISNULL(B.acvBgtYear,A.acmYear)=" & WorkYear & " AND ISNULL(B.acvBgtMonth,A.acmMonth)>=" & SMonth & ")) "
            End If
            strSQL &= ") "
        End If

        ' The department used is the first non-blank acmBgtUnitNo. Failing that, it is (with
        ' MapFlag) the mapped work unit, then acmWorkUnitNo, then acmMarkUnitNo. It is matched as
        ' a LIKE pattern the caller supplies.
        If MapFlag = True Then
            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(NullIF(A.acmBgtUnitNo,''),ISNULL(NULLIF(M.cmuMapWorkUnitNo,''),ISNULL(A.acmWorkUnitNo,ISNULL(A.acmMarkUnitNo,'')))) LIKE '" & SqlLiteral(DepCode) & "'"
            End If
        Else
            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(NullIF(A.acmBgtUnitNo,''),ISNULL(A.acmWorkUnitNo,ISNULL(A.acmMarkUnitNo,''))) LIKE '" & SqlLiteral(DepCode) & "'"
            End If
        End If
        ' TeamCode skips acmBgtUnitNo and the map, and tests only the work unit or else the mark
        ' unit.
        If TeamCode <> Nothing Then
            strSQL &= " AND ISNULL(ISNULL(A.acmWorkUnitNo,A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(TeamCode) & "'"
        End If

        ' Mains without visa lines always pass. Otherwise the pass date, or else the mark date,
        ' must not be later than EDate, and a main with neither date counts as '' and passes.
        If EDate <> Nothing Then
            strSQL &= " AND (B.acmNo is NULL or ISNULL(A.acmPassDate,ISNULL(A.acmMarkDate,'')) <='" & SqlLiteral(EDate) & "')"
        End If

        ' A main with neither a pass date nor a mark date also passes the start bound, unlike in
        ' GetBudgetSQL.
        If SDate <> Nothing Then
            strSQL &= " AND (B.acmNo is NULL or ISNULL(A.acmPassDate,A.acmMarkDate) IS NULL or ISNULL(A.acmPassDate,A.acmMarkDate) >='" & SqlLiteral(SDate) & "')"
        End If

        ' Parses "year:code" in PlanCode and OutlayCode exactly as GetBudgetSQL does, then
        ' defaults oulYear to WorkYear.
        If PlanCode <> Nothing Or OutlayCode <> Nothing Then
            If JoinCodeFlag <> "" Then
                tmpCode = 0
                If PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(PlanCode)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                        Param = PlanCode.Split(JoinCodeFlag)
                        PlanCode = Param(1)
                    End If
                End If
                If OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(OutlayCode)
                    Param = OutlayCode.Split(JoinCodeFlag)
                    OutlayCode = Param(1)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                    End If
                End If
            End If

            If oulYear = 0 Then
                oulYear = WorkYear
            End If

            ' Each code test is wrapped in "B.acmNo is NULL or ...", so mains without visa lines
            ' are kept whatever codes are asked for.
            If MapFlag = True Then
                If oulYear > 0 Then
                    strSQL &= " AND (B.acmNo is NULL or ISNULL(NULLIF(M.cmuMapOutlayYear,0),ISNULL(NULLIF(B.acvOutlayYear,0)," & oulYear & "))=" & oulYear & ")"
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND (B.acmNo is NULL or ISNULL(NULLIF(M.cmuMapPlanCode,''),ISNULL(B.acvPlanCode,'')) like '" & SqlLiteral(PlanCode) & "%')"
                End If
                If OutlayCode <> Nothing Then
                    ' The outlay test matches both ways. Either the line's code starts with the
                    ' filter, or the filter starts with the line's non-blank code. Example with
                    ' filter "A01": it matches line codes "A0102" and "A0", but not "B1" or a
                    ' blank code.
                    strSQL &= " AND (B.acmNo is NULL or (ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(B.acvOutlayCode,'')) like '" & SqlLiteral(OutlayCode) & "%'" & _
                              " or (ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(B.acvOutlayCode,''))<>'' AND '" & SqlLiteral(OutlayCode) & "' like ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(B.acvOutlayCode,''))+'%'))) "
                End If
            Else
                If oulYear > 0 Then
                    strSQL &= " AND (B.acmNo is NULL or ISNULL(NULLIF(B.acvOutlayYear,0)," & oulYear & ")=" & oulYear & ")"
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND (B.acmNo is NULL or ISNULL(B.acvPlanCode,'') like '" & SqlLiteral(PlanCode) & "%')"
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= " AND (B.acmNo is NULL or (ISNULL(B.acvOutlayCode,'') like '" & SqlLiteral(OutlayCode) & "%'" & _
                              " or (ISNULL(B.acvOutlayCode,'')<>'' AND '" & SqlLiteral(OutlayCode) & "' like ISNULL(B.acvOutlayCode,'')+'%'))) "
                End If
            End If

        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns a query over actMain, its actPay rows (C) and their actPayVisa rows (B). Year, pass,
    ''' month and date filters apply to the payment row rather than to the voucher. OkFlag defaults
    ''' to 2, so only payments whose acpPassFlag is '1' are returned unless told otherwise.
    ''' </summary>
    Public Shared Function GetActPayVisaSQL(Optional SelectField As String = Nothing, _
                                    Optional ByVal OkFlag As Integer = 2, _
                                    Optional WordNum As String = Nothing, _
                                    Optional ByVal PayNo As Integer = 0, _
                                    Optional ByVal PayPassBatNo As Integer = 0, _
                                    Optional ByVal WorkYear As Integer = 0, _
                                    Optional EDate As String = Nothing, _
                                    Optional SDate As String = Nothing, _
                                    Optional ValKind As String = Nothing, _
                                    Optional DepCode As String = Nothing, _
                                    Optional PlanCode As String = Nothing, _
                                    Optional OutlayCode As String = Nothing, _
                                    Optional oulYear As Integer = 0, _
                                    Optional EMonth As Integer = 0, _
                                    Optional SMonth As Integer = 0, _
                                    Optional RepayKind As String = Nothing, _
                                    Optional WordNumSubNo As Integer = -1, _
                                    Optional ByVal JoinCodeFlag As String = ":", _
                                    Optional TeamCode As String = Nothing, _
                                    Optional ByVal MapFlag As Boolean = False) As String
        Dim strSQL As String
        Dim tmpCode As Integer, Param() As String

        If SelectField = Nothing Then
            SelectField = "*"
        End If

        ' Payment visas are matched on voucher year and number plus the payment number and payment
        ' year.
        strSQL = "SELECT " & SelectField & " FROM actMain A LEFT OUTER JOIN actPay as C ON A.acmYear=C.acmYear AND A.acmNo=C.acmNo LEFT OUTER JOIN actPayVisa B ON C.acmYear=B.acmYear AND C.acmNo=B.acmNo AND C.acpPayNo=B.acpPayNo AND C.acpPayYear=B.acpPayYear "

        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(EDate, 0)
        End If

        If MapFlag = True Then
            strSQL &= " LEFT OUTER JOIN codMapUnit M ON "
            strSQL &= " M.cmuYear=" & WorkYear & _
                             " AND ISNULL(NULLIF(B.acvOutlayYear,0)," & WorkYear & ")=ISNULL(NULLIF(M.cmuOutlayYear,0)," & WorkYear & ")"
            strSQL &= " AND ISNULL(B.acvPlanCode,'') LIKE ISNULL(M.cmuPlanCode,'')+'%'"
            strSQL &= " AND ISNULL(B.acvOutlayCode,'') LIKE ISNULL(M.cmuOutlayCode,'')+'%'"
            strSQL &= " AND ISNULL(ISNULL(A.acmWorkUnitNo,A.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(M.cmuWorkUnitNo,''),'%')"
        End If

        ' The year filter is on C. Any main with no payment row has a NULL acpPayYear and drops
        ' out, even though the join is LEFT.
        strSQL &= " WHERE C.acpPayYear=" & WorkYear

        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then
                strSQL &= " AND A.acmNo = " & CLng(WordNum.Substring(1))
            Else
                strSQL &= " AND ISNULL(A.acmWordNum,'') Like '" & SqlLiteral(WordNum) & "'"
            End If
        End If
        If WordNumSubNo >= 0 Then
            strSQL &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        End If
        If RepayKind <> Nothing Then
            strSQL &= " AND ISNULL(NULLIF(A.acmRepayKind,''),'0') = '" & SqlLiteral(RepayKind) & "'"
        End If
        ' Only a positive PayNo narrows the result to one payment number.
        If PayNo > 0 Then
            strSQL &= " AND C.acpPayNo= " & PayNo
        End If
        ' For passed payments, PayPassBatNo above zero selects one pass batch. An acpPassBat of 0
        ' or NULL is counted as batch 1.
        If OkFlag <> 0 Then
            If OkFlag <> 1 Then
                strSQL &= " AND C.acpPassFlag ='1'" '支票開票完成
                If PayPassBatNo > 0 Then
                    strSQL &= " AND ISNULL(NULLIF(C.acpPassBat,0),1)= " & PayPassBatNo
                End If
            Else
                strSQL &= " AND ISNULL(C.acpPassFlag,'')<>'1'"
            End If
        End If

        If ValKind <> Nothing Then
            strSQL &= " AND acmKidNum Like '" & SqlLiteral(ValKind) & "'"
        End If

        '--------------------------------------------------
        '傳票中科目年月
        If EMonth <> 0 Or SMonth <> 0 Then
            ' Months come from the payment's acpPayMonth, or from the voucher month when that is
            ' NULL. The payment year is not part of this test.
            If EMonth > 0 Then
                strSQL &= " AND ISNULL(C.acpPayMonth,A.acmMonth)<=" & EMonth
            End If
            If SMonth > 0 Then
                strSQL &= " AND ISNULL(C.acpPayMonth,A.acmMonth)>=" & SMonth
            End If
        End If

        ' Both branches build the same department test, and the mapped work unit is not part of
        ' it.
        If MapFlag = True Then
            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(NullIF(A.acmBgtUnitNo,''),ISNULL(A.acmWorkUnitNo,ISNULL(A.acmMarkUnitNo,''))) LIKE '" & SqlLiteral(DepCode) & "'"
            End If
        Else
            If DepCode <> Nothing Then
                strSQL &= " AND ISNULL(NullIF(A.acmBgtUnitNo,''),ISNULL(A.acmWorkUnitNo,ISNULL(A.acmMarkUnitNo,''))) LIKE '" & SqlLiteral(DepCode) & "'"
            End If
        End If
        If TeamCode <> Nothing Then
            strSQL &= " AND ISNULL(ISNULL(A.acmWorkUnitNo,A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(TeamCode) & "'"
        End If
        ' The end bound treats a payment with neither date as '' so it passes. The start bound
        ' below also lets a payment with neither date through.
        If EDate <> Nothing Then
            strSQL &= " AND ISNULL(C.acpPassDate,ISNULL(C.acpMarkDate,'')) <='" & SqlLiteral(EDate) & "'"
        End If

        If SDate <> Nothing Then
            strSQL &= " AND (ISNULL(C.acpPassDate,C.acpMarkDate) IS NULL or ISNULL(C.acpPassDate,C.acpMarkDate) >='" & SqlLiteral(SDate) & "')"
        End If

        ' The same "year:code" parsing and oulYear default as the other builders.
        If PlanCode <> Nothing Or OutlayCode <> Nothing Then
            If JoinCodeFlag <> "" Then
                tmpCode = 0
                If PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(PlanCode)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                        Param = PlanCode.Split(JoinCodeFlag)
                        PlanCode = Param(1)
                    End If
                End If
                If OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                    tmpCode = atoi(OutlayCode)
                    Param = OutlayCode.Split(JoinCodeFlag)
                    OutlayCode = Param(1)
                    If tmpCode <> 0 Then
                        oulYear = tmpCode
                    End If
                End If
            End If
            If oulYear = 0 Then
                oulYear = WorkYear
            End If
            ' These code tests are not wrapped in "B.acmNo is NULL". A payment without a visa row
            ' passes the outlay-year test through the ISNULL default, but fails any non-empty plan
            ' or outlay prefix, because '' is not LIKE 'x%'.
            If MapFlag = True Then
                If oulYear > 0 Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapOutlayYear,0),ISNULL(NULLIF(B.acvOutlayYear,0)," & oulYear & "))=" & oulYear
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapPlanCode,''),ISNULL(B.acvPlanCode,'')) like '" & SqlLiteral(PlanCode) & "%'"
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= " AND ISNULL(NULLIF(M.cmuMapOutlayCode,''),ISNULL(B.acvOutlayCode,'')) like '" & SqlLiteral(OutlayCode) & "%'"
                End If
            Else
                If oulYear > 0 Then
                    strSQL &= " AND ISNULL(NULLIF(B.acvOutlayYear,0)," & oulYear & ")=" & oulYear
                End If
                If PlanCode <> Nothing Then
                    strSQL &= " AND ISNULL(B.acvPlanCode,'') like '" & SqlLiteral(PlanCode) & "%'"
                End If
                If OutlayCode <> Nothing Then
                    strSQL &= " AND ISNULL(B.acvOutlayCode,'') like '" & SqlLiteral(OutlayCode) & "%'"
                End If
            End If
        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns a query over actMain and its actDtlTrl transfer lines for a single acmYear. JoinPay
    ''' defaults to True here. It has no plan, outlay or month arguments; it offers two pairs of
    ''' date bounds, one on the voucher and one on the transfer line.
    ''' </summary>
    Public Shared Function GetActTrlSQL(Optional SelectField As String = Nothing, _
                                    Optional ByVal OkFlag As Integer = 0, _
                                    Optional WordNum As String = Nothing, _
                                    Optional ByVal WorkYear As Integer = 0, _
                                    Optional EDate As String = Nothing, _
                                    Optional SDate As String = Nothing, _
                                    Optional ValKind As String = Nothing, _
                                    Optional DepCode As String = Nothing, _
                                    Optional ETrlDate As String = Nothing, _
                                    Optional STrlDate As String = Nothing, _
                                    Optional RepayKind As String = Nothing, _
                                    Optional WordNumSubNo As Integer = -1, _
                                    Optional TeamCode As String = Nothing, _
                                    Optional JoinPay As Boolean = True) As String
        Dim strSQL As String
        If SelectField = Nothing Then
            SelectField = "*"
        End If

        strSQL = "SELECT " & SelectField & " FROM actMain A LEFT JOIN actDtlTrl B ON A.acmYear=B.acmYear AND A.acmNo=B.acmNo"

        If JoinPay = True Then
            ' A payment transfer row is tied to a voucher through acmNoPrv when that is set, and
            ' through its own acmNo otherwise.
            strSQL &= " LEFT OUTER JOIN actPayDtlTrl PV ON B.acmYear=PV.acmYear AND B.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND B.acdNo=PV.acdNo"
        End If

        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(EDate, 0)
        End If
        strSQL &= " WHERE A.acmYear=" & WorkYear
        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then
                strSQL &= " AND A.acmNo = " & CLng(WordNum.Substring(1))
            Else
                strSQL &= " AND ISNULL(A.acmWordNum,'') Like '" & SqlLiteral(WordNum) & "'"
            End If
        End If
        If WordNumSubNo >= 0 Then
            strSQL &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        End If
        If RepayKind <> Nothing Then
            strSQL &= " AND ISNULL(NULLIF(A.acmRepayKind,''),'0') = '" & SqlLiteral(RepayKind) & "'"
        End If
        If OkFlag <> 0 Then
            If OkFlag <> 1 Then
                strSQL &= " AND A.acmPassFlag ='1'"
            Else
                strSQL &= " AND ISNULL(A.acmPassFlag,'')<>'1'"
            End If
        End If

        If ValKind <> Nothing Then
            strSQL &= " AND A.acmKidNum Like '" & SqlLiteral(ValKind) & "'"
        End If
        If DepCode <> Nothing Then
            ' The first non-blank of acmBgtUnitNo and acmWorkUnitNo is used. After those,
            ' acmMarkUnitNo is taken as stored, blank or not, and NULL finally becomes ''.
            strSQL &= " AND ISNULL(ISNULL(ISNULL(NULLIF(A.acmBgtUnitNo,''),NULLIF(A.acmWorkUnitNo,'')),A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(DepCode) & "'"
        End If
        If TeamCode <> Nothing Then
            strSQL &= " AND ISNULL(ISNULL(NULLIF(A.acmWorkUnitNo,''),A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(TeamCode) & "'"
        End If

        If EDate <> Nothing Then
            strSQL &= " AND ISNULL(A.acmPassDate,ISNULL(A.acmMarkDate,'')) <='" & SqlLiteral(EDate) & "'"
        End If

        If SDate <> Nothing Then
            strSQL &= " AND (ISNULL(A.acmPassDate,A.acmMarkDate) IS NULL or ISNULL(A.acmPassDate,A.acmMarkDate) >='" & SqlLiteral(SDate) & "')"
        End If

        ' The transfer-date bounds have no NULL guard. A main with no transfer line has a NULL
        ' acdTrlDate and is excluded once either bound is given.
        If ETrlDate <> Nothing Then
            strSQL &= " AND B.acdTrlDate<='" & SqlLiteral(ETrlDate) & "'"
        End If
        If STrlDate <> Nothing Then
            strSQL &= " AND B.acdTrlDate>='" & SqlLiteral(STrlDate) & "'"
        End If

        Return strSQL
    End Function
    ''' <summary>
    ''' Returns a query over actMain whose joins depend on PayFlag, the month range, OkFlag and
    ''' JoinTable. WorkYear 0 is resolved by GetWorkCYear with no date. While PayFlag is 0 or 1,
    ''' OkFlag, FinalFlag and acmMonth test the voucher itself. Above 1, OkFlag and acmMonth move to
    ''' the payment row, and FinalFlag is used only inside the OR group.
    ''' </summary>
    Public Shared Function GetActMainSQL(Optional ByVal acmWorkUserNo As String = Nothing, _
                                         Optional ByVal acmKidNum As String = Nothing, _
                                         Optional ByVal acmMonth As Integer = 0, _
                                         Optional ByVal PayFlag As Integer = 0, _
                                         Optional ByVal FinalFlag As Integer = 0, _
                                         Optional ByVal OkFlag As Integer = 0, _
                                         Optional ByVal NoSubFlag As Boolean = False, _
                                         Optional ByVal WorkYear As Integer = 0, _
                                         Optional EMonth As Integer = 0, _
                                         Optional SMonth As Integer = 0, _
                                         Optional DepCode As String = Nothing, _
                                         Optional TeamCode As String = Nothing, _
                                         Optional RepayKind As String = Nothing, _
                                         Optional PayKind As String = Nothing, _
                                         Optional ByVal SelectField As String = Nothing, _
                                         Optional Filter As String = Nothing, _
                                         Optional ByVal JoinTable As String = Nothing, _
                                         Optional ByVal WordNum As String = Nothing) As String
        Dim strSQL As String

        ' A SelectField not starting with "," is the whole column list. Otherwise the query is
        ' SELECT DISTINCT A.* with any extra columns appended, so ", P.acpPayNo" gives "SELECT
        ' DISTINCT A.*, P.acpPayNo". DISTINCT folds the repeated main rows the joins can produce.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            strSQL = "SELECT DISTINCT A.*"
            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If
        strSQL &= " FROM actMain A "

        ' Payments are reached through Z, a second actMain row with the same year and acmWordNum.
        ' A's rows therefore pick up payments of every voucher sharing its word number, not only
        ' its own acmNo.
        If PayFlag <> 0 OrElse JoinTable = "P" OrElse JoinTable = "PV" Then
            strSQL &= " LEFT OUTER JOIN (actMain Z JOIN actPay P ON Z.acmYear=P.acmYear AND Z.acmNo=P.acmNo)" & _
                      " ON Z.acmYear=A.acmYear AND Z.acmWordNum=A.acmWordNum "
        End If
        ' The visa join is needed by the month filter below, and is also added on request through
        ' JoinTable "V" or "PV".
        If EMonth <> 0 OrElse SMonth <> 0 OrElse JoinTable = "V" OrElse JoinTable = "PV" Then
            strSQL &= " LEFT OUTER JOIN actVisa B ON B.acmYear=A.acmYear AND B.acmNo=A.acmNo "
        End If

        ' AndAlso binds tighter than OrElse. So actMainProd is joined for JoinTable "R", or when
        ' OkFlag is 11 or 12 while PayFlag is 0 or 1, which is exactly when the R.acmProdAssFlag
        ' tests below are built.
        If JoinTable = "R" OrElse (OkFlag = 11 Or OkFlag = 12) AndAlso (PayFlag = 0 Or PayFlag = 1) Then
            strSQL &= " LEFT OUTER JOIN actMainProd R ON R.acmYear=A.acmYear AND R.acmNo=A.acmNo"
        End If

        ' "R", "P", "V" and "PV" add nothing here because they were handled above. "T" joins
        ' actMainTrl. Any other text is appended as written, so it must be a complete join clause
        ' with a leading space.
        If JoinTable <> Nothing Then
            If JoinTable = "R" OrElse JoinTable = "P" OrElse JoinTable = "V" OrElse JoinTable = "PV" Then

            ElseIf JoinTable = "T" Then
                strSQL &= " LEFT OUTER JOIN actMainTrl T ON T.acmYear=A.acmYear AND T.acmNo=A.acmNo"
            Else
                strSQL &= JoinTable
            End If
        End If
        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(Nothing, 0)
        End If

        ' A year that is still not above zero leaves out the year filter. "WHERE 1=1" gives the
        ' later " AND ..." clauses something to attach to.
        If WorkYear > 0 Then
            strSQL &= " WHERE A.acmYear=" & WorkYear
        Else
            strSQL &= " WHERE 1=1 "
        End If

        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then
                strSQL &= " AND A.acmNo = " & CLng(WordNum.Substring(1))
            Else
                strSQL &= " AND ISNULL(A.acmWordNum,'') Like '" & SqlLiteral(WordNum) & "'"
            End If
        End If

        ' PayFlag 1 keeps mains with no matching payment. Any value above 1 opens a bracketed
        ' group that requires a payment row. Values 3 and 4 exclude or require payment kind '1',
        ' with NULL counted as '0'.
        If PayFlag <> 0 Then
            If PayFlag <> 1 Then
                strSQL &= " AND (P.acmNo IS NOT NULL"
                ' An explicit PayKind overrides the kind rule of PayFlag 3 and 4.
                If PayKind <> Nothing Then
                    strSQL &= " AND ISNULL(P.acpPayKind,'0')='" & SqlLiteral(PayKind) & "'"
                ElseIf PayFlag = 3 Then
                    strSQL &= " AND ISNULL(P.acpPayKind,'0')<>'1'"
                ElseIf PayFlag = 4 Then
                    strSQL &= " AND ISNULL(P.acpPayKind,'0')='1'"
                End If
                If acmMonth > 0 Then
                    strSQL &= " AND P.acpPayMonth=" & acmMonth
                End If
                If OkFlag <> 0 Then
                    If OkFlag <> 1 Then
                        strSQL &= " AND P.acpPassFlag ='1'" '支票開票完成
                    Else
                        strSQL &= " AND ISNULL(P.acpPassFlag,'')<>'1'"
                    End If
                End If
                '當月沖回有可能未開票
                If FinalFlag <> 0 Then
                    ' Because AND binds tighter than OR inside the bracket, the group reads as
                    ' (payment conditions) OR (voucher condition). So vouchers without a matching
                    ' payment still pass when they meet the FinalFlag or pass test.
                    If FinalFlag <> 1 Then
                        strSQL &= " OR ISNULL(A.acmFinalKind,'0')='1'"
                    Else
                        strSQL &= " OR (ISNULL(A.acmPassFlag,'0')<>'0' AND ISNULL(A.acmFinalKind,'0')='0')"
                    End If
                Else
                    strSQL &= " OR (ISNULL(A.acmPassFlag,'0')<>'0' )"
                End If
                strSQL &= ")"
            Else
                strSQL &= " AND P.acmNo IS NULL"
            End If
        End If
        ' These voucher-level tests apply only while PayFlag is 0 or 1. Above that, the same flags
        ' were already applied to P inside the group.
        If FinalFlag <> 0 AndAlso (PayFlag = 0 Or PayFlag = 1) Then
            If FinalFlag <> 1 Then
                strSQL &= " AND ISNULL(A.acmFinalKind,'0')='1'"
            Else
                strSQL &= " AND ISNULL(A.acmFinalKind,'0')='0'"
            End If
        End If

        If acmMonth <> 0 AndAlso (PayFlag = 0 Or PayFlag = 1) Then
            strSQL &= " AND A.acmMonth=" & acmMonth
        End If

        ' OkFlag 11 keeps unpassed vouchers whose R.acmProdAssFlag is '0' or NULL, or that have no
        ' actMainProd row. OkFlag 12 keeps unpassed vouchers whose flag is non-zero. OkFlag 1
        ' keeps unpassed vouchers, and any other value keeps passed ones.
        If OkFlag <> 0 AndAlso (PayFlag = 0 Or PayFlag = 1) Then
            If OkFlag = 11 Then
                strSQL &= " AND ISNULL(A.acmPassFlag,'0')='0' AND ISNULL(R.acmProdAssFlag,'0')='0'"
            ElseIf OkFlag = 12 Then
                strSQL &= " AND ISNULL(A.acmPassFlag,'0')='0' AND ISNULL(R.acmProdAssFlag,'0')<>'0'"
            ElseIf OkFlag <> 1 Then
                strSQL &= " AND A.acmPassFlag ='1'"
            Else
                strSQL &= " AND ISNULL(A.acmPassFlag,'0')<>'1'"
            End If
        End If
        ' Keeps only the base entry of a word number, where acmWordNumSubNo is 0 or NULL.
        If NoSubFlag = True Then
            strSQL &= " AND ISNULL(A.acmWordNumSubNo,0)=0 "
        End If
        ' The same year/month rule as GetActVisaSQL, written as ((visa exists AND bounds) OR no
        ' visa). A negative month leaves "B.acmNo IS NOT NULL" with no bound, so every row passes.
        If EMonth <> 0 Or SMonth <> 0 Then
            strSQL &= " AND ((B.acmNo IS NOT NULL"
            If EMonth > 0 Then
                strSQL &= " AND (ISNULL(B.acvBgtYear,A.acmYear)<" & WorkYear & " OR (ISNULL(B.acvBgtYear,A.acmYear)=" & WorkYear & " AND ISNULL(B.acvBgtMonth,A.acmMonth)<=" & EMonth & "))"
            End If
            If SMonth > 0 Then
                strSQL &= " AND (ISNULL(B.acvBgtYear,A.acmYear)>" & WorkYear & " OR (ISNULL(B.acvBgtYear,A.acmYear)=" & WorkYear & " AND ISNULL(B.acvBgtMonth,A.acmMonth)>=" & SMonth & "))"
            End If
            strSQL &= ") OR B.acmNo IS NULL)"
        End If

        ' The user number matches either the user who prepared the voucher or the user who marked
        ' it.
        If acmWorkUserNo <> Nothing Then
            strSQL &= " AND (A.acmWorkUserNo='" & SqlLiteral(acmWorkUserNo) & "' OR A.acmMarkUserNo='" & SqlLiteral(acmWorkUserNo) & "')"
        End If

        If acmKidNum <> Nothing Then
            strSQL &= " AND A.acmKidNum Like '" & SqlLiteral(acmKidNum) & "'"
        End If

        ' Unlike GetActTrlSQL, NULL is the only value skipped here. A blank acmBgtUnitNo is used
        ' as is and will not fall through to the work unit.
        If DepCode <> Nothing Then
            strSQL &= " AND ISNULL(ISNULL(ISNULL(A.acmBgtUnitNo,A.acmWorkUnitNo),A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(DepCode) & "'"
        End If
        If TeamCode <> Nothing Then
            strSQL &= " AND ISNULL(ISNULL(A.acmWorkUnitNo,A.acmMarkUnitNo),'') LIKE '" & SqlLiteral(TeamCode) & "'"
        End If
        ' InStr is 1-based, so a Filter that begins with "ORDER BY" after leading spaces (in any
        ' case) is appended as written and must end the statement. Anything else is added as one
        ' more AND condition and is not escaped.
        If Filter <> Nothing Then
            If InStr(LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then
                strSQL &= " " & Filter
            Else
                strSQL &= " AND " & Filter
            End If
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value stays inside a T-SQL string literal, turning O'Neil
    ''' into O''Neil. Nothing is returned unchanged. LIKE wildcards such as % and _ are left as they
    ''' are.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal Value As String) As String
        If Value Is Nothing Then
            Return Value
        End If
        Return Value.Replace("'", "''")
    End Function

End Class
