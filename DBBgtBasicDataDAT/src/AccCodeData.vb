Imports System.Data.SqlClient
Imports ToolsFun
''' <summary>
''' Builds SELECT statements that list budget plan codes and outlay codes for one code version,
''' either straight from the code tables or limited through the estAccCode mapping table, and runs
''' some of them to return DataTables. Each SQL builder follows the same steps: pick the column
''' list, join the code table A to itself as B (longer codes under A) and C (the direct parent),
''' turn a version number into a WHERE fragment, add date, code, level and caller filters, then use
''' GetFlag to keep leaf rows or rows that match through their descendants. GetDepPlanDT and
''' GetAccOutlayCodeDT run a mapping-limited query first and fall back to a plain code-table query
''' when it yields nothing. When no version is given, a builder asks the database for the newest
''' version at or before the working year of DateStr, so building the SQL can itself cost a database
''' round trip.
''' </summary>
Public Class AccCodeData
    ''' <summary>
    ''' Doubles every single quote so caller text can sit inside a '...' literal, e.g. a'b becomes
    ''' a''b. Nothing is returned as Nothing and joins into the SQL as empty text.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal Value As String) As String
        If Value Is Nothing Then Return Value
        Return Value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Returns plan-code SQL without ORDER BY, limited to codes reached from estAccCode rows.
    ''' DepCode, TeamKind and OutlayCode narrow which mapping rows count. In those mapping columns
    ''' an empty value or a version of 0 matches anything.
    ''' </summary>
    Shared Function GetPlanFrmEstAccCodeSql(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal parCodeType As String = "1,2", Optional ByVal parAgentNo As String = Nothing, Optional ByVal parTableName As String = "codPlanCode") As String

        Dim strsql As String
        Dim strPlanCodeType As String = ""
        ' Turns the code-type list into a filter, e.g. "1,2" gives " And A.plnCodeType In
        ' ('1','2') " and "3" gives " And A.plnCodeType = '3'".
        If parCodeType <> Nothing Then
            ' IndexOf > 0 needs a comma after the first character. A value that starts with a
            ' comma falls to the single-value branch and is compared as one literal.
            If parCodeType.IndexOf(",") > 0 Then
                Dim IntType() As String
                IntType = Split(parCodeType, ",")
                For i As Integer = 0 To UBound(IntType)
                    If strPlanCodeType <> "" Then : strPlanCodeType += ","
                    End If
                    strPlanCodeType += "'" & SqlLiteral(IntType(i)) & "'"
                Next
                strPlanCodeType = " And A.plnCodeType In (" & strPlanCodeType & ") "
            Else
                strPlanCodeType = " And A.plnCodeType = '" & SqlLiteral(parCodeType) & "'"
            End If
        End If
        ' A missing SelectField, or one starting with a comma, keeps the default DISTINCT Code and
        ' Name columns and appends the extra columns. Any other SelectField replaces the column
        ' list and drops DISTINCT.
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                ' With a separator, the Code column becomes version, separator and code, e.g.
                ' version 3 and code A01 give "3:A01". The methods below read this composite form
                ' back from Code, OutlayCode and PlanCode.
                strsql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strsql = "SELECT DISTINCT "
            End If
            If FullNameFlag = True Then
                ' When a direct parent C exists, Name shows the parent name and the own name
                ' joined by '－'. Top-level codes show only their own name.
                strsql = strsql & "A.plnPlanCode as Code,A.plnPlanCode +' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strsql = strsql & "A.plnPlanCode as Code,A.plnPlanCode +' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then : strsql += SelectField
            End If
        Else
            strsql = "SELECT " & SelectField
        End If
        ' A mapping row W matches plan A when its version is 0 or equal to A's, and its plan code
        ' is empty or starts with A's code. So A is either W's own code or an ancestor of it.
        strsql += " FROM estAccCode W JOIN " & parTableName & " A ON (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer) AND (W.accPlanCode='' or  W.accPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B holds every longer code of the same version that starts with A's code. GetFlag
            ' uses it to tell leaves apart, since a leaf has no B match.
            strsql += " LEFT OUTER JOIN " & parTableName & " B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            ' This level condition is appended to the ON clause of B. It limits which A rows can
            ' find children, not which A rows are returned.
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    strsql += "  AND ( A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " And  A.plnLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & " ) "
                Else
                    strsql += " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag = True Then
            ' C is the code one level above A whose code is a prefix of A's code, i.e. A's direct
            ' parent, which feeds the full Name.
            strsql += " LEFT OUTER JOIN " & parTableName & " C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim Wheresql As String
        ' A composite Code, or failing that a composite OutlayCode, is passed to StrFun.atoi. A
        ' nonzero result overrides the oulYear argument.
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        ' With no version yet, the newest version at or before the working year of DateStr is
        ' fetched now. Val of the result plus "" turns an empty or null result into 0.
        If oulYear = 0 Then
            Dim Sql As String = "(SELECT Max(codCodeVer) FROM " & parTableName & " WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
            Dim Cn As SqlConnection = Nothing, Trans As SqlTransaction = Nothing
            oulYear = Val(MsDbFun.GetDbVal(Sql, Nothing, Cn, Trans, -1) & "")
        End If
        ' Negative means "up to" that version, e.g. -5 gives A.codCodeVer<=5. A positive value is
        ' matched exactly. A zero left after the lookup defers to the same subquery inside the
        ' SQL.
        If oulYear < 0 Then
            Wheresql = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Wheresql = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM " & parTableName & " WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
        Else
            Wheresql = " A.codCodeVer=" & oulYear
        End If
        ' "a,b" takes the start from a and the end from b; a single value supplies both. StrToDate
        ' is given 1 for the start and 31 for the end.
        If DateStr <> Nothing Then
            Dim StrDateArr() As String
            Dim strDateS As String, strDateE As String
            If DateStr.IndexOf(",") >= 0 Then
                StrDateArr = DateStr.Split(","c)
                strDateS = WebDateFun.StrToDate(StrDateArr(0), 1)
                strDateE = WebDateFun.StrToDate(StrDateArr(1), 31)
            Else
                strDateS = WebDateFun.StrToDate(DateStr, 1)
                strDateE = WebDateFun.StrToDate(DateStr, 31)
            End If
            ' Keeps codes created on or before the end date and either not stopped or stopped
            ' after the start. A null create date becomes '', which sorts before any date.
            Wheresql += " AND (ISNULL( A.plnCreateDate,'')<='" & strDateE & "' AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & strDateS & "')) "
        End If
        ' Code is matched with LIKE, so the caller may pass % patterns. For a composite value,
        ' only the part after the first separator is matched.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND A.plnPlanCode Like '" & SqlLiteral(Code.Split(CChar(JoinCodeFlag))(1)) & "' "
            Else
                Wheresql += " AND A.plnPlanCode Like '" & SqlLiteral(Code) & "' "
            End If
        End If
        ' A numeric level keeps rows whose plnLevel is at least N or whose plnLevelEnd is at most
        ' N. When atoi gives 0, LevelStr is pasted after A.plnLevel as an operator and value.
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                Wheresql += " AND ( A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " Or A.plnLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & "  ) "
            Else
                Wheresql += " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        ' An empty department or team kind on a mapping row acts as a wildcard. A given TeamKind
        ' is compared with LIKE.
        If DepCode <> Nothing Then Wheresql += " AND (W.accTeaCode='' OR W.accTeaCode = '" & SqlLiteral(DepCode) & "')"
        If TeamKind <> Nothing Then Wheresql += " AND (W.polTeamKind='' OR W.polTeamKind Like '" & SqlLiteral(TeamKind) & "')"

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlLiteral(OutlayCode.Split(CChar(JoinCodeFlag))(1)) & "')"
            Else
                Wheresql += " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlLiteral(OutlayCode) & "')"
            End If
        End If
        ' Filter is raw SQL added inside the grouped condition. Under GetFlag 2 any " A." in it is
        ' also rewritten to B.
        If Filter <> Nothing Then Wheresql += " AND " & Filter
        ' The double opening parenthesis leaves one group open, so the GetFlag conditions below
        ' join the base condition before the closing parenthesis is added.
        strsql += " WHERE ((" & Wheresql & ")"
        If GetFlag = 2 Then
            ' GetFlag 2 also keeps A when a descendant B meets the same conditions. This works by
            ' text replacement, so every A reference in Wheresql needs a leading space; W
            ' conditions stay unchanged.
            strsql += " OR (" & Wheresql.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' GetFlag 1 keeps leaves (no B). With full names it also keeps any code that has a
            ' direct parent C.
            If FullNameFlag = True Then
                strsql += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strsql += " AND B.plnPlanCode IS NULL"
            End If
        End If
        strsql += ")"
        If parCodeType <> Nothing Then
            ' The code-type filter comes after the closing parenthesis. It therefore applies to
            ' the whole grouped condition, including the GetFlag 2 alternative.
            If strPlanCodeType <> "" Then strsql += strPlanCodeType
        End If
        Return strsql
    End Function
    ''' <summary>
    ''' Same query shape as GetPlanFrmEstAccCodeSql, but it reads the plan table alone with no
    ''' estAccCode mapping. The code-type filter goes inside the WHERE group here, and GetFlag 2
    ''' adds no condition.
    ''' </summary>
    Shared Function GetPlanCodeFrmCodBgtPlanSql(Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1 _
                                    , Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal parCodeType As String = "1,2", Optional ByVal parAgentNo As String = Nothing, Optional ByVal parTableName As String = "codPlanCode") As String
        Dim strsql As String
        Dim strPlanCodeType As String = ""
        If parCodeType <> Nothing Then
            If parCodeType.IndexOf(",") > 0 Then
                Dim IntType() As String
                IntType = Split(parCodeType, ",")
                For i As Integer = 0 To UBound(IntType)
                    If strPlanCodeType <> "" Then : strPlanCodeType += ","
                    End If
                    strPlanCodeType += "'" & SqlLiteral(IntType(i)) & "'"
                Next
                strPlanCodeType = " And A.plnCodeType In (" & strPlanCodeType & ") "
            Else
                strPlanCodeType = " And A.plnCodeType = '" & SqlLiteral(parCodeType) & "'"
            End If
        End If
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                strsql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strsql = "SELECT DISTINCT "
            End If
            If FullNameFlag = True Then
                strsql = strsql & "A.plnPlanCode as Code,A.plnPlanCode +' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strsql = strsql & "A.plnPlanCode as Code,A.plnPlanCode +' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then : strsql = strsql & SelectField
            End If
        Else
            strsql = "SELECT " & SelectField
        End If
        ' No mapping join here, so every plan code of the resolved version can appear.
        strsql = strsql & " FROM " & parTableName & "  A"
        If GetFlag > 0 Then
            strsql += " LEFT OUTER JOIN " & parTableName & " B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    strsql += " AND ( A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " or  A.plnLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & " ) "
                Else
                    strsql += " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag = True Then
            strsql += " LEFT OUTER JOIN " & parTableName & " C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim Wheresql As String
        ' Only Code can supply the version here, through StrFun.atoi on its composite form.
        If JoinCodeFlag <> "" AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
            Dim intYear As Integer = ToolsFun.StrFun.atoi(Code)
            If intYear <> 0 Then oulYear = intYear
        End If
        If oulYear = 0 Then
            Dim Sql As String = "(SELECT Max(codCodeVer) FROM " & parTableName & "  WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
            Dim Cn As SqlConnection = Nothing, Trans As SqlTransaction = Nothing
            oulYear = Val(MsDbFun.GetDbVal(Sql, Nothing, Cn, Trans, -1) & "")
        End If
        If oulYear < 0 Then
            Wheresql = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Wheresql = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0)  FROM " & parTableName & " WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
        Else
            Wheresql = " A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            Dim StrDateArr() As String
            Dim strDateS As String, strDateE As String
            If DateStr.IndexOf(",") >= 0 Then
                StrDateArr = DateStr.Split(","c)
                strDateS = WebDateFun.StrToDate(StrDateArr(0), 1)
                strDateE = WebDateFun.StrToDate(StrDateArr(1), 31)
            Else
                strDateS = WebDateFun.StrToDate(DateStr, 1)
                strDateE = WebDateFun.StrToDate(DateStr, 31)
            End If
            Wheresql += " AND (ISNULL( A.plnCreateDate,'')<='" & strDateE & "' AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & strDateS & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND A.plnPlanCode Like '" & SqlLiteral(Code.Split(CChar(JoinCodeFlag))(1)) & "' "
            Else
                Wheresql += " AND A.plnPlanCode Like '" & SqlLiteral(Code) & "' "
            End If
        End If
        ' In this method the code-type filter becomes part of Wheresql rather than being appended
        ' after the closing parenthesis.
        If parCodeType <> Nothing Then
            If strPlanCodeType <> "" Then Wheresql += strPlanCodeType
        End If
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                Wheresql += " AND ( A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & "  or  A.plnLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & " ) "
            Else
                Wheresql += " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If Filter <> Nothing Then Wheresql += " AND " & Filter
        ' A single parenthesised group is used, so the GetFlag 1 leaf conditions are ANDed outside
        ' it.
        strsql += " WHERE (" & Wheresql & ")"
        If GetFlag = 2 Then

        ElseIf GetFlag = 1 Then
            If FullNameFlag = True Then
                strsql += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strsql += " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return strsql
    End Function


    ''' <summary>
    ''' Returns outlay-code SQL from codOutlayCode alone for the resolved version. It always ends
    ''' with ORDER BY, and parWhereTxt is appended before that. Defaults are GetFlag 2 and full
    ''' names.
    ''' </summary>
    Public Shared Function GetOulFrmCodOulSql(Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing _
                            , Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing _
                            , Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing _
                            , Optional ByVal GetFlag As Integer = 2, Optional ByVal FullNameFlag As Boolean = True _
                            , Optional ByVal JoinCodeFlag As String = ":" _
                            , Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strsql As String
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                strsql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strsql = "SELECT DISTINCT "
            End If
            If FullNameFlag = True Then
                ' Unlike the plan builders, Name holds only names, without the code in front.
                strsql += "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                strsql += "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then strsql += SelectField
        Else
            strsql = "SELECT " & SelectField
        End If
        strsql += " FROM codOutlayCode A"
        If GetFlag > 0 Then
            strsql += " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    ' For outlay codes a numeric level is a lower bound only, both here on the B
                    ' join and in the WHERE below.
                    strsql += " AND  A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & "  "
                Else
                    strsql += " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag = True Then
            strsql += " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        Dim Wheresql As String
        If JoinCodeFlag <> "" AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
            Dim intYear As Integer = ToolsFun.StrFun.atoi(Code)
            If intYear <> 0 Then oulYear = intYear
        End If
        If oulYear = 0 Then
            Dim Sql As String = "(SELECT Max(codCodeVer) FROM codOutlayCode WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
            Dim Cn As SqlConnection = Nothing, Trans As SqlTransaction = Nothing
            ' The lookup result is assigned straight to the Integer, without the Val wrapping used
            ' by the plan builders.
            oulYear = MsDbFun.GetDbVal(Sql, Nothing, Cn, Trans, -1)
        End If
        If oulYear < 0 Then
            Wheresql = "  A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Wheresql = "  A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM codOutlayCode WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
        Else
            Wheresql = "  A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            Dim StrDateArr() As String
            Dim strDateS As String, strDateE As String
            If DateStr.IndexOf(",") >= 0 Then
                StrDateArr = DateStr.Split(","c)
                strDateS = WebDateFun.StrToDate(StrDateArr(0), 1)
                strDateE = WebDateFun.StrToDate(StrDateArr(1), 31)
            Else
                strDateS = WebDateFun.StrToDate(DateStr, 1)
                strDateE = WebDateFun.StrToDate(DateStr, 31)
            End If
            Wheresql += " AND (ISNULL( A.oulCreateDate,'')<='" & strDateE & "' AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & strDateS & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND A.oulOutlayCode Like '" & SqlLiteral(Code.Split(CChar(JoinCodeFlag))(1)) & "' "
            Else
                Wheresql += " AND A.oulOutlayCode Like '" & SqlLiteral(Code) & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                Wheresql += " AND  A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & "   "
            Else
                Wheresql += " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If Filter <> Nothing Then Wheresql += " AND " & Filter

        ' Each GetFlag case writes the whole WHERE clause. Any other GetFlag value uses the base
        ' condition alone.
        If GetFlag = 2 Then
            strsql += "  WHERE ((" & Wheresql & ") OR (" & Wheresql.Replace(" A.", " B.") & "))"
        ElseIf GetFlag = 1 Then
            If FullNameFlag = True Then
                strsql += " WHERE ((" & Wheresql & ")   AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL))"
            Else
                strsql += " WHERE ((" & Wheresql & ")  AND B.oulOutlayCode IS NULL )"
            End If
        Else
            strsql += " WHERE (" & Wheresql & ")"
        End If
        ' parWhereTxt is pasted after the WHERE group unchanged, so it has to start with its own
        ' connector such as " AND ".
        If parWhereTxt <> Nothing Then strsql += parWhereTxt
        ' ORDER BY is always added. With no order text it sorts by the first column.
        strsql += " Order By "
        If parOrderTxt <> Nothing Then
            strsql += parOrderTxt
        Else
            strsql += " 1"
        End If
        Return strsql
    End Function
    ''' <summary>
    ''' Returns outlay-code SQL limited through estAccCode, where DepCode, TeamKind and PlanCode
    ''' narrow the mapping rows. GetFlag 3 tests descendants in the mapping table rather than in the
    ''' code table. ORDER BY is added only when parOrderTxt is given.
    ''' </summary>
    Public Shared Function GetOulFrmAccCodeSql(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing _
                        , Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing _
                        , Optional ByVal GetFlag As Integer = 2, Optional ByVal FullNameFlag As Boolean = True _
                        , Optional ByVal JoinCodeFlag As String = ":" _
                        , Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strsql As String
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                strsql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strsql = "SELECT DISTINCT "
            End If
            If FullNameFlag = True Then
                strsql += "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                strsql += "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then strsql += SelectField
        Else
            strsql = "SELECT " & SelectField
        End If
        ' A mapping row matches outlay A when its version is 0 or equal to A's, and its outlay
        ' code is empty or starts with A's code.
        strsql += " FROM estAccCode W JOIN codOutlayCode A ON (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer) AND (W.accOutlayCode='' or W.accOutlayCode Like A.oulOutlayCode+'%')"
        If GetFlag > 0 Then
            ' GetFlag 3 looks for mapping rows of A's version whose outlay code is longer and
            ' starts with A's code. These rows can be limited to the given department or to
            ' department-wide rows.
            If GetFlag = 3 Then
                strsql += " LEFT OUTER JOIN estAccCode B ON A.codCodeVer=B.accCodeVer AND B.accOutlayCode LIKE A.oulOutlayCode + '_%'"
                If DepCode <> Nothing Then strsql += " AND (B.accTeaCode='' OR B.accTeaCode = '" & SqlLiteral(DepCode) & "')"
            Else
                strsql += " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            End If

            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    strsql += " AND ( A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " And A.oulLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & " )  "
                Else
                    strsql += " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag = True Then
            strsql += " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        Dim Wheresql As String
        ' The version comes from a composite Code first, then from a composite PlanCode.
        If JoinCodeFlag <> Nothing Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = ToolsFun.StrFun.atoi(Code)
            ElseIf PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = ToolsFun.StrFun.atoi(PlanCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        If oulYear = 0 Then
            Dim Sql As String = "(SELECT Max(codCodeVer) FROM codOutlayCode WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
            Dim Cn As SqlConnection = Nothing, Trans As SqlTransaction = Nothing
            oulYear = MsDbFun.GetDbVal(Sql, Nothing, Cn, Trans, -1)
        End If
        If oulYear < 0 Then
            Wheresql = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            ' This subquery has no IsNull. If no version exists at or before the year, it yields
            ' NULL and the equality matches no row.
            Wheresql = " A.codCodeVer=(SELECT Max(codCodeVer) FROM codOutlayCode WHERE codCodeVer<=" & WebDateFun.GetWorkCYear(DateStr, 0) & ") "
        Else
            Wheresql = " A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            Dim StrDateArr() As String
            Dim strDateS As String, strDateE As String
            If DateStr.IndexOf(",") >= 0 Then
                StrDateArr = DateStr.Split(","c)
                strDateS = WebDateFun.StrToDate(StrDateArr(0), 1)
                strDateE = WebDateFun.StrToDate(StrDateArr(1), 31)
            Else
                strDateS = WebDateFun.StrToDate(DateStr, 1)
                strDateE = WebDateFun.StrToDate(DateStr, 31)
            End If
            Wheresql += " AND (ISNULL( A.oulCreateDate,'')<='" & strDateE & "' AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & strDateS & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND A.oulOutlayCode Like '" & SqlLiteral(Code.Split(CChar(JoinCodeFlag))(1)) & "' "
            Else
                Wheresql += " AND A.oulOutlayCode Like '" & SqlLiteral(Code) & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                Wheresql += " AND ( A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & "  And A.oulLevelEnd <=" & ToolsFun.StrFun.atoi(LevelStr) & ") "
            Else
                Wheresql += " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then Wheresql += " AND (W.accTeaCode='' OR W.accTeaCode = '" & SqlLiteral(DepCode) & "')"
        If TeamKind <> Nothing Then Wheresql += " AND (W.polTeamKind='' OR W.polTeamKind Like '" & SqlLiteral(TeamKind) & "')"
        ' PlanCode narrows the mapping by its plan column with LIKE. An empty plan on the mapping
        ' row matches any PlanCode.
        If PlanCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                Wheresql += " AND (W.accPlanCode='' OR W.accPlanCode Like '" & SqlLiteral(PlanCode.Split(CChar(JoinCodeFlag))(1)) & "')"
            Else
                Wheresql += " AND (W.accPlanCode='' OR W.accPlanCode Like '" & SqlLiteral(PlanCode) & "')"
            End If
        End If
        If Filter <> Nothing Then Wheresql += " AND " & Filter
        strsql += " WHERE ((" & Wheresql & ")"
        If GetFlag = 2 Then
            strsql += " OR (" & Wheresql.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag = True Then
                strsql += " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                strsql += " AND B.oulOutlayCode IS NULL"
            End If
        ElseIf GetFlag = 3 Then
            If FullNameFlag = True Then
                strsql += " AND (C.oulOutlayCode IS NOT NULL OR B.accOutlayCode IS NULL)"
            Else
                strsql += " AND B.accOutlayCode IS NULL"
            End If
        End If
        strsql += ")"
        ' parWhereTxt follows the closing parenthesis unchanged, and sorting happens only when
        ' order text is supplied.
        If parWhereTxt <> Nothing Then strsql += parWhereTxt
        If parOrderTxt <> Nothing Then strsql += " Order By " & parOrderTxt
        Return strsql
    End Function
    '--专案名称：查询费用科目代码数据表dt（费用科目代码表 codPlanCode）
    Public Shared Function GetDepPlanDT(Optional ByVal parField As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parDate As String = Nothing _
                                , Optional ByVal parLevel As String = Nothing, Optional ByVal parJoinFlag As String = Nothing, Optional ByVal parFullName As Boolean = True _
                                , Optional ByVal parGetFlag As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByVal OnlyAccPlanFlag As Boolean = False, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parAgentNo As String = Nothing, Optional ByVal parCodeType As String = Nothing, Optional ByVal parTableName As String = "codPlanCode") As DataTable
        ' Returns plan codes as a DataTable: first codes mapped for the agent through estAccCode,
        ' otherwise all plan codes of the version. OnlyAccPlanFlag stops the second query.
        Dim dt As DataTable = Nothing
        ' The mapping query runs only when parAgentNo is given. It filters by department only,
        ' passing Nothing for team kind, outlay code and Code.
        If parAgentNo <> Nothing Then
            ' parCodeType defaults to Nothing here, so no code-type filter is added unless the
            ' caller supplies one. Sorting falls back to the first column.
            Dim Sql As String = GetPlanFrmEstAccCodeSql(parDepCode, Nothing, Nothing, parLevel, parDate, parOulYear, Nothing, parField, parWhereTxt, CInt(parGetFlag), parFullName, parJoinFlag, parCodeType, parAgentNo, parTableName) + " ORDER BY " + CStr(IIf(parOrderTxt <> Nothing, parOrderTxt, "1"))
            Dim Trans As SqlTransaction = Nothing
            dt = MsDbFun.GetDbTable(Sql, Nothing, parCn, Trans, -1)
        End If
        ' The fallback runs when the mapping query was skipped, returned Nothing or found no rows.
        If OnlyAccPlanFlag = False Then
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                ' parPlanCode is used only in this fallback, as the Code pattern.
                Dim Sql As String = GetPlanCodeFrmCodBgtPlanSql(parLevel, parDate, parOulYear, parPlanCode, parField, parWhereTxt, CInt(parGetFlag), parFullName, parJoinFlag, parCodeType, Nothing, parTableName) + " ORDER BY " + CStr(IIf(parOrderTxt <> Nothing, parOrderTxt, "1"))
                Dim Trans As SqlTransaction = Nothing
                dt = MsDbFun.GetDbTable(Sql, Nothing, parCn, Trans, -1)
            End If
        End If
        Return dt
    End Function
    '支出科目
    Public Shared Function GetAccOutlayCodeDT(Optional ByVal DepCode As String = Nothing _
                                   , Optional ByVal TeamKind As String = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing _
                                   , Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing _
                                   , Optional ByVal GetFlag As Integer = 2, Optional ByVal FullNameFlag As Boolean = True _
                                   , Optional ByVal JoinCodeFlag As String = ":" _
                                   , Optional ByVal parWhereTxt As String = Nothing _
                                   , Optional ByVal parOrderTxt As String = Nothing _
                                   , Optional ByRef Conn As SqlConnection = Nothing) As DataTable
        ' Runs the mapping-limited outlay query. If it returns an empty table, it rebuilds the
        ' query against codOutlayCode alone and runs that on the same connection.
        Dim Sql As String = GetOulFrmAccCodeSql(DepCode, TeamKind, PlanCode, LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parWhereTxt, parOrderTxt)
        Dim Trans As SqlTransaction = Nothing
        Dim dt As DataTable = MsDbFun.GetDbTable(Sql, Nothing, Conn, Trans, -1)
        ' Only an empty table triggers the fallback. A Nothing result is returned as it is.
        If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
            ' oulYear is ByVal in the builder, so the version it took from Code or PlanCode is
            ' lost. It is worked out again here, so the fallback uses the same version as the
            ' first query.
            If oulYear = 0 AndAlso JoinCodeFlag <> "" AndAlso PlanCode <> Nothing Then
                Dim intYear As Integer = 0
                If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                    intYear = ToolsFun.StrFun.atoi(Code)
                ElseIf PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                    intYear = ToolsFun.StrFun.atoi(PlanCode)
                End If
                If intYear <> 0 Then oulYear = intYear
            End If
            ' The fallback has no department, team kind or plan filter, because codOutlayCode is
            ' queried without the mapping table.
            Sql = GetOulFrmCodOulSql(LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parWhereTxt, parOrderTxt)
            Trans = Nothing
            ' Conn is passed ByRef, so whatever connection GetDbTable sets on it reaches the
            ' caller.
            dt = MsDbFun.GetDbTable(Sql, Nothing, Conn, Trans, -1)
        End If
        Return dt
    End Function
End Class
