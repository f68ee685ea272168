Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Builds and runs SQL text that lists outlay codes with their names, either through actAccCode
''' rows that narrow codes by department and plan, or straight from codOutlayCode. All values are
''' pasted into the text, with single quotes doubled by SqlText where the value sits inside a quoted
''' literal.
''' </summary>
Public Class codOutlayCode


    '取部門年度預算會計科目數據表
    Public Shared Function GetDepPlanOutlayDT(Optional ByVal parOulYear As Integer = 0, Optional ByVal parDepCode As String = Nothing _
                                                , Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                                , Optional ByVal parDate As String = Nothing _
                                                , Optional ByVal parLevel As String = Nothing _
                                                , Optional ByVal parJoinFlag As String = Nothing _
                                                , Optional ByVal parFullName As Boolean = True _
                                                , Optional ByVal parGetFlag As String = Nothing _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByVal parTableName As String = "codOutlayCode" _
                                                , Optional ByVal parTableNameExtention As String = "" _
                                                , Optional ByVal parOnlyAccPlanFlag As Boolean = True _
                                                ) As DataTable


        ' Set only when the code had a percent sign that was stripped, so that one can be added
        ' back at the end.
        Dim blFlag As Boolean = False
        Dim strSQL As String
        ' Only the setting value "1" turns on the prefix lookup; any other value, or a missing
        ' key, passes parOulCode through unchanged.
        Dim strOulStype As String = System.Configuration.ConfigurationSettings.AppSettings("OulStype")
        If strOulStype = "1" Then
            ' For a String, <> Nothing is True only when the value is neither Nothing nor empty.
            If parOulCode <> Nothing Then
                ' IndexOf > 0 ignores a percent sign in the first position, so "%51" is passed on
                ' as it is.
                If parOulCode.IndexOf("%") > 0 Then
                    blFlag = True
                    ' Every percent sign is removed, not only the last: "51%01%" becomes "5101".
                    parOulCode = parOulCode.Replace("%", "")
                    ' Finds a stored code that is a prefix of the entered one: for "5101", a row
                    ' "51" matches because '5101' Like '51%'. The query sets no order, so when
                    ' several prefixes match, any one may come back.
                    strSQL = " Select Top 1 oulOutlayCode From codOutlayCode" & parTableNameExtention & " Where codCodeVer=" & CStr(parOulYear) _
                            & " And '" & SqlText(parOulCode) & "' Like oulOutlayCode +'%' "
                    parOulCode = GetDbVal(strSQL)
                End If
            End If
            ' The percent sign goes back on the found code: "5101%" resolves to, for example,
            ' "51%".
            If blFlag Then parOulCode = parOulCode + "%"
        End If

        ' Arguments are passed by position: parDate goes to DateStr, parOulCode to Code and
        ' parJoinFlag to JoinCodeFlag. A Nothing parJoinFlag arrives as Nothing, not ":", and
        ' equals "" there, so no year prefix is built. CInt of a Nothing parGetFlag gives 0, not
        ' the callee's default of 2; non-numeric text throws InvalidCastException.
        Return GetAccOutlayCodeDT(parDepCode, , parPlanCode, parLevel, parDate, parOulYear, parOulCode, parSelectTxt, , CInt(parGetFlag), parFullName, parJoinFlag, parWhereTxt, parOrderTxt, parTableName, parTableNameExtention)
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside a '...' literal: O'Neil becomes O''Neil.
    ''' Nothing comes back as Nothing, which concatenates as empty text.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Shared Function GetAccOutlayCodeDT(Optional ByVal DepCode As String = Nothing _
                                                    , Optional ByVal TeamKind As String = Nothing _
                                                    , Optional ByVal PlanCode As String = Nothing _
                                                    , Optional ByVal LevelStr As String = Nothing _
                                                    , Optional ByVal DateStr As String = Nothing _
                                                    , Optional ByVal oulYear As Integer = Nothing _
                                                    , Optional ByVal Code As String = Nothing _
                                                    , Optional ByVal SelectField As String = Nothing _
                                                    , Optional ByVal Filter As String = Nothing _
                                                    , Optional ByVal GetFlag As Integer = 2 _
                                                    , Optional ByVal FullNameFlag As Boolean = True _
                                                    , Optional ByVal JoinCodeFlag As String = ":" _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByVal parTableName As String = "codOutlayCode" _
                                                    , Optional ByVal parTableNameExtention As String = "" _
                                                    , Optional ByRef Conn As SqlConnection = Nothing _
                                                    , Optional ByVal parOnlyAccPlanFlag As Boolean = True _
                                                    ) As DataTable

        '取經費計劃部門科目數據表
        Dim dt As DataTable = Nothing
        ' The joined query runs unless the session flag for this table extension exists and is
        ' zero or below. The first call in a session therefore always runs it. HttpContext.Current
        ' must be set, so this works only inside a web request.
        If Not (HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) IsNot Nothing AndAlso Not HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) > 0) Then

            Dim strSQL As String = GetAccOutlayCodeSQL(DepCode, TeamKind, PlanCode, LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parWhereTxt, parOrderTxt, parTableName, parTableNameExtention)
            dt = GetDbTable(strSQL, , Conn)
        End If

        ' Falls back only when the joined query was skipped or found no rows.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            ' The empty branch leaves oulYear alone. The year is read from a code only when
            ' oulYear is 0, a join mark is given and PlanCode is not empty.
            If oulYear <> Nothing OrElse JoinCodeFlag = "" OrElse PlanCode = Nothing Then
            Else
                Dim intValue As Integer = 0
                ' Code is tried before PlanCode, and each only when it contains the join mark, as
                ' in "2023:5101".
                If Not Code = Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                    intValue = atoi(Code)
                ElseIf Not PlanCode = Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                    intValue = atoi(PlanCode)
                End If
                ' For an Integer, <> Nothing means nonzero, so a 0 from atoi keeps the current
                ' year.
                If intValue <> Nothing Then oulYear = intValue
            End If

            ' The flag is computed once per session and table extension, and later calls in the
            ' same session reuse it whatever year they pass.
            If HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) Is Nothing Then
                If oulYear = Nothing Then oulYear = GetWorkCYear()
                ' Val of the result & "" gives 0 when no row exists and the version number, such
                ' as 2023, when actAccCode has that version.
                HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) = Val(GetDbVal("Select Top 1 accCodeVer From actAccCode" & parTableNameExtention & " Where accCodeVer=" & CStr(oulYear)) & "")
            End If
            ' Only a zero flag switches to the plain codOutlayCode list. A positive flag returns
            ' the joined result even when it is empty.
            If HttpContext.Current.Session("_actAccCodeFlag" & parTableNameExtention) = 0 Then
                Dim strSQL As String = GetOutlayCodeSQL(LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, parWhereTxt, parOrderTxt, parTableName, parTableNameExtention)
                Return GetDbTable(strSQL, , Conn)
            End If
        End If
        Return dt

    End Function

    Public Shared Function GetAccOutlayCodeSQL(Optional ByVal DepCode As String = Nothing _
                                                    , Optional ByVal TeamKind As String = Nothing _
                                                    , Optional ByVal PlanCode As String = Nothing _
                                                    , Optional ByVal LevelStr As String = Nothing _
                                                    , Optional ByVal DateStr As String = Nothing _
                                                    , Optional ByVal oulYear As Integer = Nothing _
                                                    , Optional ByVal Code As String = Nothing _
                                                    , Optional ByVal SelectField As String = Nothing _
                                                    , Optional ByVal Filter As String = Nothing _
                                                    , Optional ByVal GetFlag As Integer = 2 _
                                                    , Optional ByVal FullNameFlag As Boolean = True _
                                                    , Optional ByVal JoinCodeFlag As String = ":" _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByVal parTableName As String = "codOutlayCode" _
                                                    , Optional ByVal parTableNameExtention As String = "" _
                                                    ) As String

        ' Visual Basic names are case-insensitive, so Sql and sql below are this one variable.
        Dim Sql As String = ""
        ' Nothing, or a field list starting with a comma, keeps the standard Code and Name columns
        ' and appends the extra fields. Any other SelectField replaces the whole list.
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                ' Prefixes each code with its version and the join mark: version 2023, mark ":"
                ' and code 5101 give "2023:5101". LTRIM removes the padding that STR adds.
                sql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" + SqlText(JoinCodeFlag) + "'+"
            Else
                sql = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' Where a parent row C exists, Name becomes the parent's name, a full-width dash
                ' and the code's own name.
                sql += "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                sql += "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If Not SelectField = Nothing Then sql += SelectField
        Else
            sql = "SELECT " + SelectField
        End If
        ' W rows join only when they have no children. accCodeVer 0 matches any version, an empty
        ' accOutlayCode matches every code, and otherwise either code may be a prefix of the
        ' other: W "51" matches A "5101" and A "5".
        sql = sql & " FROM actAccCode" & parTableNameExtention & " W JOIN codOutlayCode" & parTableNameExtention & " A ON IsNull(W.accChildCnt,0)<=0 And (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer) AND (W.accOutlayCode='' or W.accOutlayCode Like A.oulOutlayCode+'%' Or A.oulOutlayCode Like W.accOutlayCode +'%')"

        ' These level conditions are added before WHERE, so they become part of the W join.
        ' LevelStr "3" keeps rows whose oulLevel is at least 3 and whose oulLevelEnd, or oulLevel
        ' when that is null, is at most 3.
        If GetFlag > 0 Then
            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    sql = sql & " AND ( A.oulLevel >=" & atoi(LevelStr) & " And IsNull(A.oulLevelEnd, A.oulLevel) <=" & atoi(LevelStr) & " )  "
                Else
                    ' When atoi gives 0, LevelStr is pasted after A.oulLevel as raw SQL, so it
                    ' must hold a comparison such as "IN (2,3)".
                    sql = sql & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            ' C is the parent exactly one level up. '_%' requires at least one more character, so
            ' a code is never its own parent.
            sql = sql & " LEFT OUTER JOIN codOutlayCode" & parTableNameExtention & " C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        '-----------------------------------------------------
        '-------------传年份參數時，需要控制年份保留在裡面
        '科目代碼可以不需要 年份前導，但科目代碼需要 加入年份前導時 必需要從科目代碼區分出年份 設置DateYear
        '-----------------------------------------------------
        If Not JoinCodeFlag = "" Then
            ' As in GetAccOutlayCodeSQL's caller, the year is read from Code first, then from
            ' PlanCode.
            Dim intValue As Integer = 0
            If Not Code = Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intValue = atoi(Code)
            ElseIf Not PlanCode = Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                intValue = atoi(PlanCode)
            End If

            If Not intValue = Nothing Then oulYear = intValue
        End If

        Dim sqlExp As String
        ' A zero year becomes the latest version not after the working year derived from DateStr.
        If oulYear = Nothing Then
            sqlExp = "(SELECT Max(codCodeVer) FROM codOutlayCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "

            oulYear = GetDbVal(sqlExp)
        End If
        ' A negative year selects every version up to its absolute value: -2023 gives
        ' codCodeVer<=2023.
        If oulYear < 0 Then
            sqlExp = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = Nothing Then
            sqlExp = " A.codCodeVer=(SELECT Max(codCodeVer) FROM codOutlayCode" & parTableNameExtention & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
        Else
            sqlExp = " A.codCodeVer=" & oulYear
        End If
        If Not DateStr = Nothing Then
            Dim strDateStart As String
            Dim strDateEnd As String
            ' DateStr is either one value or two values joined by a comma. The value built from
            ' the second part, with 31, bounds oulCreateDate; the value built from the first part,
            ' with 1, bounds oulStopDate. The variable names are used as they stand.
            If DateStr.IndexOf(",") >= 0 Then
                Dim strDate As String() = DateStr.Split(CChar(","))
                strDateEnd = StrToDate(strDate(0), 1)
                strDateStart = StrToDate(strDate(1), 31)
            Else
                strDateEnd = StrToDate(DateStr, 1)
                strDateStart = StrToDate(DateStr, 31)
            End If
            sqlExp = sqlExp + " AND (ISNULL( A.oulCreateDate,'')<='" + SqlText(strDateStart) + "'" _
                + " AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" + SqlText(strDateEnd) + "')) "
        End If
        If Not Code = Nothing Then
            ' With a join mark, only the text after the first mark is matched: "2023:51%" matches
            ' on "51%". Text after a second mark is dropped.
            If Not JoinCodeFlag = Nothing AndAlso Not Code = Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                sqlExp = sqlExp + " AND (A.oulOutlayCode Like '" + SqlText(Code.Split(CChar(JoinCodeFlag))(1)) + "' "
                ' GetFlag 2 also keeps ancestors: for Code "5101", a row "51" passes because
                ' '5101' Like '51%'.
                If GetFlag = 2 Then
                    sqlExp = sqlExp + " Or '" + SqlText(Code.Split(CChar(JoinCodeFlag))(1)) + "' Like A.oulOutlayCode +'%' "
                End If
                sqlExp = sqlExp + ")"
            Else
                sqlExp = sqlExp + " AND (A.oulOutlayCode Like '" & SqlText(Code) & "' "
                If GetFlag = 2 Then
                    sqlExp = sqlExp + " Or '" & SqlText(Code) & "' Like A.oulOutlayCode +'%'  "
                End If
                sqlExp = sqlExp + ")"
            End If
        End If
        If Not LevelStr = Nothing Then
            If atoi(LevelStr) <> 0 Then
                sqlExp = sqlExp & " AND ( A.oulLevel >=" & atoi(LevelStr) & "  And IsNull(A.oulLevelEnd, A.oulLevel) <=" & atoi(LevelStr) & ") "
            Else
                sqlExp = sqlExp & " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If Not DepCode = Nothing Then
            ' A W row with an empty accDepCode applies to every department.
            sqlExp = sqlExp & " AND (W.accDepCode='' OR W.accDepCode = '" & SqlText(DepCode) & "')"
        End If
        If Not PlanCode = Nothing Then
            If Not JoinCodeFlag = Nothing AndAlso Not PlanCode = Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                sqlExp = sqlExp + " AND (W.accPlanCode='' OR W.accPlanCode Like '" + SqlText(PlanCode.Split(CChar(JoinCodeFlag))(1)) + "' "
                ' As in GetDepPlanOutlayDT, a percent sign at index 0 does not count here. A later
                ' one adds the reverse prefix match, so the plan code may also extend a stored
                ' accPlanCode.
                If PlanCode.IndexOf("%") > 0 Then
                    sqlExp = sqlExp + " Or '" + SqlText(PlanCode.Split(CChar(JoinCodeFlag))(1)) + "' Like  W.accPlanCode+ '%' "
                End If
                sqlExp = sqlExp + ")"
            Else
                sqlExp = sqlExp + " AND (W.accPlanCode='' OR W.accPlanCode Like '" & SqlText(PlanCode) & "'"
                If PlanCode.IndexOf("%") > 0 Then
                    sqlExp = sqlExp + " Or  '" & SqlText(PlanCode) & "' Like W.accPlanCode + '%'  "
                End If
                sqlExp = sqlExp + ")"
            End If
        End If
        ' Filter is pasted as raw SQL behind AND, inside the WHERE parentheses.
        If Not Filter = Nothing Then
            sqlExp = sqlExp & " AND " & Filter
        End If
        Sql = Sql & " WHERE (" & sqlExp & ")"
        If Not parWhereTxt = Nothing Then
            ' " And " is added unless the trimmed text already starts with "and" in any case:
            ' "A.x=1" becomes " And A.x=1".
            If Not LCase(Left(Trim(parWhereTxt), 3)) = LCase("and") Then
                Sql += " And "
            End If
            Sql = Sql + parWhereTxt
        End If

        If GetFlag = 2 Then
        ElseIf GetFlag = 1 Then
            ' GetFlag 1 keeps leaf codes: oulChildCnt at most 0, or, when that is null, at most
            ' one codOutlayCode row in the version whose code starts with this one, counting the
            ' row itself. With FullNameFlag, any row that has a parent also passes.
            If FullNameFlag Then
                Sql = Sql & "  AND (C.oulOutlayCode IS NOT NULL OR " _
                          & "  (A.oulChildCnt<=0  " & vbCrLf _
                          & "               OR  " & vbCrLf _
                          & "         (A.oulChildCnt IS NULL AND  " & vbCrLf _
                          & "           ISNULL((SELECT COUNT(*) FROM codOutlayCode" & parTableNameExtention & "  Z  " & vbCrLf _
                          & "           WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer))  " & vbCrLf _
                          & "           AND  ISNULL(Z.oulOutlayCode,'') LIKE ISNULL(A.oulOutlayCode,'')+'%'  " & vbCrLf _
                          & "           ),1)<=1)  " & vbCrLf _
                          & "       ))  " & vbCrLf
            Else
                Sql = Sql + " AND (A.oulChildCnt<=0  " & vbCrLf _
                          & "               OR  " & vbCrLf _
                          & "         (A.oulChildCnt IS NULL AND  " & vbCrLf _
                          & "           ISNULL((SELECT COUNT(*) FROM codOutlayCode" & parTableNameExtention & "  Z  " & vbCrLf _
                          & "           WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer))  " & vbCrLf _
                          & "           AND  ISNULL(Z.oulOutlayCode,'') LIKE ISNULL(A.oulOutlayCode,'')+'%'  " & vbCrLf _
                          & "           ),1)<=1)  " & vbCrLf _
                          & "       )  " & vbCrLf
            End If
        ElseIf GetFlag = 3 Then
            If FullNameFlag Then
                ' GetFlag 3 keeps rows whose W row is a leaf with a code of the same length as A's
                ' code; with FullNameFlag, rows that have a parent also pass.
                sql = sql & "  AND (C.oulOutlayCode IS NOT NULL OR (ISNULL(W.accChildCnt,0)<=0 AND LEN(W.accOutlayCode)=LEN(A.oulOutlayCode)) ) "
            Else
                sql = sql & " AND ISNULL(W.accChildCnt,0)<=0 AND LEN(W.accOutlayCode)=LEN(A.oulOutlayCode)"
            End If
        End If
        Sql = Sql + " Order By  "
        If Not parOrderTxt = Nothing Then
            Sql = Sql + parOrderTxt
        Else
            ' The default ORDER BY 1 sorts by the first select column, the prefixed Code when the
            ' standard columns are used.
            Sql = Sql + " 1 "
        End If
        Return Sql
    End Function

    '項目科目
    Public Shared Function GetOutlayCodeSQL(Optional ByVal LevelStr As String = Nothing _
                                                    , Optional ByVal DateStr As String = Nothing _
                                                    , Optional ByVal oulYear As Integer = Nothing _
                                                    , Optional ByVal Code As String = Nothing _
                                                    , Optional ByVal SelectField As String = Nothing _
                                                    , Optional ByVal Filter As String = Nothing _
                                                    , Optional ByVal GetFlag As Integer = 2 _
                                                    , Optional ByVal FullNameFlag As Boolean = True _
                                                    , Optional ByVal JoinCodeFlag As String = ":" _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByVal parTableName As String = "codOutlayCode" _
                                                    , Optional ByVal parTableNameExtention As String = "" _
                                                    ) As String

        Dim sql As String = ""
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            If JoinCodeFlag <> "" Then
                sql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" + SqlText(JoinCodeFlag) + "'+"
            Else
                sql = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                sql += "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                sql += "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If Not SelectField = Nothing Then sql += SelectField
        Else
            sql = "SELECT " + SelectField
        End If
        sql = sql + " FROM codOutlayCode" + parTableNameExtention + " A"

        ' B is any descendant of A in the same version. Level conditions added here sit in this
        ' LEFT JOIN's ON clause, so they do not drop A rows; the WHERE filter below does that.
        If GetFlag > 0 Then
            sql = sql + " LEFT OUTER JOIN codOutlayCode" + parTableNameExtention + " B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    ' Unlike GetAccOutlayCodeSQL, this sets only a lower level bound and ignores
                    ' oulLevelEnd.
                    sql = sql & " AND  A.oulLevel >=" & atoi(LevelStr) & "  "
                Else
                    sql = sql & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            sql = sql & " LEFT OUTER JOIN codOutlayCode" + parTableNameExtention + " C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        '-----------------------------------------------------
        '-------------传年份參數時，需要控制年份保留在裡面
        '科目代碼可以不需要 年份前導，但科目代碼需要 加入年份前導時 必需要從科目代碼區分出年份 設置DateYear
        '-----------------------------------------------------
        If Not JoinCodeFlag = "" AndAlso Not Code = Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
            Dim intValue As Integer = 0
            intValue = atoi(Code)
            If Not intValue = Nothing Then oulYear = intValue
        End If
        Dim sqlExp As String
        If oulYear = Nothing Then
            sqlExp = "(SELECT Max(codCodeVer) FROM codOutlayCode" + parTableNameExtention + " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            ' Val of the result & "" turns an empty or null result into 0.
            oulYear = Val(GetDbVal(sqlExp) & "")
        End If
        If oulYear < 0 Then
            sqlExp = "  A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = Nothing Then
            sqlExp = "  A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM codOutlayCode" + parTableNameExtention + " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
        Else
            sqlExp = "  A.codCodeVer=" & oulYear
        End If
        If Not DateStr = Nothing Then
            ' Builds the same two date conditions as GetAccOutlayCodeSQL; only the variable names
            ' differ.
            If DateStr.IndexOf(",") >= 0 Then
                Dim strDate As String() = DateStr.Split(CChar(","))
                Dim strDateStart As String = StrToDate(strDate(0), 1)
                Dim strDateEnd As String = StrToDate(strDate(1), 31)
                sqlExp = sqlExp + " AND (ISNULL( A.oulCreateDate,'')<='" + SqlText(strDateEnd) + "'" _
                    + " AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" + SqlText(strDateStart) + "')) "
            Else
                Dim DateEnd As String = StrToDate(DateStr, 31)
                Dim DateStart As String = StrToDate(DateStr, 1)
                sqlExp = sqlExp + " AND (ISNULL( A.oulCreateDate,'')<='" + SqlText(DateEnd) + "'" _
                + " AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" + SqlText(DateStart) + "')) "

            End If
        End If
        If Not Code = Nothing Then
            If Not JoinCodeFlag = Nothing AndAlso Not Code = Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' Only a LIKE on the code itself is used here; ancestors come in through B when
                ' GetFlag is 2.
                sqlExp = sqlExp + " AND A.oulOutlayCode Like '" + SqlText(Code.Split(CChar(JoinCodeFlag))(1)) + "' "
            Else
                sqlExp = sqlExp + " AND A.oulOutlayCode Like '" & SqlText(Code) & "' "
            End If
        End If
        If Not LevelStr = Nothing Then
            If atoi(LevelStr) <> 0 Then
                sqlExp = sqlExp & " AND  A.oulLevel >=" & atoi(LevelStr) & "   "
            Else
                sqlExp = sqlExp & " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If Not Filter = Nothing Then
            sqlExp = sqlExp & " AND " & Filter
        End If
        If GetFlag = 2 Then
            ' A code passes if it matches or any descendant matches, because the whole condition
            ' is repeated with " A." rewritten to " B.". Only "A." preceded by a space is
            ' rewritten. For example, if child 5101 matches, parent 51 is listed too.
            sql = sql & "  WHERE ((" & sqlExp & ") OR (" & sqlExp.Replace(" A.", " B.") & "))"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' GetFlag 1 keeps codes with no descendant B, plus any row with a parent C when
                ' FullNameFlag is set.
                sql = sql & " WHERE ((" & sqlExp & ")   AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL))"
            Else
                sql = sql & " WHERE ((" & sqlExp & ")  AND B.oulOutlayCode IS NULL )"
            End If
        Else
            sql = sql & " WHERE (" & sqlExp & ")"
        End If
        If Not parWhereTxt = Nothing Then
            If Not LCase(Left(Trim(parWhereTxt), 3)) = LCase("and") Then
                sql += " And "
            End If
            sql = sql + parWhereTxt
        End If
        sql = sql + " Order By "
        If Not parOrderTxt = Nothing Then
            sql = sql + parOrderTxt
        Else
            sql = sql & " 1"
        End If
        Return sql
    End Function
End Class
