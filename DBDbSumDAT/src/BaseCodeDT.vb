Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports DB.DbSum.DAT.BaseCode
Imports ToolsFun.WebDateFun

''' <summary>
''' Looks up departments, teams, job titles and employees by handing its parameters to SQL-building
''' helpers and running the resulting text through shared query helpers, returning a DataTable, a
''' single value or a SortedList row. Each name lookup reuses a list-query builder, narrows it to
''' one column with TOP 1 and appends a descending ORDER BY on a creation or hire date, so the
''' newest matching record wins. Agent lookups first expand a user code into a set of codes, then
''' query employment data for that set. GetUserInfoDT adds a map number and level columns to each
''' employee row, reading a CPA database and a salary database before falling back to the ActMain
''' table on the main connection.
''' </summary>
Public Class BaseCodeDT

    ''' <summary>
    ''' 取得所有指定單位的部門資料DataTable
    ''' </summary>
    ''' <param name="DateStr">特定日期 日期格式：yyyyMMdd (選用)，空值表示目前所有有效資料</param>
    ''' <param name="Code">特定部門代碼 (選用)，空值表示取回所有部門資料</param>
    ''' <param name="SelectField">特定欄位名稱，空值表示所有欄位 (選用)</param>
    ''' <param name="Filter">條件式 (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDepCodeDT(
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal Code As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim SQLStr As String

        ' The helper builds the whole SELECT from the date, code, field list and filter, so any
        ' defaulting for empty arguments happens there; this method only runs the text.
        SQLStr = GetDepCodeSQL(DateStr, Code, SelectField, Filter)
        ' The connection is passed ByRef straight through to the query helper; the skipped second
        ' argument keeps its default.
        Return GetDbTable(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得特定部門代碼、日期的部門名稱
    ''' </summary>
    ''' <param name="Code">部門代碼</param>
    ''' <param name="DateStr">日期 日期格式：yyyyMMdd (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDepName(
        ByVal Code As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As String

        Dim SQLstr As String

        ' In VB a String equals Nothing when it is Nothing or "", so both return Nothing without
        ' querying the database.
        If Code = Nothing Then Return Nothing
        ' The field list "TOP 1 A.dptName" only works because it ends up right after SELECT; the
        ' appended ORDER BY on dptCreateDate DESC makes the latest record win, e.g. a department
        ' renamed twice returns its newest name.
        SQLstr = GetDepCodeSQL(DateStr, Code, "TOP 1 A.dptName") & " ORDER BY A.dptCreateDate DESC "
        Return GetDef(GetDbVal(SQLstr, , Conn))

    End Function

    ''' <summary>
    ''' 取得指定部門的隊別資料DataTable
    ''' </summary>
    ''' <param name="DepCode">部門代碼 (選用)</param>
    ''' <param name="DateStr">日期 日期格式：yyyyMMdd (選用)</param>
    ''' <param name="SubDepCode">隊別代碼 (選用)</param>
    ''' <param name="SelectField">特定欄位名稱，空值表示所有欄位 (選用)</param>
    ''' <param name="Filter">條件式 (選用)</param>
    ''' <param name="FullNameFlag">是否傳回完整隊別編號含部門</param>
    ''' <param name="JoinCodeFlag">連接編號與名稱的分隔符號 (選用，空值表示只傳回隊別代號)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSubDepCodeDT(
        Optional ByVal DepCode As String = Nothing,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal SubDepCode As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByVal FullNameFlag As Boolean = False,
        Optional ByVal JoinCodeFlag As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim SQLStr As String

        ' FullNameFlag and JoinCodeFlag are forwarded to the SQL builder, which decides how the
        ' team code columns are shaped.
        SQLStr = GetSubDepCodeSQL(DepCode, DateStr, SubDepCode, SelectField, Filter, FullNameFlag, JoinCodeFlag)
        Return GetDbTable(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得特定隊別編號、日期的隊別名稱
    ''' </summary>
    ''' <param name="SubDepCode">隊別編號</param>
    ''' <param name="DateStr">日期 日期格式：yyyyMMdd (選用)</param>
    ''' <param name="DepCode">部門編號(用於聯集條件)</param>
    ''' <param name="JoinCodeFlag">連接隊別編號與名稱的分隔符號</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type STring</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSubDepName(
        Optional ByVal SubDepCode As String = Nothing,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal DepCode As String = Nothing,
        Optional ByVal JoinCodeFlag As String = ":",
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As String

        Dim SQLstr As String

        ' Nothing and "" both end the lookup early, as in GetDepName.
        If SubDepCode = Nothing Then Return Nothing
        ' FullNameFlag stays at its default and JoinCodeFlag defaults to ":" here, unlike
        ' GetSubDepCodeDT; ordering by 建立日期 DESC returns the most recently created team name.
        SQLstr = GetSubDepCodeSQL(DepCode, DateStr, SubDepCode, "TOP 1 A.工作站名稱", , , JoinCodeFlag) & " ORDER BY A.建立日期 DESC "
        Return GetDef(GetDbVal(SQLstr, , Conn))

    End Function

    ''' <summary>
    ''' 取得所有指定單位的職別資料DataTable
    ''' </summary>
    ''' <param name="DateStr">特定日期 (選用)，空值表示目前所有有效資料</param>
    ''' <param name="Code">特定職別代碼 (選用)，空值表示取回所有職別資料</param>
    ''' <param name="SelectField">特定欄位名稱，空值表示所有欄位 (選用)</param>
    ''' <param name="Filter">條件式 (選用)</param>
    ''' <param name="Conn">資料庫連線</param>
    ''' <returns>Type DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrgCodeDT(
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal Code As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim SQLStr As String

        ' Same pattern as GetDepCodeDT: build the text, then run it on the given connection.
        SQLStr = GetOrgCodeSQL(DateStr, Code, SelectField, Filter)
        Return GetDbTable(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得特定職別代碼、日期的職別名稱
    ''' </summary>
    ''' <param name="Code">職別代碼</param>
    ''' <param name="DateStr">日期 (選用)</param>
    ''' <param name="Conn">資料庫連線</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrgName(
        ByVal Code As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByRef Conn As SqlConnection = Nothing) As String

        Dim SQLstr As String

        If Code = Nothing Then Return Nothing
        ' TOP 1 with 建立日期 DESC picks the newest job title record for the code when several exist.
        SQLstr = GetOrgCodeSQL(DateStr, Code, "TOP 1 A.職別名稱") & " ORDER BY A.建立日期 DESC "
        Return GetDef(GetDbVal(SQLstr, , Conn))

    End Function

    ''' <summary>
    ''' 取得特定員工代碼、日期的員工姓名
    ''' </summary>
    ''' <param name="Code">員工代碼</param>
    ''' <param name="DateStr">日期 (選用)</param>
    ''' <param name="Conn">資料庫連線</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUserName(
        ByVal Code As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByRef Conn As SqlConnection = Nothing) As String

        Dim SQLstr As String

        If Code = Nothing Then Return Nothing
        ' Ordering by 入職日期 DESC means an employee with several hire records gets the name from the
        ' latest one.
        SQLstr = GetUserDataSQL(Code, DateStr, "TOP 1 A.員工姓名") & " ORDER BY A.入職日期 DESC "
        Return GetDef(GetDbVal(SQLstr, , Conn))

    End Function

    ''' <summary>
    ''' 取得代理UserCode組的任職資料DataTable (如果未啟用agent則傳回本身任職資料)
    ''' </summary>
    ''' <param name="UserCode">代理UserCode組 #員工代碼 開頭</param>
    ''' <param name="DateStr"></param>
    ''' <param name="Conn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAgentDT(
        ByVal UserCode As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim SQLStr As String

        ' The agent code group is passed unchanged to GetAgentSQL together with the date, field
        ' list and filter.
        SQLStr = GetAgentSQL(UserCode, DateStr, SelectField, Filter)
        Return GetDbTable(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得代理UserCode組的員工任職資料DataTable (員工代號@PK_usrNo，如果未啟用agent則傳回本身任職資料)
    ''' </summary>
    ''' <param name="UserCode">代理UserCode組 #員工代碼 開頭</param>
    ''' <param name="DateStr">查詢日期 日期格式：yyyyMMdd (選用，空值表示現有資料)</param>
    ''' <param name="SelectField">指定回傳的欄位名稱 (選用)</param>
    ''' <param name="Filter">指定WHERE條件式 (選用)</param>
    ''' <param name="JoinBaseUser_C">是否傳回組任職資料含員工基本資料 (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>含template_user資料表</remarks>
    Public Shared Function GetAgentDataDT(
        ByVal UserCode As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByVal JoinBaseUser_C As Boolean = False,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim UserCodes As String

        ' The agent query is run only to gather codes: with JoinBaseUser_C each code is "@" plus
        ' the trimmed PK_usrNo, otherwise payCode with NULL turned into ""; DTToStr turns the Code
        ' column into the code string that GetUserDataSQL consumes.
        If JoinBaseUser_C Then
            UserCodes = DTToStr(GetAgentDT(UserCode, DateStr, "'@'+LTRIM(PK_usrNo) as Code", , Conn), "Code")
        Else
            UserCodes = DTToStr(GetAgentDT(UserCode, DateStr, "ISNULL(payCode,'') as Code", , Conn), "Code")
        End If
        ' When the agent query yields no codes, the caller's own code is used, so a user without
        ' agent setup gets their own employment data.
        If UserCodes = Nothing Then UserCodes = UserCode
        ' DateStr limits both the agent lookup and this query, while SelectField and Filter apply
        ' only here.
        Return GetDbTable(GetUserDataSQL(UserCodes, DateStr, SelectField, Filter, JoinBaseUser_C), , Conn)

    End Function

    ''' <summary>
    ''' 取得代理UserCode組的員工任職、基本資料等資料DataTable (員工代號+@PK_usrNo,如果未啟用agent則傳回本身任職資料)
    ''' </summary>
    ''' <param name="UserCode">代理UserCode組 #員工代碼 開頭</param>
    ''' <param name="AgentDateStr">設定組任職日期 (選用，空值表示現有資料)</param>
    ''' <param name="InfoDateStr">本身任職/基本/指形/職等資料日期 (選用，空值表示現有資料)</param>
    ''' <param name="CPA_ConnStr">CPA資料庫連線代碼 (選用)</param>
    ''' <param name="Salary_ConnStr">Salary資料庫連線代碼 (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>含template_user資料表</remarks>
    Public Shared Function GetAgentInfoDT(
        ByVal UserCode As String,
        Optional ByVal AgentDateStr As String = Nothing,
        Optional ByVal InfoDateStr As String = Nothing,
        Optional ByVal CPA_ConnStr As String = Nothing,
        Optional ByVal Salary_ConnStr As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim UserCodes As String

        ' Always the "@"+PK_usrNo form, matching GetUserInfoDT, which asks for joined base user
        ' data; AgentDateStr controls which agent rows count.
        UserCodes = DTToStr(GetAgentDT(UserCode, AgentDateStr, "'@'+LTRIM(PK_usrNo) as Code", , Conn), "Code")
        If UserCodes = Nothing Then UserCodes = UserCode
        ' InfoDateStr dates the employee data, and ReFlashFlag True lets missing map and level
        ' values fall back to ActMain.
        Return GetUserInfoDT(UserCodes, InfoDateStr, CPA_ConnStr, Salary_ConnStr, Conn, True)

    End Function

    ''' <summary>
    ''' 取得UserCode組(不含agent)員工的任職資料DataTable
    ''' </summary>
    ''' <param name="UserCodes">UserCode組 @PK_usrNo 組 (如果輸入單一員工代碼則傳回項次1的UserCode組)。不可為null</param>
    ''' <param name="DateStr">特定日期 日期格式：yyyyMMdd (選用，空值表示現有資料)</param>
    ''' <param name="SelectField">指定回傳的欄位名稱 (選用)</param>
    ''' <param name="Filter">指定WHERE條件式 (選用)</param>
    ''' <param name="JoinBaseUser_C">是否傳回組任職資料含員工基本資料 (員工代號+'@'+PK_usrNo)</param>
    ''' <param name="Conn">資料庫連線</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUserDataDT(
        ByVal UserCodes As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal SelectField As String = Nothing,
        Optional ByVal Filter As String = Nothing,
        Optional ByVal JoinBaseUser_C As Boolean = False,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim SQLStr As String

        SQLStr = GetUserDataSQL(UserCodes, DateStr, SelectField, Filter, JoinBaseUser_C)
        Return GetDbTable(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得單一員工任職、其與本職任職資料DataTable (員工代號+@PK_usrNo)
    ''' </summary>
    ''' <param name="UserCodes">UserCode組 @PK_usrNo組 (如果輸入單一員工代碼則傳回項次1的UserCode組)。不可為null</param>
    ''' <param name="DateStr">日期 日期格式：yyyyMMdd (選用，空值表示現有資料)</param>
    ''' <param name="CPA_ConnStr">CPA資料庫連線代碼 (選用)</param>
    ''' <param name="Salary_ConnStr">Salary資料庫連線代碼 (選用)</param>
    ''' <param name="Conn">資料庫連線</param>
    ''' <param name="ReFlashFlag">是否重新整理關聯資料 (如果第一個員工資料已經存在則不再更新關聯資料，選用，預設True)</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUserInfoDT(
        ByVal UserCodes As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByVal CPA_ConnStr As String = Nothing,
        Optional ByVal Salary_ConnStr As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing,
        Optional ByVal ReFlashFlag As Boolean = True)

        Dim UserDT As DataTable
        Dim SQLWhileStr As String
        Dim CPA_Conn, Salary_Conn As SqlClient.SqlConnection
        Dim i As Integer
        ' Once a CPA or salary fetch throws, its flag stops further tries against that database
        ' for the rest of the rows, so one unreachable server costs a single failure, not one per
        ' row.
        Dim FetchMapErr, FetchLevelErr As Boolean
        Dim LevelString() As String
        Dim WorkLevelStr As SortedList
        Dim ex As Exception

        ' Extra column expressions starting with a comma, so they follow other select-list
        ' columns: the team of the row's department valid at the assignment end date, and a 序號
        ' made from employee code, year, month and day of the start date (else hire date, else
        ' today) without zero padding, then PK_usrNo or 0; month 3 and day 5 contribute "35".
        SQLWhileStr = ",(SELECT TOP 1 Z.隊別代碼 FROM 部門名稱 Z WHERE Z.部門代碼=B.BWDPT AND " &
                          "(ISNULL(Z.建立日期,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY Z.建立日期 DESC ) as 隊別代碼," &
                          "A.員工代碼+LTRIM(YEAR(ISNULL(ISNULL(B.BWSDT,A.入職日期),GETDATE())))+" &
                                  "LTRIM(MONTH(ISNULL(ISNULL(B.BWSDT,A.入職日期),GETDATE())))+" &
                                  "LTRIM(DAY(ISNULL(ISNULL(B.BWSDT,A.入職日期),GETDATE())))+LTRIM(ISNULL(C.PK_usrNo,0)) as 序號"
        If Not ReFlashFlag Then
            ' Without ReFlashFlag, map number and level come from the newest ActMain row marked no
            ' later than the assignment end (any row if not ended); the level is packed as
            ' "kind;no;name" and split in the loop below.
            SQLWhileStr = SQLWhileStr &
                          ",(SELECT TOP 1 acmWorkMapNo FROM ActMain Z WHERE Z.acmWorkUserNo=ISNULL(A.員工代號,A.員工代碼) " &
                          "AND NULLIF(acmWorkMapNo,'') IS NOT NULL " &
                          "AND (ISNULL(Z.acmMarkDate,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY acmMarkDate DESC) as 指形編號," &
                          "(SELECT TOP 1 (acmWorkLevelKind+';'+acmWorkLevelNo+';'+acmWorkLevelName) as WorkLevel FROM ActMain Z WHERE Z.acmWorkUserNo=ISNULL(A.員工代號,A.員工代碼) " &
                          "AND NULLIF(acmWorkLevelKind,'') IS NOT NULL " &
                          "AND (ISNULL(Z.acmMarkDate,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY acmMarkDate DESC) as 職等種類"
        End If
        ' The ordering rides inside the filter text after "1=1", so rows come back
        ' newest-effective first; True asks for joined base user data.
        UserDT = GetUserDataDT(UserCodes, DateStr, SQLWhileStr, "1=1 ORDER BY 生效日期 DESC", True, Conn)
        ' With ReFlashFlag the query returns neither column, so both are added empty and filled
        ' per row.
        If ReFlashFlag Then
            UserDT.Columns.Add(New DataColumn("指形編號"))
            UserDT.Columns.Add(New DataColumn("職等種類"))
        End If
        ' Level code and name are never selected by the query, so they are always added and filled
        ' from the salary row, the ActMain row or the split packed string.
        UserDT.Columns.Add(New DataColumn("職等代碼"))
        UserDT.Columns.Add(New DataColumn("職等名稱"))
        FetchMapErr = False
        FetchLevelErr = False
        For i = 0 To UserDT.Rows.Count - 1
            ' A row that already has a map number keeps it; otherwise the CPA database is tried
            ' first, keyed by 身份證號.
            If GetDef(UserDT.Rows(i)("指形編號"), "") = "" Then
                If Not FetchMapErr Then
                    Try
                        ' IIf falls back to the "SqlDbConnStr_CPA" key when no key was given; the
                        ' connection is opened on the first row that needs it and reused for later
                        ' rows.
                        If CPA_Conn Is Nothing Then CPA_Conn = NewConn(IIf(CPA_ConnStr = Nothing, "SqlDbConnStr_CPA", CPA_ConnStr))
                        ' Because CPA_Conn is already set, Get_acmWorkMapNo_CPA uses it and does
                        ' not close it.
                        UserDT.Rows(i)("指形編號") = Get_acmWorkMapNo_CPA(UserDT.Rows(i)("身份證號"), CPA_Conn)
                    Catch ex
                        ' The row stays empty here and may still be filled by the ActMain fallback
                        ' below.
                        FetchMapErr = True
                    End Try
                End If
                ' Only with ReFlashFlag does an empty map number fall back to ActMain on the main
                ' connection, with no date limit; errors are ignored and leave the cell empty.
                If ReFlashFlag AndAlso GetDef(UserDT.Rows(i)("指形編號"), "") = "" Then
                    Try
                        UserDT.Rows(i)("指形編號") = Get_acmWorkMapNo(UserDT.Rows(i)("員工代碼"), , Conn)
                    Catch ex
                    End Try
                End If
            End If
            ' An empty 職等種類 triggers the salary lookup; a non-empty one came from the packed
            ' subquery and is split in the Else branch.
            If GetDef(UserDT.Rows(i)("職等種類"), "") = "" Then
                If Not FetchLevelErr Then
                    Try
                        ' Opened once with the "SqlDbConnStr_Salary" key unless another key is
                        ' given, then reused for every later row.
                        If Salary_Conn Is Nothing Then Salary_Conn = NewConn(IIf(Salary_ConnStr = Nothing, "SqlDbConnStr_Salary", Salary_ConnStr))
                        WorkLevelStr = Get_acmWorkLevelNo_Salary(UserDT.Rows(i)("員工代碼"), Salary_Conn)
                        ' The kind is derived from hireno and classno by GetLevelKind, while code
                        ' and name are copied straight from classno and classname.
                        UserDT.Rows(i)("職等種類") = GetLevelKind(WorkLevelStr("hireno"), WorkLevelStr("classno"))
                        UserDT.Rows(i)("職等代碼") = WorkLevelStr("classno")
                        UserDT.Rows(i)("職等名稱") = WorkLevelStr("classname")
                    Catch ex
                        FetchLevelErr = True
                    End Try
                End If
                ' Salary data missing or disabled: with ReFlashFlag the newest ActMain level on
                ' the main connection is used, and errors leave the cells empty.
                If ReFlashFlag AndAlso GetDef(UserDT.Rows(i)("職等種類"), "") = "" Then
                    Try
                        WorkLevelStr = Get_acmWorkLevelNo(UserDT.Rows(i)("員工代碼"), , Conn)
                        UserDT.Rows(i)("職等種類") = WorkLevelStr("acmWorkLevelKind")
                        UserDT.Rows(i)("職等代碼") = WorkLevelStr("acmWorkLevelNo")
                        UserDT.Rows(i)("職等名稱") = WorkLevelStr("acmWorkLevelName")
                    Catch ex
                    End Try
                End If
            Else
                ' Appending ";;" ensures Split yields at least three parts, so indexes 0 to 2
                ' exist; "A;12;Clerk" gives A, 12 and Clerk, while "A" gives A, "" and "".
                LevelString = (UserDT.Rows(i)("職等種類") & ";;").Split(";")
                UserDT.Rows(i)("職等種類") = LevelString(0)
                UserDT.Rows(i)("職等代碼") = LevelString(1)
                UserDT.Rows(i)("職等名稱") = LevelString(2)
            End If
        Next
        Return UserDT

    End Function

    ''' <summary>
    '''  取得特定員工、日期的指形編號
    ''' </summary>
    ''' <param name="UserCode">員工代碼</param>
    ''' <param name="DateStr">日期 (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function Get_acmWorkMapNo(
        ByVal UserCode As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As String

        Dim SQLStr As String

        ' Quotes in UserCode are doubled before it is embedded as a literal, and only rows with a
        ' non-empty acmWorkMapNo qualify.
        SQLStr = "SELECT TOP 1 acmWorkMapNo FROM ActMain Z WHERE Z.acmWorkUserNo='" & Replace(UserCode, "'", "''") & "' AND NULLIF(acmWorkMapNo,'') IS NOT NULL"
        ' StrToDate converts the yyyyMMdd text; rows with no mark date compare as '' and always
        ' pass this test.
        If DateStr <> Nothing Then SQLStr &= " AND ISNULL(Z.acmMarkDate,'')<='" & StrToDate(DateStr) & "'"
        ' Descending mark date makes TOP 1 return the most recent qualifying map number.
        SQLStr &= " ORDER BY Z.acmMarkDate DESC"

        ' The "" argument gives callers an empty string rather than Nothing when no row matches,
        ' which GetUserInfoDT relies on when testing for "".
        Return GetDef(GetDbVal(SQLStr, , Conn), "")

    End Function

    ''' <summary>
    '''  取得特定員工、日期的指形編號 (CPA_DB)
    ''' </summary>
    ''' <param name="UserID">身份證號</param>
    ''' <param name="CPA_Conn">資料庫連線 (選用)</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function Get_acmWorkMapNo_CPA(
        ByVal UserID As String,
        Optional ByRef CPA_Conn As SqlClient.SqlConnection = Nothing) As String

        Dim SQLStr As String
        ' Records whether this method opened the connection, so it closes only one it created and
        ' leaves a caller's connection open for reuse.
        Dim NewConnFlag As Boolean = False
        Dim Val As String

        SQLStr = "SELECT [PECARD] FROM [CPAPE05M] WHERE ([PEIDNO] = '" & Replace(UserID, "'", "''") & "')"
        ' CPA_Conn is ByRef, so a connection created here is also written back to the caller's
        ' variable before being closed below.
        If CPA_Conn Is Nothing Then
            CPA_Conn = NewConn("SqlDbConnStr_CPA")
            NewConnFlag = True
        End If
        Val = GetDef(GetDbVal(SQLStr, , CPA_Conn), "")
        If NewConnFlag Then CloseConn(CPA_Conn)
        Return Val

    End Function

    ''' <summary>
    ''' 取得特定員工、日期的職等種類、代碼、名稱
    ''' </summary>
    ''' <param name="UserCode">員工代碼</param>
    ''' <param name="DateStr">日期 (選用)</param>
    ''' <param name="Conn">資料庫連線 (選用)</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function Get_acmWorkLevelNo(
        ByVal UserCode As String,
        Optional ByVal DateStr As String = Nothing,
        Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As Collections.SortedList

        Dim SQLStr As String

        ' Same quoting and non-empty rule as Get_acmWorkMapNo, but returns three level columns,
        ' which callers read by name.
        SQLStr = "SELECT TOP 1 acmWorkLevelKind,acmWorkLevelNo,acmWorkLevelName FROM ActMain Z WHERE Z.acmWorkUserNo='" & Replace(UserCode, "'", "''") & "' AND NULLIF(acmWorkLevelKind,'') IS NOT NULL "
        If DateStr <> Nothing Then SQLStr &= " AND ISNULL(Z.acmMarkDate,'')<='" & StrToDate(DateStr) & "'"
        SQLStr &= " ORDER BY Z.acmMarkDate DESC"

        ' GetDbRow returns the single row as a SortedList keyed by column name, as GetUserInfoDT
        ' reads it.
        Return GetDbRow(SQLStr, , Conn)

    End Function

    ''' <summary>
    ''' 取得特定員工、日期的職等種類、代碼、名稱 (薪資系統)
    ''' </summary>
    ''' <param name="UserCode">員工代碼</param>
    ''' <param name="Salary_Conn">資料庫連線 (選用)</param>
    ''' <returns>Type String</returns>
    ''' <remarks></remarks>
    Public Shared Function Get_acmWorkLevelNo_Salary(
        ByVal UserCode As String,
        Optional ByRef Salary_Conn As SqlClient.SqlConnection = Nothing) As Collections.SortedList

        Dim SQLStr As String
        Dim NewConnFlag As Boolean = False
        Dim Result As Collections.SortedList

        SQLStr = "SELECT ZEmpCd.EmpCd, ZEmpCd.EmpName, ZEmpCd.classno, VZClass.classname, ZEmpCd.hireno, VZHireType.hirename " &
                  "FROM ZEmpCd LEFT OUTER JOIN VZClass ON ZEmpCd.classno = VZClass.classno LEFT OUTER JOIN " &
                  "VZHireType ON ZEmpCd.hireno = VZHireType.hireno "
        ' A code beginning with "#" is treated as an employee ID and matched against empid after
        ' the "#" is removed, so "#X1" matches empid X1; any other code is matched against EmpCd.
        If UserCode <> Nothing AndAlso UserCode.StartsWith("#") Then
            SQLStr &= " WHERE ZEmpCd.empid='" & Replace(UserCode.Substring(1), "'", "''") & "'"
        Else
            SQLStr &= " WHERE ZEmpCd.EmpCd='" & Replace(UserCode, "'", "''") & "'"
        End If
        ' As in Get_acmWorkMapNo_CPA, a connection is opened only when none is passed and is
        ' closed only if opened here.
        If Salary_Conn Is Nothing Then
            Salary_Conn = NewConn("SqlDbConnStr_Salary")
            NewConnFlag = True
        End If
        Result = GetDbRow(SQLStr, , Salary_Conn)
        If NewConnFlag Then CloseConn(Salary_Conn)
        Return Result

    End Function

    ''' <summary>
    ''' Maps a hire type and class number to a level kind code: hireno 41, 42 or 43 give "0"
    ''' whatever the class; otherwise the first four characters of classno choose "2" or "1".
    ''' </summary>
    Public Shared Function GetLevelKind(ByVal hireNo As String, ByVal classno As String) As String

        Dim LevelKindStr As String

        '憑「hireno」欄位帶入職等，暫訂：41-42-43--->"0"（現增益）
        If hireNo = "41" Or hireNo = "42" Or hireNo = "43" Then
            Return "0"
        End If

        '再憑「class(職類)」帶入種類代碼，暫訂：P4,P3,P2,P1（供選單顯示用）
        '依隨行人員資料檔.xls，P4：P092、P101、P102；P3：P111、P112、P121、P122、P132；P2：P141、P151、P152；P1：P161、P171。
        LevelKindStr = Left(classno, 4)
        ' Only these nine prefixes return "2"; e.g. classno P1215 gives prefix P121 and so "2",
        ' while P151 or P171 fall through to "1".
        If LevelKindStr = "P092" OrElse
           LevelKindStr = "P101" OrElse
           LevelKindStr = "P102" OrElse
           LevelKindStr = "P111" OrElse
           LevelKindStr = "P112" OrElse
           LevelKindStr = "P121" OrElse
           LevelKindStr = "P122" OrElse
           LevelKindStr = "P132" OrElse
           LevelKindStr = "P141" Then
            Return "2"
        Else
            Return "1"
        End If

    End Function

End Class
