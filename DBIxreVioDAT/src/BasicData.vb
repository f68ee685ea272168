' Assembles SQL SELECT text for staff, departments, outlay codes, plan assignments and plan
' accounts, and runs several of those strings through SqlDbHelper.GetDbTable to return DataTables.
' A typical builder joins three pieces: a select list, a FROM clause, and a WHERE clause that
' starts with a fixed condition (a year or 1=1) so each later filter can be appended with a
' leading and. Many joins are added only when the select list contains that table's alias followed
' by a dot, and the paired DT function passes the finished string to the helper. Text arguments
' used as filter values go through SqlQuote, while parField, parWhereTxt and parOrderTxt fragments
' are appended exactly as given, and a year left as zero or Nothing is filled from GetWorkCYear.
' The remaining members format numbers as Chinese numerals, send a page without a user back to
' Default.aspx, read one department name with a parameterized command and delete RptDtl08 rows
' through a caller's command.
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.DbSum.DAT
Imports System.Configuration

''' <summary>
''' Holds only Shared members and no fields, so every call builds its result from its own arguments
''' and the database.
''' </summary>
Public Class BasicData


    ' *********************************************************************************************
    ' 取得員工所處部門之部門代碼,部門名稱,員工代碼,員工姓名 (代入員工資料 , 異動別檔)
    ' *********************************************************************************************
    Public Shared Function GetStaffFrmDep(parDate As String, Optional parStaffID As String = Nothing, Optional parDep As String = Nothing, Optional ByRef parCn As SqlConnection = Nothing) As String
        ' Returns only the SQL text; the caller runs it. Since VB compares a Nothing string as
        ' equal to "", an empty date, staff or department argument behaves the same as an omitted
        ' one.
        Dim strXSql As String
        Dim strSelect As String

        Dim strWhere As String

        '查詢某天在職的員工
        If parDate = "" Then parDate = Format(DateTime.Today, "yyyy/MM/dd")
        ' The correlated subquery keeps, for each employee, the BWKM rows whose BWSDT equals the
        ' latest BWSDT not after parDate, so the record in force on that day is chosen. For
        ' example, with records dated 2019/01/01 and 2020/03/01 and parDate 2020/01/15, only the
        ' 2019 row qualifies. Rows flagged BWEND 'Y' are dropped unless BWEDT is null. An empty
        ' parDate has already been replaced by today in yyyy/MM/dd form.
        strSelect = " SELECT TOP 100 PERCENT a.BWENO AS StaffID, 員工基本資料.員工姓名  as StaffName ," _
                 & " a.BWDPT as DepNo , 部門名稱.部門名稱 as DepName," _
                 & " a.BWSDT as CreateDate , 職別代碼 as RankNo, 職別名稱 as RankName " _
                 & " FROM BWKM a LEFT OUTER JOIN 部門名稱 ON a.BWDPT = dbo.部門名稱.部門代碼 " _
                 & " LEFT OUTER JOIN 員工基本資料 ON a.BWENO = dbo.員工基本資料.員工代碼 " _
                 & " Left Outer Join 職別名稱 on 職別代碼=a.BWAQN " _
                 & " WHERE   (ISNULL(a.BWSDT, '') =" _
                 & " (SELECT MAX(BWSDT) FROM Bwkm c WHERE c.bweno = a.BWENO AND " _
                 & " (c.BWSDT <= '" & SqlQuote(parDate) & "')))  AND ((a.BWEND <> 'Y') OR(a.BWEDT IS NULL)) "
        strWhere = ""
        ' 給人員代碼時
        If parStaffID <> Nothing Then
            ' Each optional filter starts with " and", which fits because the base WHERE already
            ' holds a complete condition.
            strWhere = strWhere & " and  a.BWENO = '" & SqlQuote(parStaffID) & "' "
        End If

        ' 給部門代碼時
        If parDep <> Nothing Then
            strWhere = strWhere & " and  a.BWDPT = '" & SqlQuote(parDep) & "' "
        End If

        ' Rows come back sorted by staff code; TOP 100 PERCENT puts no limit on the count.
        Dim strOrder As String = " ORDER BY  a.BWENO "
        strXSql = strSelect & strWhere & strOrder

        Return strXSql

    End Function

    ''' <summary>
    ''' Builds a query over codOutlayCode alias A for one code version (year), with optional
    ''' parent-name and account joins and a set of optional filters. The returned text ends with the
    ''' WHERE clause and has no ORDER BY.
    ''' </summary>
    Public Shared Function GetOutlaySql(Optional parField As String = Nothing, Optional parYear As Integer = 0, _
                                        Optional parDate As String = Nothing, Optional parPlanCode As String = Nothing, _
                                        Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional parOulName As String = Nothing, _
                                        Optional parLevel As Integer = 0, Optional parJoinFlag As String = Nothing, Optional parFullName As Boolean = True, _
                                        Optional parWhereTxt As String = Nothing, Optional parOrderBy As String = Nothing) As String
        Dim strSelect As String
        Dim strFrom As String
        Dim strWhere As String

        '20200223 取得年度
        If parYear = 0 Then parYear = GetWorkCYear(Nothing, 0)

        '自訂資料時
        If parField = "" Then
            ' With no custom field list and a join flag, the key column is the code version, then
            ' the flag, then the outlay code. For example, version 109, flag "-" and code 5101
            ' give "109-5101".
            If parJoinFlag <> Nothing Then
                strSelect = " Select (Convert(varchar, A.codCodeVer)  + '" & SqlQuote(parJoinFlag) & "' + A.oulOutlayCode)  as OulCode "
                If parFullName Then
                    ' C is the direct parent row, so the name reads parent─own. Under SQL Server's
                    ' default null concatenation, a row that has no parent gets a NULL oulName
                    ' here.
                    strSelect = strSelect & " , (C.oulOutlayName +'─' + A.oulOutlayName)  as oulName  "
                End If
            Else
                strSelect = "Select A.* "
            End If
        Else
            ' parField is used verbatim as the whole select clause, so it must begin with Select.
            ' Its text also decides, below, whether the Q join is added.
            strSelect = parField
        End If

        '自外至內開始組建
        strFrom = " FROM codOutlayCode A "

        '左上層加入，最高層時則為空
        strFrom = strFrom & " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer = B.codCodeVer AND A.oulOutlayCode LIKE B.oulOutlayCode + '_%'"
        ' B matches every row of the same version whose code is a strict prefix of A's code. As a
        ' result, one A row can appear once for each ancestor it has.
        If parFullName Then
            ' C must be exactly one level above A, and its code must be a prefix of A's. The '_%'
            ' pattern needs at least one more character, so a row never matches itself. For
            ' example, A 5101 at level 2 pairs with C 51 at level 1.
            strFrom = strFrom & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer = C.codCodeVer AND A.OulLevel = C.OulLevel + 1 AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' "
        End If

        ' The test is a plain, case-sensitive substring search that starts after position 0. Any
        ' "Q." in the select text, even inside another name, adds the Right Join, which keeps
        ' every actAccCode row. The plan-code filters below refer to Q, so a caller that passes
        ' parPlanCode needs a select list that mentions Q.
        If strSelect.IndexOf("Q.") > 0 Then
            strFrom = strFrom & " Right Join actAccCode Q on  Q.accCodeVer= A.codCodeVer and Q.accOutlayCode=A.oulOutlayCode "
        End If

        ' The year is concatenated as a number; everything after this point is appended with a
        ' leading and.
        strWhere = " WHERE (A.codCodeVer = " & parYear & ") "
        ' An Integer compared with Nothing is compared with 0, so level 0 adds no filter. Any
        ' other level keeps rows at or below it, written as a quoted value.
        If parLevel <> Nothing Then
            strWhere = strWhere & " AND (A.oulLevel >= '" & parLevel & "')  "
        End If
        ' parWhereTxt is inserted as given, so it must begin with its own " and ".
        If parWhereTxt <> Nothing Then
            strWhere = strWhere & parWhereTxt
        End If
        If parPlanCode <> Nothing Then
            strWhere = strWhere & " and Q.accPlanCode = '" & SqlQuote(parPlanCode) & "'"
        End If

        '日期增加由 parDate 字串中區隔開  例如 2017/01/01,2017/12/31

        '有時間時，才篩選計畫的日期,
        If parDate <> Nothing Then

            ' A code is kept when it was created on or before the end bound and is either not
            ' stopped (flag other than '1') or stopped after the start bound. For example, with
            ' the window 2017/01/01 to 2017/12/31, a code stopped on 2017/06/30 is still listed. A
            ' null create date becomes '' and so passes the first test.
            Dim dateJS, dateJE As String
            '區分是給一天或兩天
            If parDate.IndexOf(",") >= 0 Then
                ' "start,end" uses the first part for the start and the second for the end, and
                ' any further parts are ignored. A single value feeds both StrToDate calls, with 1
                ' and 31 as the second argument.
                Dim strParDate As String() = parDate.Split(",")
                dateJS = StrToDate(strParDate(0), 1)
                dateJE = StrToDate(strParDate(1), 31)
            Else
                dateJS = StrToDate(parDate, 1)
                dateJE = StrToDate(parDate, 31)
            End If

            ' 科目資料
            strWhere = strWhere & " AND (ISNULL( A.oulCreateDate,'')<='" & dateJE & "' " & _
                   "AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & dateJS & "')) "
        End If

        '篩選計畫資料及科目的計畫代號
        If parPlanCode <> Nothing Then
            ' This prefix LIKE joins the exact match added earlier, so together they keep rows
            ' whose plan code equals parPlanCode.
            strWhere = strWhere & " And Q.accPlanCode Like '" & SqlQuote(parPlanCode) & "%' "
        End If

        ' Matches one outlay code exactly; a name filter, in contrast, keeps any name that
        ' contains the text.
        If parOulCode <> Nothing Then
            strWhere = strWhere & " and A.oulOutlayCode ='" & SqlQuote(parOulCode) & "' "
        End If

        If parOulName <> Nothing Then
            strWhere = strWhere & " and A.oulOutlayName like '%" & SqlQuote(parOulName) & "%' "
        End If

        Return strSelect & strFrom & strWhere

    End Function

    ''' <summary>
    ''' Same building steps as GetOutlaySql, except that the actAccCode join and every filter on it
    ''' depend on parTableFlag rather than on the select text. With the flag set, accounts are also
    ''' limited by their own date window.
    ''' </summary>
    Public Shared Function GetOutlayFrmPlanSql(Optional parField As String = Nothing, Optional parYear As Integer = 0, _
   Optional parDate As String = Nothing, Optional parPlanCode As String = Nothing, _
   Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional parOulName As String = Nothing, _
   Optional parLevel As Integer = 0, Optional parJoinFlag As String = Nothing, Optional parFullName As Boolean = True, _
    Optional parTableFlag As Boolean = False, _
   Optional parWhereTxt As String = Nothing, Optional parOrderBy As String = Nothing) As String
        Dim strSelect As String
        Dim strFrom As String
        Dim strWhere As String

        '20200223 取得年度
        If parYear = 0 Then parYear = GetWorkCYear(Nothing, 0)

        '自訂資料時
        If parField = "" Then
            If parJoinFlag <> Nothing Then
                ' Distinct removes the repeats that the B join and the Q join can produce for one
                ' outlay code.
                strSelect = " Select Distinct  (Convert(varchar, A.codCodeVer)  + '" & SqlQuote(parJoinFlag) & "' + A.oulOutlayCode)  as OulCode "
                If parFullName Then
                    ' IsNull on both parts keeps a top-level code's own name when no parent is
                    ' found. For example, a parent name P and own name N give "P─N", while a code
                    ' with no parent gives just "N".
                    strSelect = strSelect & " , (IsNull(C.oulOutlayName +'─','') + IsNull( A.oulOutlayName,'') )  as oulName  "
                End If
            Else
                strSelect = "Select A.* "
            End If
        Else
            strSelect = parField
        End If

        '自外至內開始組建
        strFrom = " FROM codOutlayCode A "

        '左上層加入，最高層時則為空
        strFrom = strFrom & " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer = B.codCodeVer AND A.oulOutlayCode LIKE B.oulOutlayCode + '_%'"
        If parFullName Then
            strFrom = strFrom & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer = C.codCodeVer AND A.OulLevel = C.OulLevel + 1 AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' "
        End If

        ' With parTableFlag false, no Q table exists in the query. Every Q condition below is
        ' therefore guarded by the same flag.
        If parTableFlag Then
            strFrom = strFrom & " Right Join actAccCode Q on  Q.accCodeVer= A.codCodeVer and Q.accOutlayCode=A.oulOutlayCode "
        End If

        strWhere = " WHERE (A.codCodeVer = " & parYear & ") "
        If parLevel <> Nothing Then
            strWhere = strWhere & " AND (A.oulLevel >= '" & parLevel & "')  "
        End If
        If parWhereTxt <> Nothing Then
            strWhere = strWhere & parWhereTxt
        End If
        If parPlanCode <> Nothing Then
            ' Without the table flag, parPlanCode is ignored entirely, both here and in the LIKE
            ' filter further down.
            If parTableFlag Then
                strWhere = strWhere & " and Q.accPlanCode = '" & SqlQuote(parPlanCode) & "'"
            End If
        End If

        '日期增加由 parDate 字串中區隔開  例如 2017/01/01,2017/12/31

        '有時間時，才篩選計畫的日期,
        If parDate <> Nothing Then

            Dim dateJS, dateJE As String
            '區分是給一天或兩天
            If parDate.IndexOf(",") >= 0 Then
                Dim strParDate As String() = parDate.Split(",")
                dateJS = StrToDate(strParDate(0), 1)
                dateJE = StrToDate(strParDate(1), 31)
            Else
                dateJS = StrToDate(parDate, 1)
                dateJE = StrToDate(parDate, 31)
            End If

            ' 科目資料
            strWhere = strWhere & " AND (ISNULL( A.oulCreateDate,'')<='" & dateJE & "' " & _
            "AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate>'" & dateJS & "')) "

            ' The accounts get the same kind of date window as the codes: created on or before the
            ' end bound, and either not stopped or stopped after the start bound.
            If parTableFlag Then
                ' 編列數表
                strWhere = strWhere & " AND (ISNULL( Q.accCreateDate,'')<='" & dateJE & "' " & _
                "AND ( ISNULL(Q.accStopFlag,'')<>'1' OR Q.accStopDate>'" & dateJS & "')) "
            End If
        End If

        If parTableFlag Then
            '篩選計畫資料及科目的計畫代號
            If parPlanCode <> Nothing Then
                strWhere = strWhere & " And Q.accPlanCode Like '" & SqlQuote(parPlanCode) & "%' "
            End If
        End If
        If parOulCode <> Nothing Then
            strWhere = strWhere & " and A.oulOutlayCode ='" & SqlQuote(parOulCode) & "' "
        End If

        If parOulName <> Nothing Then
            strWhere = strWhere & " and A.oulOutlayName like '%" & SqlQuote(parOulName) & "%' "
        End If

        ' As in GetOutlaySql, the text ends with the WHERE clause and carries no ORDER BY.
        Return strSelect & strFrom & strWhere

    End Function

    Public Shared Function GetOutlayDT(Optional parField As String = Nothing, Optional parYear As Integer = 0, _
   Optional parDate As String = Nothing, Optional parPlanCode As String = Nothing, _
   Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional parOulName As String = Nothing, _
   Optional parLevel As Integer = 0, Optional parJoinFlag As String = Nothing, Optional parFullName As Boolean = True, _
   Optional parWhereTxt As String = Nothing, Optional parOrderBy As String = Nothing) As DataTable
        Dim selSql As String

        ' The first attempt joins actAccCode, so plan-code and account date filters apply.
        selSql = GetOutlayFrmPlanSql(parField, parYear, parDate, parPlanCode, parOulYear, parOulCode, _
                              parOulName, parLevel, parJoinFlag, parFullName, True, parWhereTxt, parOrderBy)
        ' The Integer -1 is passed unchanged to SqlDbHelper.GetDbTable, like every other call in
        ' this class.
        GetOutlayDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)

        '假如以計畫代號篩選時，程式會自動以科目的篩選條件降低條件， 
        ' 確定有計畫代號篩選時
        If GetOutlayDT.Rows.Count <= 0 Then
            ' When the first attempt returns no rows, the query is rebuilt without the account
            ' join. This drops the plan-code and account-date conditions and keeps the year,
            ' level, code, name, outlay-date and parWhereTxt filters. For example, a plan with no
            ' accounts in the year then yields all outlay codes of that year that match the other
            ' filters.
            selSql = GetOutlayFrmPlanSql(parField, parYear, parDate, parPlanCode, _
                              parOulYear, parOulCode, parOulName, parLevel, parJoinFlag, parFullName, _
                              False, parWhereTxt, parOrderBy)
            ' The second result replaces the first, even when it is also empty.
            GetOutlayDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)
        End If

    End Function

    '***************************************************************************************
    ' 取得計畫編列部門資料
    '***************************************************************************************
    Public Shared Function GetPlanDepSql(Optional parField As String = Nothing, Optional parYear As Integer = 0, _
        Optional parPlanCode As String = Nothing, Optional parPlanName As String = Nothing, Optional parDepCode As String = Nothing, _
        Optional parWhereTxt As String = Nothing, Optional parGroupTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String
        ' Builds a query over codPlanDep alias A. P (plan) and D (department) joins are added only
        ' when the select text contains "P." or "D.". The default column list contains neither, so
        ' it brings in no joins.
        Dim selSql As String
        If parField = Nothing Then
            selSql = "Select  A.pdpTeaCode, A.pdpPlanCode, A.pdpOutlayYear "
        Else
            selSql = parField
        End If

        selSql = selSql & " FROM codPlanDep A "
        ' This is a plain substring test, so any "P." in the text, including one inside another
        ' name, adds the join.
        If selSql.IndexOf("P.") > 0 Then
            selSql = selSql & " LEFT OUTER JOIN codPlanCode P ON A.pdpOutlayYear = P.codCodeVer AND P.plnPlanCode = A. pdpPlanCode  "
        End If
        If selSql.IndexOf("D.") > 0 Then
            selSql = selSql & " Left Join codDepartName D  On A.pdpTeaCode =D.dptCode "
        End If

        ' An Integer equal to Nothing means 0, so a zero year falls back to GetWorkCYear.
        If parYear = Nothing Then
            parYear = GetWorkCYear(Nothing, 0)
        End If

        ' "Where 1= 1" lets each later filter start with " and" whatever combination is used.
        selSql = selSql & " Where 1= 1 " &
            " And pdpOutlayYear =" & parYear & " "

        If parPlanCode <> Nothing Then
            ' LIKE is used without added wildcards. A plain code therefore matches exactly, while
            ' a % inside parPlanCode widens the match, since SqlQuote doubles only quotes.
            selSql = selSql & " and A.pdpPlanCode Like '" & SqlQuote(parPlanCode) & "' "
        End If

        If parDepCode <> Nothing Then
            selSql = selSql & " and A.pdpTeaCode = '" & SqlQuote(parDepCode) & "' "
        End If
        If parWhereTxt <> Nothing Then
            selSql = selSql & parWhereTxt
        End If

        ' ORDER BY is always written. parOrderTxt replaces the default plan-code ordering and must
        ' hold only the column list, and parWhereTxt must not contain its own ORDER BY.
        selSql = selSql & " ORDER BY "
        '增加parOrderTxt
        If parOrderTxt <> Nothing Then
            selSql = selSql & parOrderTxt
        Else
            selSql = selSql & " A.pdpPlanCode "
        End If


        Return selSql

    End Function

    '***************************************************************************************
    ' 取得計畫編列部門
    '***************************************************************************************
    Public Shared Function GetPlanDepDT(Optional parField As String = Nothing, Optional parYear As String = Nothing, _
    Optional parPlanCode As String = Nothing, Optional parPlanName As String = Nothing, Optional parDepCode As String = Nothing, _
    Optional parWhereTxt As String = Nothing, Optional parGroupTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As DataTable
        Dim selSql As String
        ' parYear is a String here and converts to the Integer parameter implicitly. Nothing
        ' becomes 0 and so the default year, while non-numeric text fails the conversion.
        selSql = GetPlanDepSql(parField, parYear, parPlanCode, parPlanName, parDepCode, parWhereTxt, parGroupTxt, parOrderTxt)
        ' Returns whatever table the helper produces for the built text.
        GetPlanDepDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)
    End Function

    '***************************************************************************************
    ' 取得計畫編列機關
    '***************************************************************************************
    Public Shared Function GetPlanBizSql(Optional parField As String = Nothing, Optional parYear As Integer = 0, _
        Optional parPlanCode As String = Nothing, Optional parPlanName As String = Nothing, Optional parBizCode As String = Nothing, _
        Optional parWhereTxt As String = Nothing, Optional parGroupTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String

        ' Mirrors GetPlanDepSql for codPlanBiz. The optional joins are P for plans and B for
        ' codBizName, each found by the same substring test.
        Dim selSql As String
        If parField = Nothing Then
            selSql = "Select  A.pbBizCode, A.pbPlanCode, A.pbOutlayYear "
        Else
            selSql = parField
        End If

        selSql = selSql & " FROM codPlanBiz A "
        If selSql.IndexOf("P.") > 0 Then
            selSql = selSql & " LEFT OUTER JOIN codPlanCode P ON A.pbOutlayYear = P.codCodeVer AND P.plnPlanCode = A. pbPlanCode  "
        End If
        If selSql.IndexOf("B.") > 0 Then
            ' The B join also matches on code version, so a business name is taken from the same
            ' year as the plan row.
            selSql = selSql & " Left Join codBizName B  On A.pbBizCode =B.BizCode And B.codCodeVer=A.pbOutlayYear "
        End If
        If parYear = Nothing Then
            parYear = GetWorkCYear(Nothing, 0)
        End If
        ' The year filter is always present; an omitted year was replaced just above.
        selSql = selSql & " Where 1= 1 " &
            " And pbOutlayYear =" & parYear & " "
        If parPlanCode <> Nothing Then
            ' Like the department version, this LIKE adds no wildcards of its own.
            selSql = selSql & " and A.pbPlanCode Like '" & SqlQuote(parPlanCode) & "' "
        End If
        If parBizCode <> Nothing Then
            selSql = selSql & " and A.pbBizCode = '" & SqlQuote(parBizCode) & "' "
        End If
        If parWhereTxt <> Nothing Then
            selSql = selSql & parWhereTxt
        End If
        ' ORDER BY is always appended; parOrderTxt, when given, replaces the default plan-code
        ' column.
        selSql = selSql & " ORDER BY "
        '增加parOrderTxt
        If parOrderTxt <> Nothing Then
            selSql = selSql & parOrderTxt
        Else
            selSql = selSql & " A.pbPlanCode "
        End If


        Return selSql

    End Function

    '***************************************************************************************
    ' 取得計畫編列機關
    '***************************************************************************************

    Public Shared Function GetPlanBizDT(Optional parField As String = Nothing, Optional parYear As String = Nothing, _
    Optional parPlanCode As String = Nothing, Optional parPlanName As String = Nothing, Optional parBizCode As String = Nothing, _
    Optional parWhereTxt As String = Nothing, Optional parGroupTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As DataTable
        Dim selSql As String
        ' The string parYear converts implicitly to GetPlanBizSql's Integer parameter, so Nothing
        ' selects the default year.
        selSql = GetPlanBizSql(parField, parYear, parPlanCode, parPlanName, parBizCode, parWhereTxt, parGroupTxt, parOrderTxt)
        GetPlanBizDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)
    End Function

    '**************************************************************************************
    'GetDepSql 取單位資料
    'parYear=傳入欲取資料的年度，以計算其最終月份,parMonth=傳入欲取資料的單位之某月份，
    ' 例如傳入2月，則取得起始年度至2月份的所有資料
    '**************************************************************************************
    Public Shared Function GetDepSql(Optional parField As String = Nothing, Optional parYear As String = Nothing, _
    Optional parMonth As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parGroupTxt As String = Nothing, _
    Optional parOrderTxt As String = Nothing) As String
        ' Builds a query over 部門名稱 that keeps the departments in force on a cut-off date. The
        ' cut-off is the last day of parMonth in the given year, or the year's last day when no
        ' month is given.
        Dim selSql As String
        Dim endD As String

        If parYear = Nothing Then parYear = GetWorkCYear(Nothing, 0)

        '設定日期
        If parMonth <> Nothing Then
            ' The year plus 1911 forms the calendar year, and DaysInMonth supplies the last day.
            ' For example, parYear "109" and parMonth "2" give 2020/2/29. The Date is turned back
            ' into text by the implicit conversion to endD, so its form inside the SQL follows the
            ' current culture's date format.
            endD = CDate(CDbl(parYear) + 1911 & "/" & parMonth & "/" & System.DateTime.DaysInMonth(CDbl(parYear) + 1911, CInt(parMonth)))
        Else
            ' Without a month the cut-off is December 31. For example, "109" gives 2020/12/31
            ' before the same conversion to text.
            endD = CDate(CInt(parYear) + 1911 & "/" & "12" & "/" & "31")
        End If

        If parField = Nothing Then
            selSql = " Select A.*  "
        Else
            selSql = parField
        End If

        selSql = selSql & " From 部門名稱 A "
        selSql = selSql & " Where  1=1 "
        ' A department is kept when it was created on or before the cut-off and either is not
        ' flagged 'Y' as stopped or was stopped after the cut-off. A null create date becomes ''
        ' and passes.
        selSql = selSql & " AND (ISNULL(A.建立日期, '') <= '" & endD & "') "
        selSql = selSql & " AND ((ISNULL(A.停用否, '') <> 'Y') OR  (A.停用日期 > '" & endD & "')) "

        ' The three fragments are appended in where, group, order sequence with no keywords added.
        ' Group and order text must therefore carry their own GROUP BY and ORDER BY.
        If parWhereTxt <> Nothing Then selSql = selSql & parWhereTxt
        If parGroupTxt <> Nothing Then selSql = selSql & parGroupTxt
        If parOrderTxt <> Nothing Then selSql = selSql & parOrderTxt

        Return selSql

    End Function

    '***************************************************************************************
    ' 取得部門資料
    '***************************************************************************************

    Public Shared Function GetExtraDepDataDT(Optional parField As String = Nothing, _
        Optional parDepID As String = Nothing, Optional parMonth As String = Nothing) As DataTable
        ' Lists actDtlExtra unit numbers with their names from 部門名稱, optionally for one unit and
        ' one approval month.
        Dim selSql As String

        selSql = "Select acdExtUserUnitNo , 部門名稱  from actDtlExtra left outer join 部門名稱 on 部門名稱.部門代碼 = acdExtUserUnitNo "
        If parMonth <> Nothing Then
            ' actPay is joined only when a month is given, because only the month filter refers to
            ' it.
            selSql = selSql & " left outer join actPay on actPay.acmYear= actDtlExtra.acmYear and " _
                            & " actpay.acmNo=actDtlExtra.acmNo and actpay.acppayyear =actdtlextra.acppayyear and " _
                            & " actpay.acppayno =actdtlextra.acppayno"
        End If
        selSql = selSql & " where 1=1 "
        If parDepID <> Nothing Then '採購單位( 部門 )統一編號
            selSql = selSql & " and acdExtUserUnitNo ='" & SqlQuote(parDepID) & "'"
        End If
        If parMonth <> Nothing Then '核定月份
            ' Rows with no matching actPay have a null month, so with a month given they drop out
            ' even though the join is an outer one.
            selSql = selSql & " and actpay.acpPayMonth ='" & SqlQuote(parMonth) & "'"
        End If

        GetExtraDepDataDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)

    End Function


    '***************************************************************************************
    ' 取得部門資料
    ' parFlag 用來傳入，短碼 或 長碼則接多個資料
    '***************************************************************************************

    Public Shared Function GetDepDataDT(Optional parFlag As String = "1", _
        Optional parYear As String = Nothing, Optional parMonth As String = Nothing, _
       Optional parPlanID As String = Nothing, Optional parDepID As String = Nothing) As DataTable
        ' Lists department code and name as Code and Name, using GetDepSql for the date cut-off.
        Dim selSql As String

        ' 過濾檢查式
        Dim sWhere As String


        ' 設定欄位及長久碼欄位
        Select Case parFlag
            Case "1"
                ' Only flag "1" sets a column list. Any other flag leaves selSql as Nothing, so
                ' GetDepSql falls back to " Select A.* ".
                selSql = "Select A.部門代碼 as Code, A.部門名稱 as Name "
        End Select
        ' 過濾 單位
        If parDepID <> Nothing Then
            ' The filter starts with " and" because GetDepSql appends it straight after its own
            ' conditions. With no department given, sWhere stays Nothing and nothing is added.
            sWhere = " and A.部門代碼 = '" & SqlQuote(parDepID) & "'"
        End If

        ' parYear and parMonth pass through, so the cut-off rules of GetDepSql apply here.
        selSql = GetDepSql(selSql, parYear, parMonth, sWhere)

        GetDepDataDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)

    End Function

    '****************************************************************************************
    '取得某計畫某隊別及設定撥用單位資料,單位年度作業設定檔
    ' parFlag 用來區分啟用單位及設定撥用計畫之單位時使用， 1= 啟用之撥用單位
    ' parFlag = 2 -> 選擇某計畫的設定撥用之科目(於編列科目計畫時啟用)
    '****************************************************************************************
    Public Shared Function GetPlanOutlaySql(Optional parField As String = Nothing, Optional parWhereTxt As String = Nothing, _
                                            Optional parOrderTxt As String = Nothing) As String
        ' Builds a query over codPlanOutlay alias A. Joins to 部門名稱 (D), 隊別名稱 (T), 用途別科目 (O) and
        ' 計畫科目 (P) are each added only when the select text contains that alias followed by a dot.
        Dim selSql As String

        If parField <> Nothing Then
            selSql = parField
        Else
            selSql = " Select A.* "
        End If
        selSql = selSql & " From codPlanOutlay A "

        If selSql.IndexOf("D.") > 0 Then
            selSql = selSql & " Left Outer Join 部門名稱 D on D.部門代碼= A.polDepCode  "
        End If
        If selSql.IndexOf("T.") > 0 Then
            selSql = selSql & " Left Outer Join 隊別名稱 T on T.隊別代碼= A.polTeamKind  "
        End If
        If selSql.IndexOf("O.") > 0 Then
            ' O and P are matched on year as well as code, so names come from the same 科目年度別 as
            ' the row.
            selSql = selSql & " Left Outer Join 用途別科目 O on O.用途別代碼= A.polOutlayCode and O.科目年度別= A.polOutlayYear   " _
                 & " "
        End If
        If selSql.IndexOf("P.") > 0 Then
            selSql = selSql & " Left Outer Join 計畫科目 P on P.計畫代碼= A.polPlanCode and P.科目年度別= A.polOutlayYear   " _
                 & " "
        End If
        ' parWhereTxt goes straight after "where 1=1", so it must begin with " and".
        selSql = selSql & " where 1=1 "

        If parWhereTxt <> Nothing Then selSql = selSql & parWhereTxt

        ' The order text is appended with no keyword, so callers pass their own ORDER BY.
        If parOrderTxt <> Nothing Then selSql = selSql & parOrderTxt

        Return selSql

    End Function

    ''' <summary>
    ''' Builds the select list, filters and ordering for one of two listings, then hands them to
    ''' GetPlanOutlaySql. Any flag other than "1" or "2" leaves the select list and order empty, so
    ''' the query becomes " Select A.* " with only the filters.
    ''' </summary>
    Public Shared Function GetPlanOutlayDT(ByVal parFlag As String, Optional ByVal parYear As String = Nothing, Optional ByVal parTeamCode As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim selSql As String
        Dim whereType As String
        Dim orderByType As String


        If parYear = Nothing Then parYear = GetWorkCYear(Nothing, 0)

        ' Flag "1" lists distinct plan, team and department combinations with their names. Its
        ' select list names P, T and D, so all three of those joins are added.
        If parFlag = "1" Then  '計畫過濾撥用科目
            selSql = " Select distinct P.計畫名稱 as PlanName, T.隊別名稱 as TeamName, D.部門名稱 as DepName," _
           & " A.polDepCode, A.polPlanCode, A.polOutlayYear,  A.polTeamKind "
            If parWhereTxt <> Nothing Then whereType = whereType & parWhereTxt
            If parOrderTxt <> Nothing Then orderByType = parWhereTxt Else orderByType = "  order by  " _
            & "A.polTeamKind, A.polDepCode, A.polPlanCode  "
        ElseIf parFlag = "2" Then '依某計畫過濾該計畫之所有各單位所設定撥用科目
            ' Flag "2" lists the outlay codes set for a plan. For example, code 5101 with name N
            ' becomes "5101 N". The O alias here brings in the 用途別科目 join.
            selSql = " Select (A.polOutlayCode+ ' ' + O.用途別名稱) as oulName,  A.polOutlayCode "
            orderByType = "  order by A.polOutlayCode "

            If parDepCode <> Nothing Then
                whereType = whereType & " and polDepCode ='" & SqlQuote(parDepCode) & "' "
            End If
        End If

        ' whereType may still be Nothing here, and concatenating with Nothing yields just the new
        ' text. The year condition is therefore always present.
        whereType = whereType & "  and polOutlayYear=" & parYear & " "

        ' Team and plan filters are exact matches and apply under both flags.
        If parTeamCode <> Nothing Then whereType = whereType & " and  A.polTeamKind ='" & SqlQuote(parTeamCode) & "' "
        If parPlanCode <> Nothing Then whereType = whereType & " and  A.polPlanCode ='" & SqlQuote(parPlanCode) & "' "

        If parWhereTxt <> Nothing Then
            whereType = whereType & parWhereTxt
        End If
        If parOrderTxt <> Nothing Then
            orderByType = orderByType & parOrderTxt
        End If

        ' The pieces are passed as parField, parWhereTxt and parOrderTxt, so this function's
        ' select list decides which joins GetPlanOutlaySql adds.
        selSql = GetPlanOutlaySql(selSql, whereType, orderByType)

        GetPlanOutlayDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)

    End Function



    '****************************************************************************************
    ' 取得計畫科目
    ' 先用部門 -> 計畫科目 -> 科目
    ' 篩選資料後再由時間篩選
    '****************************************************************************************


    Public Shared Function GetactAccCodeDT(Optional parField As String = Nothing, Optional parDepCode As String = Nothing, _
                               Optional parPlanCode As String = Nothing, Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, _
                               Optional parDate As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As DataTable
        Dim selSql As String
        ' All arguments are forwarded unchanged, so the defaults and the year rule come from
        ' GetactAccCodeSql.
        selSql = GetactAccCodeSql(parField, parDepCode, parPlanCode, parOulYear, parOulCode, parDate, parWhereTxt, parOrderTxt)

        GetactAccCodeDT = SqlDbHelper.GetDbTable(selSql, Nothing, Nothing, Nothing, -1)
    End Function

    Public Shared Function GetactAccCodeSql(Optional parField As String = Nothing, Optional parDepCode As String = Nothing, _
                                Optional parPlanCode As String = Nothing, Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, _
                                Optional parDate As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String
        ' Builds a query over actAccCode alias A. The default columns mention D, P and O, so the
        ' department, plan and outlay joins, plus O1 for the outlay's parent, are all added.
        Dim selSql As String

        If parField <> Nothing Then
            selSql = parField
        Else
            selSql = " Select A.* , D.dptName, " _
                     & " P.plnPlanName ," _
                     & " (ISNULL(O1.oulOutlayName + '---', '') " _
                     & " + O.oulOutlayName) AS  oulOutlayName "
        End If
        selSql = selSql & " From actAccCode A "
        If selSql.IndexOf("D.") > 0 Then
            selSql = selSql & " Left Outer Join codDepartName D on D.dptCode= A.accDepCode  "
        End If
        If selSql.IndexOf("P.") > 0 Then
            selSql = selSql & " Left Outer Join codPlanCode P on P.plnPlanCode= A.accPlanCode and P.codCodeVer= A.accCodeVer   " _
                 & " "
        End If
        If selSql.IndexOf("O.") > 0 Then
            selSql = selSql & " Left Outer Join codOutlayCode O on O.oulOutlayCode= A.accOutlayCode and O.codCodeVer= A.accCodeVer   " _
                        & " "
            ' O1 is the direct parent of O: same version, one level up, with a code that is a
            ' prefix of O's. The default name column then reads "parent---own", or only the own
            ' name when there is no parent.
            selSql = selSql & " LEFT OUTER JOIN codOutlayCode O1 " _
                        & " ON O1.codCodeVer = O.codCodeVer  AND O.oulOutlayCode LIKE O1.oulOutlayCode + '_%' " _
                        & " AND O.oulLevel = O1.oulLevel + 1 "
        End If

        selSql = selSql & " where 1=1 "

        ' Exact department match, appended after the fixed "where 1=1".
        If parDepCode <> Nothing Then selSql = selSql & " And A.accDepCode ='" & SqlQuote(parDepCode) & "'"
        If parOulYear = 0 Then parOulYear = GetWorkCYear(Nothing, 0)      '浏览时的年度
        ' When neither a plan code nor an outlay code is given, the year condition is added here.
        ' With either code, the lines below add the year next to that code instead. For example,
        ' plan "A1" in year 109 adds accCodeVer=109 together with accPlanCode='A1'.
        If parOulYear > 0 _
           AndAlso parPlanCode & "" = "" _
           AndAlso parOulCode & "" = "" Then
            selSql = selSql & " And A.accCodeVer=" & parOulYear
        End If
        If parPlanCode <> Nothing Then selSql = selSql & " And A.accCodeVer=" & parOulYear & "  And  A.accPlanCode='" & SqlQuote(parPlanCode) & "' "
        If parOulCode <> Nothing Then selSql = selSql & " And A.accCodeVer=" & parOulYear & "  And  A.accOutlayCode='" & SqlQuote(parOulCode) & "' "

        Dim strDateS As String
        Dim strDateE As String

        ' The same date window as the outlay queries: created on or before the end bound, and
        ' either not stopped or stopped after the start bound. A "start,end" string is split at
        ' the comma.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim strParDate As String() = parDate.Split(",")
                strDateS = StrToDate(strParDate(0), 1)
                strDateE = StrToDate(strParDate(1), 31)
            Else
                strDateS = StrToDate(parDate, 1)
                strDateE = StrToDate(parDate, 31)
            End If
            selSql = selSql & " AND (ISNULL( A.accCreateDate,'')<='" & strDateE & "' " & _
                    "AND ( ISNULL(A.accStopFlag,'')<>'1' OR A.accStopDate >'" & strDateS & "')) "
        End If

        If parWhereTxt <> Nothing Then
            selSql = selSql & parWhereTxt
        End If
        ' ORDER BY is always written, and parOrderTxt replaces the default. The default " 1,2 "
        ' sorts by the first two output columns, which with the default select list are the first
        ' two columns of actAccCode.
        selSql = selSql & " Order By "
        If parOrderTxt <> Nothing Then
            selSql = selSql & parOrderTxt
        Else
            selSql = selSql & " 1,2 "
        End If
        Return selSql

    End Function


    '數字轉為國字
    Public Shared Function CChtNum(ByVal thisNum As Double) As String
        ' Converts the digits of CStr(thisNum) into formal numerals followed by units, so the
        ' input must format as plain digits with no sign, point or exponent. Digits beyond the
        ' last four take units from MA3 by their position, and the last four take 仟, 佰, 拾 or 元
        ' from MA2. A run of zeros writes one 零, tracked by MB4. For example, 120300 gives
        ' 壹拾貳萬零參佰零, and the final step turns the trailing 零 into 元.
        Dim thisChar As String, thisLen As Integer, i As Integer
        Dim MA1() As String = {"零", "壹", "貳", "參", "肆", "伍", "陸", "柒", "捌", "玖"}
        Dim MA2() As String = {"元", "拾", "佰", "仟", "萬", "拾", "佰", "仟", "億"}
        Dim MA3() As String = {"萬", "拾", "佰", "仟", "億"}
        Dim MB4 As Boolean, MB2 As String
        thisChar = CStr(thisNum)
        thisLen = Len(thisChar)
        If thisLen > 4 Then
            ' For 5 to 9 digits, MA3(thisLen - 4 - i) gives the unit of the upper part. For
            ' example, 50000 puts 伍萬 here.
            For i = 1 To thisLen - 4 Step 1
                If CDbl(Mid(thisChar, i, 1)) = 0 Then
                    If MB4 Then
                    Else
                        MB4 = True
                        MB2 = MB2 & MA1(Mid(thisChar, i, 1))
                    End If
                Else
                    MB4 = False
                    MB2 = MB2 & MA1(Mid(thisChar, i, 1)) & MA3(thisLen - 4 - i)
                End If
            Next
            ' A trailing 零 in the upper part becomes 萬. For example, 100000 gives "壹拾萬" and
            ' then, after the last step, "壹拾萬元". A 零 straight after 億 stays, as the
            ' ten-thousands part is all zeros, and the last four digits add no second 零.
            If Right(MB2, 1) = "零" AndAlso Right(MB2, 2) <> "億零" Then MB2 = Left(MB2, Len(MB2) - 1) & "萬"
            MB4 = (Right(MB2, 2) = "億零")
            ' The last four digits use MA2(thisLen - i), which covers indexes 3 down to 0. For
            ' example, 50000 adds a single 零 here, which later becomes 元, giving 伍萬元.
            For i = thisLen - 4 + 1 To thisLen Step 1
                If CDbl(Mid(thisChar, i, 1)) = 0 Then
                    If MB4 Then
                    Else
                        MB4 = True
                        MB2 = MB2 & MA1(Mid(thisChar, i, 1))
                    End If
                Else
                    MB4 = False
                    MB2 = MB2 & MA1(Mid(thisChar, i, 1)) & MA2(thisLen - i)
                End If
            Next
        Else
            ' Numbers of four digits or fewer skip the upper part. For example, 1005 gives 壹仟,
            ' then 零 for the zeros, then 伍元.
            For i = 1 To thisLen Step 1
                If CDbl(Mid(thisChar, i, 1)) = 0 Then
                    If MB4 Then
                    Else
                        MB4 = True
                        MB2 = MB2 & MA1(Mid(thisChar, i, 1))
                    End If
                Else
                    MB4 = False
                    MB2 = MB2 & MA1(Mid(thisChar, i, 1)) & MA2(thisLen - i)
                End If
            Next
        End If
        ' A trailing 零 means the number ended in zeros, so it becomes 元. For example, 1000 turns
        ' 壹仟零 into 壹仟元.
        If Right(MB2, 1) = "零" Then MB2 = Left(MB2, Len(MB2) - 1) & "元"
        CChtNum = MB2
    End Function

    ' ************************************************************************** 
    ' 檢查 SESSION  USER  
    ' 用法  CheckSession ( PAGE , SESSION("USER") )
    ' ************************************************************************** 
    Public Shared Sub CheckSession(ByRef parWebPage As Object, ByVal parUserName As Object, Optional ByVal parHolder As String = "0")
        ' Redirects when the user is Nothing or empty text. parHolder "0" points to Default.aspx
        ' beside the page, and any other value points one folder up. The calls are late-bound, so
        ' parWebPage must expose a response object with redirect.
        If parUserName Is Nothing Then
            With parWebPage
                If parHolder = "0" Then
                    .response.redirect("Default.aspx")
                Else
                    .response.redirect("../Default.aspx")
                End If
            End With
        Else
            ' Concatenating with "" turns the Object into text, so an empty user name is treated
            ' the same as a missing one.
            If parUserName & "" = "" Then
                With parWebPage
                    If parHolder = "0" Then
                        .response.redirect("Default.aspx")
                    Else
                        .response.redirect("../Default.aspx")
                    End If
                End With
            End If
        End If
    End Sub

    ' *********************************************************************************************
    ' 傳入數字，傳回大寫數字
    ' *********************************************************************************************
    Public Shared Function NumberToBigNum(inputNum As String) As String

        ' Spells out 0 to 999 with 百 and 十. Values of 1000 or more give a hundreds index past the
        ' array. For example, 305 gives 三百○五, 250 gives 二百五十, 17 gives 一十七, and 0 gives Nothing.
        Dim bigNum() As String
        bigNum = {"○", "一", "二", "三", "四", "五", "六", "七", "八", "九"}

        Dim convertNum As String

        Dim inputNumInt As Integer
        Dim inputNumD2 As Integer
        Dim inputNumD0 As Integer
        Dim remainNum As Integer

        ' Integer division by 100 gives the hundreds digit, and the remainder feeds the tens and
        ' units split below.
        inputNumInt = CLng(inputNum) \ 100
        remainNum = CDbl(inputNum) - 100 * inputNumInt

        ' 給百以下
        inputNumD2 = remainNum \ 10
        inputNumD0 = remainNum - 10 * inputNumD2

        If inputNumInt > 0 Then convertNum = bigNum(inputNumInt) & "百"
        If inputNumD2 = 0 Then
            ' 一位數
            If inputNumD0 <> 0 Then
                ' With no tens digit, bigNum(0) supplies ○ before the unit digit. For example, 5
                ' becomes ○五 and 305 becomes 三百○五.
                convertNum = convertNum & bigNum(inputNumD2) & bigNum(inputNumD0)
            End If
        Else
            If inputNumD0 <> 0 Then
                convertNum = convertNum & bigNum(inputNumD2) & "十" & bigNum(inputNumD0)
            Else
                convertNum = convertNum & bigNum(inputNumD2) & "十"
            End If
        End If
        Return convertNum
    End Function


    ' *********************************************************************************************
    ' 在報表中估算需佔用的行數
    ' *********************************************************************************************
    Public Shared Function GetRptMemoRowCount(parMaxChar As Integer, parTxt As String) As Integer
        GetRptMemoRowCount = 1
    End Function

    '依單位代號來取表單標頭
    '撥用帳資料送市庫需要用到
    Public Shared Function GetTableName(ByVal Unit As String) As String
        ' Returns the department name for a unit code through a parameterized query on the
        ' SqlDbConnStr connection string from AppSettings. A Nothing or empty unit returns ""
        ' without querying.
        If Unit <> Nothing Then
            Dim strSql As String = ""

            ' The assignment SELECT writes the name into the output parameter. When no department
            ' matches, the variable keeps its initial NULL.
            strSql = "Select Top 1 @名稱 = 部門名稱 From 部門名稱 Where 部門代碼=@單位"

            Dim Cnn As New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
            Dim Cmd As New SqlCommand(strSql, Cnn)
            Dim ParaData As SqlParameter

            ParaData = New SqlParameter("@單位", SqlDbType.VarChar, 10)
            ParaData.Value = Unit
            Cmd.Parameters.Add(ParaData)

            ' ParaData now refers to the output parameter, and the check after the call reads this
            ' object.
            ParaData = New SqlParameter("@名稱", SqlDbType.VarChar, 100)
            ParaData.Direction = ParameterDirection.Output
            Cmd.Parameters.Add(ParaData)

            Cnn.Open()
            Cmd.ExecuteNonQuery()
            Cnn.Close()

            ' A NULL output comes back as DBNull, which concatenates to "", so an unknown unit
            ' also yields "".
            If Trim(ParaData.Value & "") = "" Then
                GetTableName = ""
            Else
                GetTableName = ParaData.Value.ToString
            End If

        Else
            GetTableName = ""
        End If
    End Function

    ' *********************************************************************************************
    ' UpdateDelRptDtl08
    ' 更新前，先刪除舊的資料
    ' parSqlcn 為宣告的sql Command
    ' 除  parSqlcn, parAcmYear, parAcmNo, parAcvNo 為必要之外 ,其餘為選項
    ' *********************************************************************************************
    Public Shared Sub UpdateDelRptDtl08(ByVal parSqlCm As SqlCommand, _
            ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, _
            Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, _
            Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, _
            Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
            Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0)
        ' Deletes RptDtl08 rows for one acmYear/acmNo/acvNo key, narrowed by the optional columns,
        ' on the caller's command. The command therefore brings its own connection, which must be
        ' open, and any transaction.
        With parSqlCm
            Dim dbCnt As String
            ' 先刪除
            If .Parameters.Count > 0 Then
                ' Clearing first matters because the command may still carry parameters from
                ' earlier use, and the @ names added below would collide with them.
                .Parameters.Clear()
            End If

            .CommandText = " Select Count(*) From RptDtl08 " _
                    & "Where acmYear=" & parAcmYear _
                    & " And acmNo = " & parAcmNo _
                    & " And acvNo = " & parAcvNo
            dbCnt = CStr(SqlDbHelper.GetDbVal(parSqlCm, Nothing, Nothing, -1))
            '如果有int. 類型的參數為 Null 會破錯! 因為剛開始設定時，它為nothing 故要設定為 0
            ' parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo,
            'parAcpPayNo1, parAcvSubNo1, parAcmNo1

            .CommandText = " Delete From RptDtl08 Where  (acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo = @parAcvNo ) "
            ' acmNo1 is filtered only when it is above 0. Every other optional column is filtered
            ' when it is above -1, so its default of 0 adds a "= 0" condition. Pass -1 to leave
            ' one of those columns unfiltered. For example, a call with only the three required
            ' keys also requires acvNo1, acmNo2 and the rest to be 0.
            If parAcmNo1 > 0 Then
                .CommandText = .CommandText & " And acmNo1=@parAcmNo1 "
            End If
            If parAcvNo1 > -1 Then
                .CommandText = .CommandText & " And acvNo1=@parAcvNo1 "
            End If
            If parAcmNo2 > -1 Then
                .CommandText = .CommandText & " And acmNo2=@parAcmNo2 "
            End If
            If parAcvNo2 > -1 Then
                .CommandText = .CommandText & " And acvNo2=@parAcvNo2 "
            End If
            If parAcpPayYear > -1 Then
                .CommandText = .CommandText & " And acpPayYear=@parAcpPayYear "
            End If
            If parAcpPayNo > -1 Then
                .CommandText = .CommandText & " And acpPayNo=@parAcpPayNo "
            End If
            If parAcvSubNo > -1 Then
                .CommandText = .CommandText & " And acvSubNo=@parAcvSubNo "
            End If
            If parAcpPayNo1 > -1 Then
                .CommandText = .CommandText & " And acpPayNo1=@parAcpPayNo1 "
            End If
            If parAcvSubNo1 > -1 Then
                .CommandText = .CommandText & " And acvSubNo1=@parAcvSubNo1 "
            End If

            ' Each parameter here is added under the same test that added its @ name to the text.
            ' A referenced name with no parameter makes SQL Server reject the command, so the two
            ' sets of tests must change together.
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                ' The values are passed as trimmed strings, and SqlParameter infers a string type
                ' from them. The server then converts them for comparison with the columns.
                .Add(New SqlParameter("@parAcmNo", Trim(CStr(parAcmNo))))
                .Add(New SqlParameter("@parAcvNo", Trim(CStr(parAcvNo))))
                If parAcmNo1 > 0 Then .Add(New SqlParameter("@parAcmNo1", Trim(CStr(parAcmNo1))))
                If parAcvNo1 > -1 Then .Add(New SqlParameter("@parAcvNo1", Trim(CStr(parAcvNo1))))
                If parAcmNo2 > -1 Then .Add(New SqlParameter("@parAcmNo2", Trim(CStr(parAcmNo2))))
                If parAcvNo2 > -1 Then .Add(New SqlParameter("@parAcvNo2", Trim(CStr(parAcvNo2))))
                If parAcpPayYear > -1 Then .Add(New SqlParameter("@parAcpPayYear", Trim(CStr(parAcpPayYear))))
                If parAcpPayNo > -1 Then .Add(New SqlParameter("@parAcpPayNo", Trim(CStr(parAcpPayNo))))
                If parAcvSubNo > -1 Then .Add(New SqlParameter("@parAcvSubNo", Trim(CStr(parAcvSubNo))))
                If parAcpPayNo1 > -1 Then .Add(New SqlParameter("@parAcpPayNo1", Trim(CStr(parAcpPayNo1))))
                If parAcvSubNo1 > -1 Then .Add(New SqlParameter("@parAcvSubNo1", Trim(CStr(parAcvSubNo1))))
            End With
            .ExecuteNonQuery()
        End With
    End Sub

    ' 字串常值中的單引號加倍
    Private Shared Function SqlQuote(ByVal value As String) As String
        ' Nothing is returned as Nothing, so concatenation adds nothing. Otherwise each quote is
        ' doubled so the value stays inside one string literal; for example, a'b becomes a''b.
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

End Class
