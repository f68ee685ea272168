Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun

''' <summary>
''' Groups shared functions that build SQL text for plan-code lookups and run it. The class keeps no
''' fields, so any state kept between calls lives in the web session used by GetDepPlanDT.
''' </summary>
Public Class codPlanCodeDT

#Region "Get DataTable"
    ''' <summary>
    ''' Builds the query with GetPreviousPlanCodeSQL, passing the same arguments in the same order,
    ''' and returns the table GetDbTable produces. It adds no filtering or ordering of its own.
    ''' </summary>
    Public Shared Function GetPreviousPlanDT(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As DataTable
        Dim d As DataTable
        Dim SQLTxt As String = GetPreviousPlanCodeSQL(parAcmYear, parDepCode, TeamKind, OutlayCode, LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag)

        d = GetDbTable(SQLTxt, Nothing)

        Return d

    End Function
    ''' <summary>
    ''' Builds a query for plan codes reached through visa rows of an earlier outlay year. A string
    ''' argument counts as absent when it is Nothing or empty, because VB's = Nothing on strings
    ''' matches both. When JoinCodeFlag is not empty, codes come back as version, separator and code
    ''' (for example 2020:A01), so that same form can be passed back in through Code or OutlayCode.
    ''' </summary>
    Public Shared Function GetPreviousPlanCodeSQL(Optional ByVal WorkYear As Integer = Nothing, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String

        Dim SQLTxt As String

        Dim WhereTxt As String
        Dim SameYear As Integer
        Dim r1, r2 As String
        Dim SpS() As String

        ' A SelectField that does not start with a comma replaces the whole column list. One that
        ' starts with a comma, such as ",A.plnLevel", is appended after the Code and Name columns
        ' instead.
        If Not (SelectField = Nothing OrElse SelectField.StartsWith(",")) Then
            SQLTxt = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' Prefixes each code with its version and the separator, so version 2020 with ":"
                ' puts "2020:" in front of the plan code. LTRIM removes the leading padding that
                ' STR adds.
                SQLTxt = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & SqlQuote(JoinCodeFlag) & "'+"
            Else
                SQLTxt = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' When a direct parent row C exists, the name shows the parent name, a full-width
                ' dash, then the row's own name. Otherwise only the row's own name is shown.
                SQLTxt &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SQLTxt &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                SQLTxt &= SelectField
            End If
        End If

        ' Only visa rows whose acm year is later than their outlay year take part. A plan row
        ' matches when the visa's outlay year is 0 or equals the row's version. It must also be
        ' that the visa has no plan code, or the visa's plan code starts with A's code, so A is
        ' either the visa's code or one of its ancestors.
        SQLTxt &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear" & _
" JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"

        If GetFlag > 0 Then
            ' B is any row of the same version whose code extends A's code by at least one
            ' character, that is, a descendant of A. The GetFlag checks near the end use B to tell
            ' leaves from parents.
            SQLTxt &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' If atoi reads the level as a non-zero number, it becomes a lower bound, so "3"
                ' gives plnLevel >= 3. Any other text is pasted in as a raw operator and operand,
                ' such as "IN (1,2)". Because this sits in the ON clause, it limits which B rows
                ' match, not which A rows are returned.
                If atoi(LevelStr) <> Nothing Then
                    SQLTxt &= " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    SQLTxt &= " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            ' C is A's direct parent: same version, a shorter code that A extends, and a level
            ' exactly one less.
            SQLTxt &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        WhereTxt = ""
        ' When Code or OutlayCode contains the separator, atoi on that string supplies the
        ' version. Code is checked first and OutlayCode only when Code has no separator. A zero
        ' result leaves oulYear as it was passed.
        If JoinCodeFlag <> "" Then
            SameYear = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                SameYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                SameYear = atoi(OutlayCode)
            End If
            If SameYear <> Nothing Then
                oulYear = SameYear
            End If
        End If
        ' A work year of zero, which is the default, is taken from GetWorkCYear for the given date
        ' text.
        If WorkYear = Nothing Then
            WorkYear = GetWorkCYear(DateStr)
        End If
        WhereTxt = " W.acmYear=" & WorkYear

        If DateStr <> Nothing Then
            ' Text of the form "a,b" gives a range: r1 comes from the first part with argument 1,
            ' and r2 from the second part with argument 31. A single date supplies both bounds.
            ' The filter keeps codes created no later than r2 that are either not stopped ('Y') or
            ' were stopped after r1, that is, codes in force at some point in the range.
            If DateStr.IndexOf(",") >= 0 Then
                SpS = DateStr.Split(",")
                r1 = StrToDate(SpS(0), 1)
                r2 = StrToDate(SpS(1), 31)
            Else
                r1 = StrToDate(DateStr, 1)
                r2 = StrToDate(DateStr, 31)
            End If
            WhereTxt &= "  AND (ISNULL( A.plnCreateDate,'')<='" & r2 & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & r1 & "') ) "

        End If
        If Code <> Nothing Then
            ' For a code such as "2020:A01%", only the text after the first separator, "A01%", is
            ' matched. Any wildcards the caller includes still work because LIKE is used.
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                WhereTxt &= " AND A.plnPlanCode Like '" & SqlQuote(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                WhereTxt &= " AND A.plnPlanCode Like '" & SqlQuote(Code) & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> Nothing Then
                WhereTxt &= " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                WhereTxt &= " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            ' The department is matched on the budget unit. When the budget unit is null or empty,
            ' the work unit is used instead.
            WhereTxt &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & SqlQuote(DepCode) & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                WhereTxt &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & SqlQuote(OutlayCode.Split(JoinCodeFlag)(1)) & "')"
            Else
                WhereTxt &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & SqlQuote(OutlayCode) & "')"
            End If
        End If
        ' Filter is appended as raw SQL and can refer to the aliases W, M and A, and to B and C
        ' when those are joined.
        If Filter <> Nothing Then
            WhereTxt &= " AND " & Filter
        End If
        If WhereTxt <> Nothing Then
            SQLTxt &= " WHERE (" & WhereTxt & ")"
        Else
            SQLTxt &= " WHERE 1=1 "
        End If
        ' GetFlag 2 also admits A rows that have a descendant B meeting the same conditions. To do
        ' this, each " A." in the where text, including any inside Filter, is rewritten to " B.",
        ' while conditions on W and M stay as they are. GetFlag 1 keeps only leaves (rows with no
        ' B), or, with FullNameFlag, also rows that have a direct parent C.
        If GetFlag = 2 Then
            SQLTxt &= " OR (" & WhereTxt.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SQLTxt &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SQLTxt &= " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return SQLTxt


    End Function
    ''' <summary>
    ''' Returns the plan codes a department may use. It first tries the account-code query. If that
    ''' yields no rows and OnlyAccPlanFlag is False, it decides once per session and table extension
    ''' whether account codes exist for the version; when they do not, it falls back to the whole
    ''' plan-code table. Two session values are involved: _ShowCodeStyle, and _actAccCodeFlag with
    ''' the extension appended.
    ''' </summary>
    Public Shared Function GetDepPlanDT(Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal parLevel As String = Nothing, Optional ByVal parJoinFlag As String = Nothing, Optional ByVal parFullName As Boolean = True, Optional ByVal parGetFlag As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal OnlyAccPlanFlag As Boolean = False, Optional ByVal parShowAllLevel As Boolean = False, Optional ByVal parAddPreviousYearDataFlag As Boolean = False _
, Optional ByVal parTableName As String = "codPlanCode" _
, Optional ByVal parTableNameExtention As String = "" _
, Optional ByVal parUpLevelCodeExtention As String = "*" _
) As DataTable

        Dim SQLTxt As String
        Dim SameYear As Integer
        Dim DT As DataTable

        ' Caches the ShowCodeStyle app setting in the session on first use. Appending "" turns a
        ' missing setting into an empty string. Style "1" shows the alias number instead of the
        ' plan code in names.
        If System.Web.HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then
            System.Web.HttpContext.Current.Session("_ShowCodeStyle") = System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
        End If

        ' A missing or positive flag means account codes are taken to exist, so the account-code
        ' query runs first. A flag of 0 skips this block and goes straight to the fallback below.
        If System.Web.HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) Is Nothing OrElse System.Web.HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) > 0 Then
            SQLTxt = GetAccPlanCodeSQL(parDepCode, Nothing, Nothing, parLevel, parDate, parOulYear, parPlanCode, parSelectTxt, parWhereTxt, parGetFlag, parFullName, parJoinFlag, System.Web.HttpContext.Current.Session("_ShowCodeStyle"), parTableName, parTableNameExtention)

            ' Wraps the inner query as DS and joins every plan row whose "version:code" is a
            ' prefix of DS.Code, so each result also brings in its ancestors. Ancestor codes get
            ' parUpLevelCodeExtention appended: DS.Code "2020:A0102" with parent A01 yields
            ' "2020:A01*" alongside "2020:A0102". The prefix test uses ':' directly, so it only
            ' lines up when the inner codes were built with ':' as the join flag.
            If parShowAllLevel Then
                If System.Web.HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                    SQLTxt = " Select Distinct " & _
                    vbCrLf & "       Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode " & _
                    vbCrLf & "           +  (Case When DS.Code <> Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode Then '" & SqlQuote(parUpLevelCodeExtention) & "' Else '' End ) " & _
                    vbCrLf & "            As Code    " & _
                    vbCrLf & "       , IsNull(P.plnAliasNo, P.plnPlanCode) + ' '+ P.plnPlanName " & _
                    vbCrLf & "       From   " & _
                    vbCrLf & "           ( " & _
                    vbCrLf & SQLTxt & _
                    vbCrLf & "            ) DS " & _
                    vbCrLf & "         Left Join codPlanCode" & parTableNameExtention & " P " & _
                    " On DS.Code Like Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode +'%' " & _
                    vbCrLf
                Else
                    SQLTxt = " Select Distinct " & _
                    vbCrLf & "       Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode " & _
                    vbCrLf & "           +  (Case When DS.Code <> Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode Then '" & SqlQuote(parUpLevelCodeExtention) & "' Else '' End ) " & _
                    vbCrLf & "            As Code    " & _
                    vbCrLf & "       , IsNull(P.plnPlanCode,'') + ' '+ P.plnPlanName " & _
                    vbCrLf & "       From   " & _
                    vbCrLf & "           ( " & _
                    vbCrLf & SQLTxt & _
                    vbCrLf & "            ) DS " & _
                    vbCrLf & "         Left Join codPlanCode" & parTableNameExtention & " P " & _
                    " On DS.Code Like Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode +'%' " & _
                    vbCrLf
                End If
            End If
            ' Sorts by the caller's ORDER BY text, or by the first column when none is given.
            SQLTxt &= " Order By " & IIf(parOrderTxt <> Nothing, parOrderTxt, "1") & " "

            DT = GetDbTable(SQLTxt)

        End If

        If OnlyAccPlanFlag = False AndAlso (DT Is Nothing OrElse DT.Rows.Count = 0) Then

            ' The flag is computed only the first time for this table extension. Later calls in
            ' the same session reuse it, whatever year they ask for.
            If System.Web.HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) Is Nothing Then
                ' When no year is given, a plan code containing the separator, such as "2021:A01",
                ' supplies the version through atoi. Otherwise the current work year is used.
                If parOulYear = Nothing AndAlso parJoinFlag <> "" AndAlso parPlanCode <> Nothing Then
                    SameYear = 0
                    If parPlanCode <> Nothing AndAlso parPlanCode.IndexOf(parJoinFlag) >= 0 Then
                        SameYear = atoi(parPlanCode)
                    End If
                    If SameYear <> Nothing Then
                        parOulYear = SameYear
                    End If
                End If
                If parOulYear = Nothing Then
                    parOulYear = GetWorkCYear()
                End If
                ' Stores the matching account-code version, or 0 when actAccCode has no row for
                ' that version, since Val of an empty result is 0.
                System.Web.HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) = Val(GetDbVal("Select Top 1 accCodeVer From actAccCode" & parTableNameExtention & " Where accCodeVer=" & parOulYear) & "")
            End If
            ' Only a flag of 0 runs the plain plan-code query. With a positive flag, an account
            ' query that returned nothing leaves the result unchanged.
            If System.Web.HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) = 0 Then
                SQLTxt = GetPlanCodeSQL(parLevel, parDate, parOulYear, parPlanCode, parSelectTxt, parWhereTxt, parGetFlag, parFullName, parJoinFlag, System.Web.HttpContext.Current.Session("_ShowCodeStyle"), parTableName, parTableNameExtention)

                If parShowAllLevel Then
                    If System.Web.HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                        SQLTxt = " Select Distinct " & _
                        vbCrLf & "       Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode " & _
                        vbCrLf & "           +  (Case When DS.Code <> Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode Then '" & SqlQuote(parUpLevelCodeExtention) & "' Else '' End ) " & _
                        vbCrLf & "            As Code    " & _
                        vbCrLf & "       , IsNull(P.plnAliasNo, P.plnPlanCode) + ' '+ P.plnPlanName " & _
                        vbCrLf & "       From   " & _
                        vbCrLf & "           ( " & _
                        vbCrLf & SQLTxt & _
                        vbCrLf & "            ) DS " & _
                        vbCrLf & "         Left Join codPlanCode" & parTableNameExtention & " P " & _
                        " On DS.Code Like Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode +'%' " & _
                        vbCrLf
                    Else
                        SQLTxt = " Select Distinct " & _
                        vbCrLf & "       Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode " & _
                        vbCrLf & "           +  (Case When DS.Code <> Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode Then '" & SqlQuote(parUpLevelCodeExtention) & "' Else '' End ) " & _
                        vbCrLf & "            As Code    " & _
                        vbCrLf & "       , IsNull(P.plnPlanCode,'') + ' '+ P.plnPlanName " & _
                        vbCrLf & "       From   " & _
                        vbCrLf & "           ( " & _
                        vbCrLf & SQLTxt & _
                        vbCrLf & "            ) DS " & _
                        vbCrLf & "         Left Join codPlanCode" & parTableNameExtention & " P " & _
                        " On DS.Code Like Convert(varchar, P.codCodeVer) +':'+ P.plnPlanCode +'%' " & _
                        vbCrLf
                    End If
                End If
                SQLTxt &= " Order By " & IIf(parOrderTxt <> Nothing, parOrderTxt, "1") & " "


                DT = GetDbTable(SQLTxt)
            End If
        End If

        Return DT

    End Function
#End Region

#Region "Get SQL String"
    ''' <summary>
    ''' Builds a query for plan codes linked to account-code rows W, optionally narrowed by
    ''' department, team kind and outlay code. The version, date, code and level filters work as in
    ''' GetPlanCodeSQL, apart from the differences noted below.
    ''' </summary>
    Public Shared Function GetAccPlanCodeSQL(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":" _
, Optional ByVal parShowNameStyle As String = "0" _
, Optional ByVal parTableName As String = "codPlanCode" _
, Optional ByVal parTableNameExtention As String = "" _
) As String

        Dim SQLTxt As String

        Dim WhereTxt As String
        Dim SameYear As Integer
        Dim r1, r2 As String
        Dim SpS() As String

        If Not (SelectField = Nothing OrElse SelectField.StartsWith(",")) Then
            SQLTxt = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                SQLTxt = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & SqlQuote(JoinCodeFlag) & "'+"
            Else
                SQLTxt = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                SQLTxt &= "A.plnPlanCode as Code," & IIf(parShowNameStyle = "1", "IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") & " +' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SQLTxt &= "A.plnPlanCode as Code, " & IIf(parShowNameStyle = "1", "IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") & " +' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                SQLTxt &= SelectField
            End If
        End If

        ' Only account rows with no children (accChildCnt null or not above 0) are used. A plan
        ' row matches when W's version is 0 or equals the row's version. It must also be that W's
        ' plan code is empty, or one code is a prefix of the other, so both ancestors and
        ' descendants of the account's plan code come back.
        SQLTxt &= " FROM actAccCode" & parTableNameExtention & " W" _
                          & " JOIN codPlanCode" & parTableNameExtention & " A ON IsNull(W.accChildCnt,0) <=0 " & vbCrLf _
                          & "                                   And (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer)  " & vbCrLf _
                          & "                                   AND (W.accPlanCode='' or  W.accPlanCode Like A.plnPlanCode+'%' or  A.plnPlanCode Like W.accPlanCode +'%')"

        If FullNameFlag Then
            SQLTxt &= " LEFT OUTER JOIN codPlanCode" & parTableNameExtention & " C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        If JoinCodeFlag <> "" Then
            SameYear = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                SameYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                SameYear = atoi(OutlayCode)
            End If
            If SameYear <> Nothing Then
                oulYear = SameYear
            End If
        End If

        ' When no version is given, the latest version not after the work year of DateStr is read
        ' from the table. Val turns an empty result into 0.
        If oulYear = Nothing Then
            oulYear = CInt(Val(GetDbVal("(SELECT Max(codCodeVer) FROM codPlanCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") ") & ""))
        End If

        ' A negative version means "this version or earlier", so -2020 gives codCodeVer <= 2020. A
        ' zero version, meaning none was found, falls through to a subquery that resolves to 0
        ' when the table has no earlier version.
        If oulYear < 0 Then
            WhereTxt = " A.codCodeVer<=" & oulYear * -1
        Else
            If oulYear = Nothing Then
                WhereTxt = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM codPlanCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            Else
                WhereTxt = " A.codCodeVer=" & oulYear
            End If
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                SpS = DateStr.Split(",")
                r1 = StrToDate(SpS(0), 1)
                r2 = StrToDate(SpS(1), 31)
            Else
                r1 = StrToDate(DateStr, 1)
                r2 = StrToDate(DateStr, 31)
            End If
            ' Uses the same in-force test as the previous-plan query, except that a stopped code
            ' is marked with '1' here.
            WhereTxt &= " AND (ISNULL( A.plnCreateDate,'')<='" & r2 & "' AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & r1 & "')) "

        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                WhereTxt &= " AND ( A.plnPlanCode Like '" & SqlQuote(Code.Split(JoinCodeFlag)(1)) & "' "
                ' With GetFlag 2 the code filter also accepts ancestors, because a row matches
                ' when the given code starts with its plan code. For example, "A0102" also returns
                ' A01 and A.
                If GetFlag = 2 Then
                    WhereTxt &= " Or  '" & SqlQuote(Code.Split(JoinCodeFlag)(1)) & "' Like A.plnPlanCode+'%' "
                End If
                WhereTxt &= ")"
            Else
                WhereTxt &= " AND ( A.plnPlanCode Like '" & SqlQuote(Code) & "' "
                If GetFlag = 2 Then
                    WhereTxt &= " Or '" & SqlQuote(Code) & "' Like A.plnPlanCode +'%'  "
                End If
                WhereTxt &= ")"
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> Nothing Then
                ' A numeric level here also requires plnLevelEnd to be at most 99.
                WhereTxt &= " AND ( A.plnLevel >=" & atoi(LevelStr) & " And A.plnLevelEnd <=99) "
            Else
                WhereTxt &= " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            ' An empty department or team kind on the account row matches any value passed in.
            WhereTxt &= " AND (W.accDepCode='' OR W.accDepCode = '" & SqlQuote(DepCode) & "')"
        End If
        If TeamKind <> Nothing Then
            WhereTxt &= " AND (W.polTeamKind='' OR W.polTeamKind Like '" & SqlQuote(TeamKind) & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                WhereTxt &= " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlQuote(OutlayCode.Split(JoinCodeFlag)(1)) & "')"
            Else
                WhereTxt &= " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlQuote(OutlayCode) & "')"
            End If
        End If
        If Filter <> Nothing Then
            WhereTxt &= " AND " & Filter
        End If

        SQLTxt &= " WHERE (" & WhereTxt & ")"
        ' GetFlag 2 adds nothing here, since ancestors are already handled in the code filter.
        ' GetFlag 1 keeps leaf plan rows: those with plnChildCnt not above 0, or, when that column
        ' is null, those where at most one row in the same version has a code starting with A's
        ' code, which is A itself. With FullNameFlag, rows with a direct parent C are kept as
        ' well.
        If GetFlag = 2 Then
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SQLTxt &= "  And  (C.plnPlanCode IS NOT NULL  OR  " & vbCrLf & _
                        "                            (A.plnChildCnt<=0  " & vbCrLf & _
                        "                                           OR " & vbCrLf & _
                        "                                   (A.plnChildCnt IS NULL AND  " & vbCrLf & _
                        "                                       ISNULL((SELECT COUNT(*) FROM codPlanCode" & parTableNameExtention & "  Z " & vbCrLf & _
                        "                                       WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer)) " & vbCrLf & _
                        "                                       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(Ltrim(A.plnPlanCode),'')+'%' " & vbCrLf & _
                        "                                      ),1)<=1) " & vbCrLf & _
                        "                           )  " & vbCrLf & _
                        "   ) " & vbCrLf
            Else
                SQLTxt &= "                         And   (A.plnChildCnt<=0  " & vbCrLf & _
                        "                                           OR " & vbCrLf & _
                        "                                   (A.plnChildCnt IS NULL AND  " & vbCrLf & _
                        "                                       ISNULL((SELECT COUNT(*) FROM codPlanCode" & parTableNameExtention & "  Z " & vbCrLf & _
                        "                                       WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer)) " & vbCrLf & _
                        "                                       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(Ltrim(A.plnPlanCode),'')+'%' " & vbCrLf & _
                        "                                      ),1)<=1) " & vbCrLf & _
                        "                           )  " & vbCrLf
            End If
        End If

        Return SQLTxt


    End Function

    ''' <summary>
    ''' Builds a query over the plan-code table alone. The version comes from a "version:code" Code,
    ''' from the oulYear argument, or else from the latest version not after the work year of
    ''' DateStr. The Code and Name columns have the same shape as in GetAccPlanCodeSQL, so callers
    ''' can switch between the two.
    ''' </summary>
    Public Shared Function GetPlanCodeSQL(Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":" _
        , Optional ByVal parShowNameStyle As String = "0" _
        , Optional ByVal parTableName As String = "codPlanCode" _
        , Optional ByVal parTableNameExtention As String = "" _
        ) As String

        Dim SQLTxt As String

        Dim WhereTxt As String
        Dim SameYear As Integer
        Dim r1, r2 As String
        Dim SpS() As String

        If Not (SelectField = Nothing OrElse SelectField.StartsWith(",")) Then
            SQLTxt = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                SQLTxt = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & SqlQuote(JoinCodeFlag) & "'+"
            Else
                SQLTxt = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                SQLTxt &= "A.plnPlanCode as Code," & IIf(parShowNameStyle = "1", " IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") & "+' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SQLTxt &= "A.plnPlanCode as Code," & IIf(parShowNameStyle = "1", " IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") & "+' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                SQLTxt &= SelectField
            End If
        End If

        SQLTxt &= " FROM codPlanCode" & parTableNameExtention & " A"

        ' Unlike the other builders, a numeric level here keeps rows at or above that level or
        ' with plnLevelEnd at or below it. For example, "2" keeps rows with plnLevel >= 2 or
        ' plnLevelEnd <= 2.
        If GetFlag > 0 Then
            SQLTxt &= " LEFT OUTER JOIN codPlanCode" & parTableNameExtention & " B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"

            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> Nothing Then
                    SQLTxt &= " AND ( A.plnLevel >=" & atoi(LevelStr) & " or  A.plnLevelEnd <=" & atoi(LevelStr) & " ) "
                Else
                    SQLTxt &= " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            SQLTxt &= " LEFT OUTER JOIN codPlanCode" & parTableNameExtention & " C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        ' Only Code can set the version here, because this query has no outlay code.
        If JoinCodeFlag <> "" AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
            SameYear = atoi(Code)
            If SameYear <> Nothing Then
                oulYear = SameYear
            End If
        End If

        If oulYear = Nothing Then
            oulYear = CInt(Val(GetDbVal("(SELECT Max(codCodeVer) FROM codPlanCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") ") & ""))
        End If

        If oulYear < 0 Then
            WhereTxt = " A.codCodeVer<=" & oulYear * -1
        Else
            If oulYear = Nothing Then
                WhereTxt = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0)  FROM codPlanCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            Else
                WhereTxt = " A.codCodeVer=" & oulYear
            End If
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                SpS = DateStr.Split(",")
                r1 = StrToDate(SpS(0), 1)
                r2 = StrToDate(SpS(1), 31)
            Else
                r1 = StrToDate(DateStr, 1)
                r2 = StrToDate(DateStr, 31)
            End If
            WhereTxt &= " AND (ISNULL( A.plnCreateDate,'')<='" & r2 & "' AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & r1 & "')) "

        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                WhereTxt &= " AND A.plnPlanCode Like '" & SqlQuote(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                WhereTxt &= " AND A.plnPlanCode Like '" & SqlQuote(Code) & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> Nothing Then
                WhereTxt &= " AND ( A.plnLevel >=" & atoi(LevelStr) & "  or  A.plnLevelEnd <=" & atoi(LevelStr) & " ) "
            Else
                WhereTxt &= " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        If Filter <> Nothing Then
            WhereTxt &= " AND " & Filter
        End If

        SQLTxt &= " WHERE (" & WhereTxt & ")"
        ' Handles leaves and descendants in the same way as GetPreviousPlanCodeSQL, using alias B
        ' of the plan table.
        If GetFlag = 2 Then
            SQLTxt &= " OR (" & WhereTxt.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SQLTxt &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SQLTxt &= " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return SQLTxt


    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a SQL string literal, for example it's
    ''' becomes it''s. Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal parValue As String) As String
        If parValue = Nothing Then
            Return parValue
        End If
        Return parValue.Replace("'", "''")
    End Function
#End Region
    ''' <summary>
    ''' Runs the account-code query first and, if it returns a table with zero rows, then runs the
    ''' plain plan-code query with the same filters. Both queries are sorted by the first column,
    ''' and Conn is passed by reference to GetDbTable each time.
    ''' </summary>
    Public Shared Function GetAccPlanCodeDT(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal parShowAllLevel As Boolean = False _
, Optional ByVal parTableName As String = "codPlanCode" _
, Optional ByVal parTableNameExtention As String = "" _
, Optional ByRef Conn As SqlConnection = Nothing _
) As DataTable
        Dim SQLTxt As String
        Dim DT As DataTable

        SQLTxt = GetAccPlanCodeSQL(DepCode, TeamKind, OutlayCode, LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parShowAllLevel _
        , parTableName _
        , parTableNameExtention _
        ) & " ORDER BY 1"

        DT = GetDbTable(SQLTxt, Nothing, Conn)

        ' If the first query returns Nothing, that result is returned as is, without trying the
        ' fallback.
        If DT IsNot Nothing AndAlso DT.Rows.Count = 0 Then
            SQLTxt = GetPlanCodeSQL(LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parShowAllLevel _
                    , parTableName _
                    , parTableNameExtention _
            ) & " ORDER BY 1"

            DT = GetDbTable(SQLTxt, Nothing, Conn)
        End If

        Return DT

    End Function

End Class
