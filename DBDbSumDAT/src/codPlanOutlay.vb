Imports Microsoft.VisualBasic
Imports ToolsFun
Imports ToolsFun.WebDateFun

''' <summary>
''' Builds SQL SELECT text for picking plan codes and outlay (用途別) codes from code tables, either
''' directly or narrowed through account-code, visa or older Chinese-named tables. The only database
''' call made here is the version lookup through MsDbFun.GetDbVal; every other step only
''' concatenates text for the caller to run. Each builder follows the same order: pick the select
''' list, add joins, settle the code version, add date validity, code pattern and level filters,
''' append Filter, then apply the GetFlag rule that decides between leaf codes, matching codes or
''' their ancestors. All builders are Shared and keep no state between calls, and SqlText quotes the
''' caller values that are placed inside literals.
''' </summary>
Public Class codPlanOutlay

    '計畫、科目從 code table 
    '計畫、科目、標準階段名稱從 code table
    'GetFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之計畫/科目兩個代碼的連接符號
    Public Shared Function GetPlanCodeSQL(Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal parShowNameStyle As String = "0") As String
        ' In VB a string compared with Nothing is also equal when it is "", so an empty
        ' SelectField counts as absent. A SelectField starting with "," (MustContains = 0) is
        ' appended after the default Code/Name columns. Any other non-empty SelectField
        ' (MustContains = 1) replaces the whole select list and drops DISTINCT.
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出科目年度
        If MustContains <> 0 Then
            ' The caller's text becomes the entire column list, so nothing below adds the Code or
            ' Name columns in this case.
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' The Code column is prefixed with the trimmed version and the separator. Version
                ' 112 with code 0101 and JoinCodeFlag ":" yields "112:0101". LTRIM removes the
                ' padding that STR adds.
                Str = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' With parShowNameStyle "1" the name starts with plnAliasNo, falling back to the
                ' plan code when the alias is null. When C finds a parent one level up, the name
                ' becomes "parent－child".
                Str = Str & "A.plnPlanCode as Code," _
                    & IIf(parShowNameStyle = "1", " IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") _
                    & "+' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                Str = Str & "A.plnPlanCode as Code," _
                            & IIf(parShowNameStyle = "1", " IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") _
                            & "+' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                ' The default list has no trailing comma, so a SelectField reaching this line must
                ' begin with "," to stay valid SQL.
                Str = Str & SelectField
            End If
        End If
        Str = Str & " FROM codPlanCode A"
        If GetFlag > 0 Then
            ' B matches any code in the same version that extends A's code by at least one
            ' character. For example, A = 01 pairs with B = 0101 but not with B = 01. A NULL B
            ' therefore marks A as having no descendants, which the GetFlag = 1 test at the end
            ' relies on.
            Str = Str & " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' A level that StrFun.atoi reads as nonzero becomes a numeric range. Otherwise
                ' LevelStr is taken as a raw operator-and-value fragment, such as "IN (1,2)",
                ' placed after A.plnLevel. The same test is repeated in the WHERE part below.
                If StrFun.atoi(LevelStr) <> 0 Then
                    Str = Str & " AND ( A.plnLevel >=" & StrFun.atoi(LevelStr) & " or " _
                        & " A.plnLevelEnd <=" & StrFun.atoi(LevelStr) & " ) "
                Else
                    Str = Str & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            ' C is the direct parent: it has the same version, its code is a proper prefix of A's
            ' code, and its level is exactly one lower. Only its name is used, and a top-level
            ' code leaves C NULL.
            Str = Str & " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        ' A Code carrying the separator, such as "112:0101", sets the version from what
        ' StrFun.atoi reads from it. A zero result leaves the passed oulYear unchanged.
        If JoinCodeFlag <> "" AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
            Dim intYear As Integer = StrFun.atoi(Code)
            If intYear <> 0 Then oulYear = intYear
        End If

        If oulYear = 0 Then
            ' With no version given, the newest codCodeVer not later than GetWorkCYear(DateStr) is
            ' fetched now. Val(... & "") turns a NULL or empty result into 0.
            Dim SqlStr As String = "(SELECT Max(codCodeVer) FROM codPlanCode" _
                    & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            oulYear = Val(MsDbFun.GetDbVal(SqlStr) & "")
        End If
        ' A negative oulYear means every version up to its absolute value. For example, -112 gives
        ' "A.codCodeVer<=112".
        If oulYear < 0 Then
            Str2 = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            ' This branch is reached only when the lookup above came back 0. The same subquery is
            ' then embedded so the database resolves the version when the statement runs, and it
            ' falls back to 0 if none exists.
            Str2 = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0)  FROM codPlanCode" _
                & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "

        Else
            Str2 = " A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            ' DateStr is either one date or a "start,end" pair. For a single date, both bounds
            ' come from that same string through WebDateFun.StrToDate with different second
            ' arguments.
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            ' A code is kept when it was created on or before EndDate and is either not stopped
            ' (plnStopFlag other than '1') or was stopped after StateDate.
            Str2 = Str2 & " AND (ISNULL( A.plnCreateDate,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & StateDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' Only element 1 of the split, the part after the separator, is used as the LIKE
                ' pattern, so the version prefix never reaches the plan code test. SqlText doubles
                ' any quote so the value stays inside its literal.
                Str2 = Str2 & " AND A.plnPlanCode Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                Str2 = Str2 & " AND A.plnPlanCode Like '" & SqlText(Code) & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                Str2 = Str2 & " AND ( A.plnLevel >=" & StrFun.atoi(LevelStr) & " " _
                    & " or  A.plnLevelEnd <=" & StrFun.atoi(LevelStr) & " ) "
            Else
                Str2 = Str2 & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If Filter <> Nothing Then
            ' Filter is appended as raw SQL with no quoting. Under GetFlag = 2 it is also
            ' rewritten from " A." to " B.".
            Str2 = Str2 & " AND " & Filter
        End If
        Str = Str & " WHERE (" & Str2 & ")"
        If GetFlag = 2 Then
            ' The second clause repeats every condition on B, so A also qualifies when one of its
            ' descendants matches. This is how ancestors of matching codes are returned. Only "
            ' A." preceded by a space is rewritten.
            Str = Str & " OR (" & Str2.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' With full names, a row passes when it has a parent or has no child. Only a
                ' top-level code that has children is dropped.
                Str = Str & " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                ' This keeps only codes that have no descendant in B, the leaf codes.
                Str = Str & " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return Str
    End Function
    'GetFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之計畫/科目兩個代碼的連接符號
    Public Shared Function GetAccPlanCodeSQL(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal parShowNameStyle As String = "0") As String
        ' This follows the same select-list rule as GetPlanCodeSQL: an absent or comma-led
        ' SelectField keeps the default Code/Name columns.
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出科目年度
        If MustContains <> 0 Then
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                Str = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                Str = Str & "A.plnPlanCode as Code," _
                            & IIf(parShowNameStyle = "1", "IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") _
                            & " +' '+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                Str = Str & "A.plnPlanCode as Code, " _
                        & IIf(parShowNameStyle = "1", "IsNull(A.plnAliasNo, A.plnPlanCode)", "IsNull(A.plnPlanCode, '')") _
                        & " +' '+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                Str = Str & SelectField
            End If
        End If
        ' Only account rows with no children (accChildCnt NULL or ≤ 0) join. accCodeVer = 0
        ' matches every version. An empty accPlanCode matches every plan, and otherwise the two
        ' codes join when either is a prefix of the other, so 01 and 0101 pair in both directions.
        Str = Str & " FROM actAccCode W JOIN codPlanCode A ON IsNull(W.accChildCnt,0) <=0 
                                   And (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer)  
                                   AND (W.accPlanCode='' or  W.accPlanCode Like A.plnPlanCode+'%' or  A.plnPlanCode Like W.accPlanCode +'%')"

        If FullNameFlag Then
            Str = Str & " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        ' When Code carries no separator, the version may come from OutlayCode instead. Code wins
        ' when both carry one.
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If

        If oulYear = 0 Then
            Dim SqlStr As String = "(SELECT Max(codCodeVer) FROM codPlanCode" _
                    & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            ' Val turns a NULL or empty lookup result into 0, which sends control to the
            ' embedded-subquery branch below.
            oulYear = Val(MsDbFun.GetDbVal(SqlStr) & "")
        End If
        If oulYear < 0 Then
            Str2 = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Str2 = " A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM codPlanCode" _
                & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
        Else
            Str2 = " A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            ' The validity window is the same as in GetPlanCodeSQL: created by EndDate, and not
            ' stopped or stopped after StateDate.
            Str2 = Str2 & " AND (ISNULL( A.plnCreateDate,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate>'" & StateDate & "')) "
        End If

        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND ( A.plnPlanCode Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
                If GetFlag = 2 Then
                    ' GetFlag = 2 is handled here rather than through a B join. The reversed LIKE
                    ' also admits ancestors of the requested code. For example, Code 0101 lets A =
                    ' 01 through because '0101' LIKE '01%'.
                    Str2 = Str2 & " Or  '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' Like A.plnPlanCode+'%' "
                End If
                Str2 = Str2 & ")"
            Else
                Str2 = Str2 & " AND ( A.plnPlanCode Like '" & SqlText(Code) & "' "
                If GetFlag = 2 Then
                    Str2 = Str2 & " Or '" & SqlText(Code) & "' Like A.plnPlanCode +'%'  "
                End If
                Str2 = Str2 & ")"
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                ' The numeric form here only sets a lower bound on plnLevel and caps plnLevelEnd
                ' at 99, unlike GetPlanCodeSQL's OR range.
                Str2 = Str2 & " AND ( A.plnLevel >=" & StrFun.atoi(LevelStr) & " And A.plnLevelEnd <=99) "
            Else
                Str2 = Str2 & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        ' An empty accDepCode on the account row matches every department, and otherwise the
        ' department must be equal. TeamKind and OutlayCode below work the same way, except that
        ' they use LIKE so the caller may pass patterns.
        If DepCode <> Nothing Then Str2 = Str2 & " AND (W.accDepCode='' OR W.accDepCode = '" & SqlText(DepCode) & "')"
        If TeamKind <> Nothing Then
            Str2 = Str2 & " AND (W.polTeamKind='' OR W.polTeamKind Like '" & SqlText(TeamKind) & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ' A joined outlay code such as "112:51" is matched by its part after the
                ' separator. Its prefix has already supplied the version above.
                Str2 = Str2 & " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlText(OutlayCode.Split(JoinCodeFlag)(1)) & "')"
            Else
                Str2 = Str2 & " AND (W.accOutlayCode='' OR W.accOutlayCode Like '" & SqlText(OutlayCode) & "')"
            End If
        End If
        If Filter <> Nothing Then Str2 = Str2 & " AND " & Filter
        Str = Str & " WHERE (" & Str2 & ")"
        ' The ancestor case was already folded into the Code condition, so GetFlag = 2 adds
        ' nothing here.
        If GetFlag = 2 Then
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' The leaf test trusts plnChildCnt when it is set. When it is NULL, the subquery
                ' counts codes in the same version that start with A's code. Because A matches
                ' itself, a count of 1 means no descendants; for example, 01 with 0101 present
                ' counts 2 and is dropped. With full names, rows that have a parent also pass.
                Str = Str & "  And  (C.plnPlanCode IS NOT NULL  OR  
                            (A.plnChildCnt<=0  
                                           OR 
                                   (A.plnChildCnt IS NULL AND  
                                       ISNULL((SELECT COUNT(*) FROM codPlanCode  Z 
                                       WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer)) 
                                       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(Ltrim(A.plnPlanCode),'')+'%' 
                                      ),1)<=1) 
                           )  
   ) 
"
            Else
                ' This is the same leaf test without the parent allowance. The ISNULL on both
                ' versions lets NULL versions on either side compare as equal.
                Str = Str & "                         And   (A.plnChildCnt<=0  
                                           OR 
                                   (A.plnChildCnt IS NULL AND  
                                       ISNULL((SELECT COUNT(*) FROM codPlanCode  Z 
                                       WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer)) 
                                       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(Ltrim(A.plnPlanCode),'')+'%' 
                                      ),1)<=1) 
                           )  
"
            End If
        End If
        Return Str
    End Function

    'GetFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之計畫/科目兩個代碼的連接符號
    Public Shared Function GetOldPlanCodeSQL(Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        ' This builder targets the Chinese-named tables. Its stop flag is 'Y' rather than '1', and
        ' 科目年度別 serves as the version.
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出科目年度
        If MustContains <> 0 Then
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                Str = "SELECT DISTINCT LTRIM(STR(A.科目年度別))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                Str = Str & "A.計畫代碼 as Code,A.計畫代碼 +' '+CASE WHEN C.計畫代碼 IS NULL THEN A.計畫名稱 WHEN C.計畫代碼 IS NOT NULL THEN C.計畫名稱 + '－' + A.計畫名稱 END As Name "
            Else
                Str = Str & "A.計畫代碼 as Code,A.計畫代碼 +' '+A.計畫名稱 as Name"
            End If
            If SelectField <> Nothing Then
                Str = Str & SelectField
            End If
        End If
        ' Each 會計科目 row joins every plan code in the same year whose code is a prefix of the
        ' account's 計畫代碼. An account coded 0101 therefore reaches both 01 and 0101.
        Str = Str & " FROM 會計科目 W JOIN 計畫科目 A ON W.科目年度別=A.科目年度別 AND W.計畫代碼 LIKE A.計畫代碼+'%'"
        If GetFlag > 0 Then
            Str = Str & " LEFT OUTER JOIN 計畫科目 B ON A.科目年度別=B.科目年度別 AND B.計畫代碼 LIKE A.計畫代碼 + '_%'"
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    Str = Str & " AND A.級別 >=" & StrFun.atoi(LevelStr) & " "
                Else
                    Str = Str & " AND A.級別 " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            Str = Str & " LEFT OUTER JOIN 計畫科目 C ON A.科目年度別=C.科目年度別 AND A.計畫代碼 LIKE C.計畫代碼 + '_%' AND A.級別 = C.級別 + 1"
        End If
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If

        If oulYear = 0 Then
            Dim SqlStr As String = "(SELECT Max(科目年度別) FROM 計畫科目" _
                    & " WHERE 科目年度別<=" & GetWorkCYear(DateStr) & ") "
            ' The lookup result is assigned without Val, so the value GetDbVal returns is
            ' converted to Integer directly.
            oulYear = MsDbFun.GetDbVal(SqlStr)
        End If
        If oulYear < 0 Then
            Str2 = " A.科目年度別<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            ' This is reached only when the lookup above gave 0. Unlike GetPlanCodeSQL, the
            ' embedded subquery has no ISNULL fallback.
            Str2 = " A.科目年度別=(SELECT Max(科目年度別) FROM 計畫科目" _
                & " WHERE 科目年度別<=" & GetWorkCYear(DateStr) & ") "
        Else
            Str2 = " A.科目年度別=" & oulYear
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            Str2 = Str2 & " AND (ISNULL( A.建立日期,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.停用否,'')<>'Y' OR A.停用日期>'" & StateDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND A.計畫代碼 Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                Str2 = Str2 & " AND A.計畫代碼 Like '" & SqlText(Code) & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                Str2 = Str2 & " AND A.級別 >=" & StrFun.atoi(LevelStr) & " "
            Else
                Str2 = Str2 & " AND A.級別 " & LevelStr & " "
            End If
        End If
        If TeamKind <> Nothing Then Str2 = Str2 & " AND (W.隊別分類='' OR W.隊別分類 Like '" & SqlText(TeamKind) & "')"
        If DepCode <> Nothing Then
            ' TeamKind is reused to hold a subquery returning the department's team
            ' classification. A blank classification becomes '%', so the LIKE below then accepts
            ' every account team kind.
            TeamKind = "SELECT TOP 1 ISNULL(NULLIF(隊別分類,''),'%') FROM 隊別名稱 Y JOIN 部門名稱 Z ON Y.隊別代碼=Z.隊別代碼 WHERE Z.部門代碼 = '" & SqlText(DepCode) & "'"
            If DateStr <> Nothing Then
                ' This uses StateDate and EndDate from the DateStr block above, which must run
                ' first, to require that both the team and department rows are valid in the
                ' period.
                TeamKind = TeamKind & " AND (ISNULL( Y.建立日期,'')<='" & EndDate & "'" _
                                & " AND ( ISNULL(Y.停用否,'')<>'Y' OR Y.停用日期>'" & StateDate & "')) " _
                                & " AND (ISNULL( Z.建立日期,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(Z.停用否,'')<>'Y' OR Z.停用日期>'" & StateDate & "')) "
            End If
            Str2 = Str2 & " AND (W.隊別分類='' OR W.隊別分類 Like (" & TeamKind & "))"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND (W.用途別代碼='' OR W.用途別代碼 Like '" & SqlText(OutlayCode.Split(JoinCodeFlag)(1)) & "')"
            Else
                Str2 = Str2 & " AND (W.用途別代碼='' OR W.用途別代碼 Like '" & SqlText(OutlayCode) & "')"
            End If
        End If
        ' Filter is appended raw, as in the other builders.
        If Filter <> Nothing Then Str2 = Str2 & " AND " & Filter
        Str = Str & " WHERE (" & Str2 & ")"
        If GetFlag = 2 Then
            ' Precedence matters here: the OR clause carries the whole condition set on B, so an
            ' ancestor qualifies whenever any descendant row matches.
            Str = Str & " OR (" & Str2.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                Str = Str & " AND (C.計畫代碼 IS NOT NULL OR B.計畫代碼 IS NULL)"
            Else
                Str = Str & " AND B.計畫代碼 IS NULL"
            End If
        End If
        Return Str
    End Function
    'GetFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之計畫/科目兩個代碼的連接符號
    Public Shared Function GetActPlanCodeSQL(Optional ByVal acmYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal BgtKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出科目年度
        If MustContains <> 0 Then
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                Str = "SELECT DISTINCT LTRIM(STR(A.科目年度別))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                Str = Str & "A.計畫代碼 as Code,A.計畫代碼 +' '+CASE WHEN C.計畫代碼 IS NULL THEN A.計畫名稱 WHEN C.計畫代碼 IS NOT NULL THEN C.計畫名稱 + '－' + A.計畫名稱 END As Name "
            Else
                Str = Str & "A.計畫代碼 as Code,A.計畫代碼 +' '+A.計畫名稱 as Name"
            End If
            If SelectField <> Nothing Then
                Str = Str & SelectField
            End If
        End If
        ' Visa rows join plan codes by outlay year and plan-code prefix. actMain is left-joined
        ' only to supply the unit fields used by the DepCode filter.
        Str = Str & " FROM actVisa W JOIN 計畫科目 A" _
                  & " ON W.acvOutlayYear=A.科目年度別 AND W.acvPlanCode Like A.計畫代碼+'%'" _
                  & " LEFT JOIN actMain M ON M.acmYear=W.acmYear AND M.acmNo=W.acmNo "
        If GetFlag > 0 Then
            Str = Str & " LEFT OUTER JOIN 計畫科目 B ON A.科目年度別=B.科目年度別 AND B.計畫代碼 LIKE A.計畫代碼 + '_%'"
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    Str = Str & " AND A.級別 >=" & StrFun.atoi(LevelStr) & " "
                Else
                    Str = Str & " AND A.級別 " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            Str = Str & " LEFT OUTER JOIN 計畫科目 C ON A.科目年度別=C.科目年度別 AND A.計畫代碼 LIKE C.計畫代碼 + '_%' AND A.級別 = C.級別 + 1"
        End If
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        ' Str2 starts as " 1=1" so the later " AND ..." pieces always attach to something, even
        ' when no version condition is added.
        Str2 = " 1=1"
        ' A version restriction is added only when Code or OutlayCode is given. Otherwise every
        ' 科目年度別 reachable through the visas is allowed.
        If Code <> Nothing Or OutlayCode <> Nothing Then
            If oulYear = 0 Then
                Dim SqlStr As String = "(SELECT Max(科目年度別) FROM 計畫科目" _
                        & " WHERE 科目年度別<=" & GetWorkCYear(DateStr) & ") "
                oulYear = MsDbFun.GetDbVal(SqlStr)
            End If
            If oulYear < 0 Then
                Str2 = " A.科目年度別<=" & oulYear * -1
            ElseIf oulYear = 0 Then
                Str2 = " A.科目年度別=(SELECT Max(科目年度別) FROM 計畫科目" _
                    & " WHERE 科目年度別<=" & GetWorkCYear(DateStr) & ") "
            Else
                Str2 = " A.科目年度別=" & oulYear
            End If
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            Str2 = Str2 & " AND (ISNULL( A.建立日期,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.停用否,'')<>'Y' OR A.停用日期>'" & StateDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND A.計畫代碼 Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                Str2 = Str2 & " AND A.計畫代碼 Like '" & SqlText(Code) & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                Str2 = Str2 & " AND A.級別 >=" & StrFun.atoi(LevelStr) & " "
            Else
                Str2 = Str2 & " AND A.級別 " & LevelStr & " "
            End If
        End If
        ' The unit is the first non-NULL of budget unit, work unit and mark unit on actMain. A
        ' visa without an actMain row yields '' and so matches only an empty DepCode.
        If DepCode <> Nothing Then Str2 = Str2 & " AND ISNULL(M.acmBgtUnitNo,ISNULL(M.acmWorkUnitNo,ISNULL(M.acmMarkUnitNo,'')))='" & SqlText(DepCode) & "'"
        ' A visa with no acmBgtKind is treated as kind '0'.
        If BgtKind <> Nothing Then Str2 = Str2 & " AND ISNULL(W.acmBgtKind,'0')='" & SqlText(BgtKind) & "'"

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND (W.acvOutlayCode Like '" & SqlText(OutlayCode.Split(JoinCodeFlag)(1)) & "')"
            Else
                Str2 = Str2 & " AND (W.acvOutlayCode Like '" & SqlText(OutlayCode) & "')"
            End If
        End If
        If Filter <> Nothing Then Str2 = Str2 & " AND " & Filter
        ' A year of 0 or below falls back to GetWorkCYear(DateStr). The visa year filter is placed
        ' outside the parentheses, so it also binds the GetFlag = 2 ancestor branch.
        If acmYear <= 0 Then acmYear = GetWorkCYear(DateStr)
        ' The opening "((" is closed by the ")" added before the return. Both the OR branch and
        ' the leaf condition therefore stay inside the acmYear restriction.
        Str = Str & " WHERE W.acmYear=" & acmYear & " AND ((" & Str2 & ")"
        If GetFlag = 2 Then
            Str = Str & " OR (" & Str2.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                Str = Str & " AND (C.計畫代碼 IS NOT NULL OR B.計畫代碼 IS NULL)"
            Else
                Str = Str & " AND B.計畫代碼 IS NULL"
            End If
        End If
        Str = Str & ")"
        Return Str
    End Function

    '用途別從codOutlayCode 中,
    '選出某一次會計科目年度之資料, 如BgtYear = 0 , 找出最大那個會計科目年度
    'TypeFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之會計科目兩個代碼的連接符號

    Public Shared Function GetOutlayCodeSQL(Optional ByVal LevelStr As String = Nothing _
                            , Optional ByVal DateStr As String = Nothing _
                            , Optional ByVal oulYear As Integer = 0 _
                            , Optional ByVal Code As String = Nothing _
                            , Optional ByVal SelectField As String = Nothing _
                            , Optional ByVal Filter As String = Nothing _
                            , Optional ByVal GetFlag As Integer = 2 _
                            , Optional ByVal FullNameFlag As Boolean = True _
                            , Optional ByVal JoinCodeFlag As String = ":" _
                            , Optional ByVal parWhereTxt As String = Nothing _
                            , Optional ByVal parOrderTxt As String = Nothing) As String
        ' These defaults differ from the plan builders: GetFlag 2 returns matching codes and their
        ' ancestors, and FullNameFlag is on. The Name column carries no code prefix here.
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出會計科目年度
        If MustContains <> 0 Then
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                Str = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                Str = Str & "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                Str = Str & "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then
                Str = Str & SelectField
            End If
        End If

        Str = Str & " FROM codOutlayCode A"
        If GetFlag > 0 Then
            ' B works as in the plan builders: any code in the same version extending A's code
            ' marks A as having descendants.
            Str = Str & " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    Str = Str & " AND  A.oulLevel >=" & StrFun.atoi(LevelStr) & "  "
                Else
                    Str = Str & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            Str = Str & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then intYear = StrFun.atoi(Code)
            If intYear <> 0 Then oulYear = intYear
        End If
        '找出目前會計科目年度
        If oulYear = 0 Then
            Dim SqlStr As String = "(SELECT Max(codCodeVer) FROM codOutlayCode" _
                    & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            ' Val turns an empty or NULL lookup result into 0, which falls through to the embedded
            ' subquery.
            oulYear = Val(MsDbFun.GetDbVal(SqlStr) & "")
        End If
        If oulYear < 0 Then
            Str2 = "  A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Str2 = "  A.codCodeVer=(SELECT IsNull(Max(codCodeVer),0) FROM codOutlayCode" _
                & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "

        Else
            Str2 = "  A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            ' For outlay codes, oulStopFlag '1' means stopped, and the window rule matches the
            ' plan builders.
            Str2 = Str2 & " AND (ISNULL( A.oulCreateDate,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & StateDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND A.oulOutlayCode Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
            Else
                Str2 = Str2 & " AND A.oulOutlayCode Like '" & SqlText(Code) & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                Str2 = Str2 & " AND  A.oulLevel >=" & StrFun.atoi(LevelStr) & "   "
            Else
                Str2 = Str2 & " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If Filter <> Nothing Then
            Str2 = Str2 & " AND " & Filter
        End If
        If GetFlag = 2 Then
            ' The whole WHERE is built here per GetFlag, so no later AND can slip outside the OR.
            ' GetFlag 0 or any other value uses the plain condition.
            Str = Str & "  WHERE ((" & Str2 & ") OR (" & Str2.Replace(" A.", " B.") & "))"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                Str = Str & " WHERE ((" & Str2 & ")   AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL))"
            Else
                Str = Str & " WHERE ((" & Str2 & ")  AND B.oulOutlayCode IS NULL )"
            End If
        Else
            Str = Str & " WHERE (" & Str2 & ")"
        End If

        If parWhereTxt <> Nothing Then
            ' parWhereTxt is joined with " And " unless its trimmed text already begins with
            ' "and", compared case-insensitively. "A.oulLevel=1" becomes " And A.oulLevel=1",
            ' while "and A.oulLevel=1" is appended as is.
            If LCase(Left(Trim(parWhereTxt), 3)) <> LCase("and") Then '第一個字串必須是 and 
                Str = Str & " And "
            End If
            Str = Str & parWhereTxt
        End If
        Str = Str & " Order By "
        If parOrderTxt <> Nothing Then
            Str = Str & parOrderTxt
        Else
            ' Without parOrderTxt the rows are ordered by the first selected column.
            Str = Str & " 1"
        End If

        Return Str
    End Function

    '用途別從actAccCode 中,
    '選出某一次會計科目年度,某年月份之資料, 如BgtYear = 0 , 找出最大那個會計科目年度
    'GetFlag : 0:只找出符合名稱之代碼, 1:只找出末階之代碼, 2:可找出任何階之代碼
    'JoinCodeFlag : 傳回之會計科目兩個代碼的連接符號
    Public Shared Function GetAccOutlayCodeSQL(Optional ByVal DepCode As String = Nothing _
                            , Optional ByVal TeamKind As String = Nothing _
                            , Optional ByVal PlanCode As String = Nothing _
                            , Optional ByVal LevelStr As String = Nothing _
                            , Optional ByVal DateStr As String = Nothing _
                            , Optional ByVal oulYear As Integer = 0 _
                            , Optional ByVal Code As String = Nothing _
                            , Optional ByVal SelectField As String = Nothing _
                            , Optional ByVal Filter As String = Nothing _
                            , Optional ByVal GetFlag As Integer = 2 _
                            , Optional ByVal FullNameFlag As Boolean = True _
                            , Optional ByVal JoinCodeFlag As String = ":" _
                            , Optional ByVal parWhereTxt As String = Nothing _
                            , Optional ByVal parOrderTxt As String = Nothing) As String
        Dim MustContains As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim Str, Str2, EndDate, StateDate As String
        Dim Vals() As String

        '找出會計科目年度
        If MustContains <> 0 Then
            Str = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                Str = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                Str = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                Str = Str & "A.oulOutlayCode as Code,CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                Str = Str & "A.oulOutlayCode as Code,A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then
                Str = Str & SelectField
            End If
        End If

        ' This builder has no B join, so leaf and ancestor handling rely on oulChildCnt and the
        ' reversed LIKE below. The account-row join rules match GetAccPlanCodeSQL.
        Str = Str & " FROM actAccCode W JOIN codOutlayCode A ON IsNull(W.accChildCnt,0)<=0 And (W.accCodeVer=0 or W.accCodeVer=A.codCodeVer) AND (W.accOutlayCode='' or W.accOutlayCode Like A.oulOutlayCode+'%' Or A.oulOutlayCode Like W.accOutlayCode +'%')"
        If GetFlag > 0 Then
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    ' Because A is inner-joined, this level test in the ON clause filters rows
                    ' outright. With n = 2, a code must start at level 2 or deeper and end
                    ' (oulLevelEnd, or oulLevel when NULL) at level 2 or shallower.
                    Str = Str & " AND ( A.oulLevel >=" & StrFun.atoi(LevelStr) & " And IsNull(A.oulLevelEnd, A.oulLevel) <=" & StrFun.atoi(LevelStr) & " )  "
                Else
                    Str = Str & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            Str = Str & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(PlanCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        '找出目前會計科目年度
        If oulYear = 0 Then
            Dim SqlStr As String = "(SELECT Max(codCodeVer) FROM codOutlayCode" _
                    & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
            ' The lookup result is assigned without Val, unlike GetOutlayCodeSQL.
            oulYear = MsDbFun.GetDbVal(SqlStr)
        End If
        If oulYear < 0 Then
            Str2 = " A.codCodeVer<=" & oulYear * -1
        ElseIf oulYear = 0 Then
            Str2 = " A.codCodeVer=(SELECT Max(codCodeVer) FROM codOutlayCode" _
                & " WHERE codCodeVer<=" & GetWorkCYear(DateStr) & ") "
        Else
            Str2 = " A.codCodeVer=" & oulYear
        End If
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                Vals = DateStr.Split(",")
                StateDate = WebDateFun.StrToDate(Vals(0), 1)
                EndDate = WebDateFun.StrToDate(Vals(1), 31)
            Else
                StateDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            Str2 = Str2 & " AND (ISNULL( A.oulCreateDate,'')<='" & EndDate & "'" _
                            & " AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & StateDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND (A.oulOutlayCode Like '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' "
                If GetFlag = 2 Then
                    ' Under GetFlag = 2, ancestors of the requested outlay code also pass. For
                    ' example, Code 5101 admits A = 51 because '5101' LIKE '51%'.
                    Str2 = Str2 & " Or '" & SqlText(Code.Split(JoinCodeFlag)(1)) & "' Like A.oulOutlayCode +'%' "
                End If
                Str2 = Str2 & ")"
            Else
                Str2 = Str2 & " AND (A.oulOutlayCode Like '" & SqlText(Code) & "' "
                If GetFlag = 2 Then
                    Str2 = Str2 & " Or '" & SqlText(Code) & "' Like A.oulOutlayCode +'%'  "
                End If
                Str2 = Str2 & ")"
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                Str2 = Str2 & " AND ( A.oulLevel >=" & StrFun.atoi(LevelStr) & "  And IsNull(A.oulLevelEnd, A.oulLevel) <=" & StrFun.atoi(LevelStr) & ") "
            Else
                Str2 = Str2 & " AND A.oulLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then Str2 = Str2 & " AND (W.accDepCode='' OR W.accDepCode = '" & SqlText(DepCode) & "')"
        If PlanCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso PlanCode <> Nothing AndAlso PlanCode.IndexOf(JoinCodeFlag) >= 0 Then
                Str2 = Str2 & " AND (W.accPlanCode='' OR W.accPlanCode Like '" & SqlText(PlanCode.Split(JoinCodeFlag)(1)) & "' "
                ' When PlanCode holds a '%' after its first character, account rows whose
                ' accPlanCode is a prefix of the pattern also match. For example, "01%" admits
                ' accPlanCode 01 and 0, since '01%' LIKE '01%' and '01%' LIKE '0%'.
                If PlanCode.IndexOf("%") > 0 Then
                    Str2 = Str2 & " Or '" & SqlText(PlanCode.Split(JoinCodeFlag)(1)) & "' Like  W.accPlanCode+ '%' "
                End If
                Str2 = Str2 & ")"
            Else
                Str2 = Str2 & " AND (W.accPlanCode='' OR W.accPlanCode Like '" & SqlText(PlanCode) & "'"
                If PlanCode.IndexOf("%") > 0 Then
                    Str2 = Str2 & " Or  '" & SqlText(PlanCode) & "' Like W.accPlanCode + '%'  "
                End If
                Str2 = Str2 & ")"
            End If
        End If
        If Filter <> Nothing Then Str2 = Str2 & " AND " & Filter
        Str = Str & " WHERE (" & Str2 & ")"
        If parWhereTxt <> Nothing Then
            ' Here parWhereTxt is appended with no joining keyword, so it must start with its own
            ' " AND ". It lands before the GetFlag conditions.
            Str = Str & parWhereTxt
        End If

        ' Ancestor matching for GetFlag = 2 was already placed in the Code condition, so nothing
        ' is added here.
        If GetFlag = 2 Then
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                Str = Str & "  AND (C.oulOutlayCode IS NOT NULL OR "
                ' This leaf test works as in GetAccPlanCodeSQL: oulChildCnt when set, otherwise a
                ' count of same-version codes starting with A's code, where 1 means only A itself.
                Str = Str & "  (A.oulChildCnt<=0  
               OR  
         (A.oulChildCnt IS NULL AND  
           ISNULL((SELECT COUNT(*) FROM codOutlayCode  Z  
           WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer))  
           AND  ISNULL(Z.oulOutlayCode,'') LIKE ISNULL(A.oulOutlayCode,'')+'%'  
           ),1)<=1)  
       ))  
"
            Else
                Str = Str & " AND (A.oulChildCnt<=0  
               OR  
         (A.oulChildCnt IS NULL AND  
           ISNULL((SELECT COUNT(*) FROM codOutlayCode  Z  
           WHERE(ISNULL(Z.codCodeVer, A.codCodeVer) = ISNULL(A.codCodeVer, Z.codCodeVer))  
           AND  ISNULL(Z.oulOutlayCode,'') LIKE ISNULL(A.oulOutlayCode,'')+'%'  
           ),1)<=1)  
       )  
"
            End If
        ElseIf GetFlag = 3 Then
            If FullNameFlag Then
                ' GetFlag = 3 keeps outlay codes exactly as long as a childless account row's
                ' accOutlayCode. Combined with the prefix join, this means the same code. With
                ' full names, rows that have a parent also pass.
                Str = Str & "  AND (C.oulOutlayCode IS NOT NULL OR (ISNULL(W.accChildCnt,0)<=0 AND LEN(W.accOutlayCode)=LEN(A.oulOutlayCode)) ) "
            Else
                Str = Str & " AND ISNULL(W.accChildCnt,0)<=0 AND LEN(W.accOutlayCode)=LEN(A.oulOutlayCode)"
            End If
        End If
        Str = Str & " Order By  "
        If parOrderTxt <> Nothing Then
            Str = Str & parOrderTxt
        Else
            Str = Str & " 1 "
        End If
        Return Str
    End Function

    ''' <summary>
    ''' This doubles every single quote so a value can sit inside a '...' SQL literal; for example,
    ''' O'B becomes O''B. Nothing is passed through unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As String) As String
        Return If(Value Is Nothing, Nothing, Value.Replace("'", "''"))
    End Function


End Class
