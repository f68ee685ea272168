Imports DB.BLLSys
Imports ToolsFun
''' <summary>
''' Builds SELECT statements as text for code tables such as plans, outlays, account kinds, budget
''' origins, business units, departments, teams, ranks, staff, stations, phrases and their mappings,
''' and returns them for a caller to run. GetStaffDataForDDL is the one member that fetches rows
''' itself, through BLLbasPayName. Most builders follow one order: a column list (the caller's
''' parField or a default), FROM, optional LEFT JOINs, WHERE with the code version where the table
''' has one, each non-empty filter, the caller's raw parWhereTxt, an optional validity window from
''' parDate, then ORDER BY. Filter values go through the private SqlText, which doubles single
''' quotes before they are placed in quoted literals. parField, parWhereTxt and parOrderTxt are
''' appended unchanged. The methods share no state, and each call builds a fresh string.
''' </summary>
Public Class BasicData
    ''' <summary>
    ''' 產生計畫科目資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetPlanSql(ByVal parField As String,
            Optional ByVal parYear As Integer = 0, Optional ByVal parPlanID As String = Nothing, Optional ByVal parPlanName As String = Nothing, Optional ByVal parLevel As String = "2",
            Optional ByVal parDate As String = Nothing, Optional ByVal parJoinFlag As String = Nothing, Optional ByVal parFullName As Boolean = False,
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parPlanTableName As String = "codPlanCode") As String
        ' The column list is chosen in this order. A non-empty parField wins. Otherwise a
        ' non-empty parJoinFlag picks a two-column key/label form; only its emptiness is tested,
        ' not its value. With neither, the whole row A.* is returned.
        Dim StrSql As String

        ' VB compares a String with Nothing as if Nothing were the empty string, so here and in
        ' every builder an empty string counts the same as an omitted argument.
        If parField <> Nothing Then
            StrSql = parField
        ElseIf parJoinFlag <> Nothing Then
            ' Full-name mode prefixes the parent's name. With parent B named P and plan named C,
            ' the label is P－C. With no parent row, B.plnPlanName is NULL, and under SQL Server's
            ' default null handling the concatenation with '－' stays NULL. ISNULL then turns it
            ' into '', so the label is just C.
            If parFullName = True Then
                StrSql = " Select  CONVERT(varchar, A.codCodeVer) + ':' + CONVERT(varchar, A.plnPlanCode)  as plnPlanCode " & _
                        " , ISNULL(B.plnPlanName + '－', '') + ISNULL(A.plnPlanName, '') AS plnPlanName "
            Else
                ' The key is version:code, so plan code 01 under version 5 gets key 5:01. The
                ' label is the code, a full-width space, then the name.
                StrSql = " Select   Convert(varchar, A.codCodeVer) + ':' +  A.plnPlanCode as plnPlanCode,  A.plnPlanCode + '　' + A.plnPlanName as plnPlanName"
            End If
        Else
            StrSql = " Select  A.*  "
        End If

        ' The table name is a parameter, so the same builder can read any table with the plan
        ' columns. It is concatenated as is.
        StrSql += " FROM " & parPlanTableName & " A "

        ' The parent row must have the same code version, a code that is a strict prefix of A's
        ' code, and a level exactly one lower. LIKE B.code + '_%' needs at least one more
        ' character, so B 01 at level 2 is the parent of A 0102 at level 3. This join is added
        ' whenever parFullName is set, even when parField supplies the columns.
        If parFullName = True Then
            StrSql += " Left Join " & parPlanTableName & " B ON A.codCodeVer = B.codCodeVer AND A.plnPlanCode LIKE B.plnPlanCode + '_%' AND   A.plnLevel = B.plnLevel + 1 "
        End If
        ' A zero year means the caller left it out. The value from
        ' WebDateFun.GetWorkCYear(Nothing, 0) is used instead and written as an unquoted number.
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        StrSql += " Where A.codCodeVer =" & parYear & " "
        ' The plan code must match exactly.
        If parPlanID <> Nothing Then
            StrSql += " and  A.plnPlanCode = '" & SqlText(parPlanID) & "'"
        End If
        If parPlanName <> Nothing Then
            ' The name match is a prefix: Ab matches every name starting with Ab.
            StrSql += " and  A.plnPlanName like '" & SqlText(parPlanName) & "%'"
        End If
        ' parLevel defaults to "2", so only levels 2 and up appear unless the caller passes
        ' Nothing or "". CInt throws on text that is not a number.
        If parLevel <> Nothing Then
            StrSql += " and A.plnLevel >=  " & CInt(parLevel) & " "
        End If


        'Add 2011.12.16
        If parDate <> Nothing Then
            ' The window filter keeps a row created on or before the upper bound that is either
            ' not stopped or stopped after the lower bound, so the row was in force at some point
            ' in the window. A NULL stop flag becomes '' and so counts as not stopped.
            Dim parYDate As String
            Dim parEMDate As String
            ' parDate is either one value or a start,end pair, and only the first two comma parts
            ' are read. StrToDate is called with 1 for the lower bound and 31 for the upper bound.
            ' For a pair it is called once on each part; for a single value it is called twice on
            ' the same text.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.plnCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate >'" & parYDate & "')) "
        End If

        ' parWhereTxt is appended raw after the built conditions. It must begin with its own And,
        ' and it must do its own quoting of values.
        If parWhereTxt <> Nothing Then
            StrSql += parWhereTxt
        End If

        ' ORDER BY is always emitted, so parOrderTxt must hold only the column list. The default
        ' 1, 2 sorts by the first two selected columns, whichever list was used.
        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1, 2 "
        End If
        Return StrSql

    End Function


    ''' <summary>
    ''' 產生支出科目資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetOutlaySql(Optional ByVal parField As String = Nothing,
          Optional ByVal parYear As String = Nothing, Optional ByVal parID As String = Nothing,
          Optional ByVal parName As String = Nothing, Optional ByVal parLevel As Integer = 1,
          Optional ByVal parDate As String = Nothing,
          Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parTableName As String = "codOutlayCode") As String
        ' Same shape as GetPlanSql but without the join or full-name modes. The default list names
        ' the outlay columns instead of using A.*.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            StrSql = " Select  A.codCodeVer, A.oulOutlayCode, A.oulOutlayName, A.oulAliasNo, A.oulLevel, A.oulCreateDate, A.oulStopFlag, A.oulStopDate  , A.oulLevelEnd, A.oulAccKind, A.oulCodeKind, oulCodeFinal, oulMapMainCode, oulMapPlanCode, oulMapWorkCode, oulCheckNo, oulAbateKind  , oulAliasName, oulCategory "
        End If

        StrSql += " FROM " & parTableName & " A "
        ' parYear is a String here, and VB compares it with 0 as a number. An omitted (Nothing)
        ' year therefore counts as 0 and gets the working version, while text that is not a number
        ' throws at this comparison.
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        StrSql += " Where A.codCodeVer = " & parYear & " "
        ' Exact match on the outlay code; the name below is a prefix match.
        If parID <> Nothing Then
            StrSql += " and  A.oulOutlayCode = '" & SqlText(parID) & "'"
        End If
        If parName <> Nothing Then
            StrSql += " and  A.oulOutlayName like '" & SqlText(parName) & "%'"
        End If
        ' Unlike parLevel in GetPlanSql, this level filter is always applied. With the default 1
        ' it keeps level 1 and above.
        StrSql += " and A.oulLevel >=  '" & parLevel & "' "

        ' In this builder parWhereTxt comes before the date window rather than after it as in
        ' GetPlanSql. Both are ANDed onto the conditions already built.
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same start,end or single-value handling and the same validity window as GetPlanSql,
            ' applied to the outlay create and stop columns.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.oulCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate >'" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function


    ''' <summary>
    ''' 產生會計科目資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetAccKindSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
    Optional ByVal parDate As String = Nothing,
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' Account kinds carry no code version, so no year is read or defaulted.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String
        If parField <> Nothing Then
            StrSql = parField
        Else
            StrSql = " Select A.accKind, A.accKindName,  A.ackCreateDate, A.ackStopFlag, A.ackStopDate "
        End If
        StrSql += " FROM codAccKindName A "
        ' WHERE 1=1 lets every optional condition below start with and, whether or not any earlier
        ' one was added.
        StrSql += " Where 1=1 "

        If parID <> Nothing Then StrSql += " and  A.accKind = '" & SqlText(parID) & "'"
        ' Prefix match on the account kind name.
        If parName <> Nothing Then StrSql += " and  A.accKindName like '" & SqlText(parName) & "%'"

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' The window is built from parDate the same way as in GetPlanSql, over the ack create
            ' and stop columns.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.ackCreateDate,'') <='" & parEMDate & "' AND ( ISNULL(A.ackStopFlag,'') <> '1' OR A.ackStopDate > '" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生業別資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串,可為空白</param>
    ''' <remarks></remarks>
    Public Shared Function GetBgtSourceSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parYear As String = Nothing,
    Optional ByVal parCode As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parLevel As Integer = 1,
    Optional ByVal parDate As String = Nothing, Optional ByVal parJoinFlag As String = Nothing,
   Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Budget origins are read from codBgtOrigin with no version condition in the WHERE.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String
        If parField <> Nothing Then
            StrSql = parField
        Else
            ' In the two-column form the key is the origin code alone, converted to varchar, with
            ' no version prefix.
            If parJoinFlag <> Nothing Then
                StrSql = " Select Convert(varchar, A.orgCode) as orgCode, A.orgName  "
            Else
                StrSql = " Select A.orgCode, A.orgName, A.orgAliasNo, A.orgAliasName, A.orgCreateDate, A.orgStopFlag, A.orgStopDate "
            End If
        End If
        StrSql += " FROM codBgtOrigin A "
        StrSql += " Where 1=1 "

        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        If parCode <> Nothing Then
            StrSql += " and  A.orgCode = '" & SqlText(parCode) & "'"
        End If
        If parName <> Nothing Then
            StrSql += " and  A.orgName like '" & SqlText(parName) & "%'"
        End If

        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same start,end or single-value window as GetPlanSql, over the org create and stop
            ' columns.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.orgCreateDate,'') <='" & parEMDate & "' AND ( ISNULL(A.orgStopFlag,'') <> '1' OR A.orgStopDate > '" & parYDate & "')) "
        End If

        ' Here parWhereTxt follows the date window.
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生業別科目資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串,可為空白</param>
    ''' <remarks></remarks>
    Public Shared Function GetBizNameSql(Optional ByVal parField As String = Nothing,
            Optional ByVal parYear As String = Nothing, Optional ByVal parCode As String = Nothing, Optional ByVal parName As String = Nothing,
            Optional ByVal parDate As String = Nothing, Optional ByVal parJoinFlag As String = Nothing,
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Business names are filtered by code version like plans. The key/label form is chosen by
        ' parJoinFlag as in GetPlanSql.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String
        If parField <> Nothing Then
            StrSql = parField
        Else
            ' Key is version:code, so business code 7 under version 5 gives 5:7.
            If parJoinFlag <> Nothing Then
                StrSql = " Select convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.BizCode) as BizCode, A.BizName  "
            Else
                StrSql = " Select A.codCodeVer, A.bizCode, A.bizName, A.bizAliasNo, A.bizAliasName, A.bizCreateDate, A.bizStopFlag, A.bizStopDate "
            End If
        End If
        StrSql += " FROM codBizName  A "
        StrSql += " Where 1=1 "

        ' String year as in GetOutlaySql: Nothing compares equal to 0 and takes the working
        ' version.
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        StrSql += " And A.codCodeVer = " & parYear & " "
        If parCode <> Nothing Then
            StrSql += " and  A.bizCode = '" & SqlText(parCode) & "'"
        End If
        If parName <> Nothing Then
            StrSql += " and  A.bizName like '" & SqlText(parName) & "%'"
        End If
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same start,end or single-value window as GetPlanSql, over the biz create and stop
            ' columns.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.bizCreateDate,'') <='" & parEMDate & "' AND ( ISNULL(A.bizStopFlag,'') <> '1' OR A.bizStopDate > '" & parYDate & "')) "
        End If

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生部門名稱資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetDepSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
    Optional ByVal parDate As String = Nothing, Optional ByVal parLevel As Integer = 0, Optional ByVal parFullName As Boolean = False,
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' Departments carry no code version, so only the code, name, caller text and date window
        ' narrow the rows.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String


        If parField <> Nothing Then
            StrSql = parField
        Else
            If parFullName = True Then

            Else
                StrSql = " Select  A.dptCode, A.dptName, A.dptLevel, A.dptBgtFlag, A.dptWorkFlag, A.depCtrlAllFlag, A.dptTeamFlag, A.teaCode, A.dptAliasNo, A.dptAliasName, A.dptCreateDate, A.dptStopFlag, A.dptStopDate "
            End If
        End If
        StrSql += " FROM codDepartName A "
        StrSql += " Where 1=1 "
        ' Bare column names resolve here because A is the only table in FROM.
        If parID <> Nothing Then
            StrSql += " and  dptCode = '" & SqlText(parID) & "'"
        End If
        If parName <> Nothing Then
            StrSql += " and  dptName like '" & SqlText(parName) & "%'"
        End If
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same start,end or single-value window as GetPlanSql, over the dpt create and stop
            ' columns.
            If parDate.IndexOf(",") >= 0 Then
                Dim arrDate As String()
                arrDate = parDate.Split(",")
                parYDate = WebDateFun.StrToDate(arrDate(0), 1)
                parEMDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                parYDate = WebDateFun.StrToDate(parDate, 1)
                parEMDate = WebDateFun.StrToDate(parDate, 31)
            End If
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.dptCreateDate,'') <='" & parEMDate & "' AND ( ISNULL(A.dptStopFlag,'') <> '1' OR A.dptStopDate > '" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 傳出會計帳影響部門
    ''' </summary>
    ''' <param name="parAcmYear">會計帳年度</param>
    ''' <param name="parAcmNo">會計帳號</param>
    ''' <param name="parAcmWordNum">文書類別</param>
    ''' <remarks></remarks>
    Public Shared Function GetAssDepSql(ByVal parAcmYear As Integer, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing,
             Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' Lists the department rows tied to the accounting entries of one year.
        Dim StrSql As String

        '從會計帳關聯檔轉入
        '從會計帳主檔轉入
        StrSql = " Select  A.dptCode, A.dptName, A.dptLevel, A.dptBgtFlag, A.dptWorkFlag, A.depCtrlAllFlag, A.dptTeamFlag, A.teaCode, A.dptAliasNo, A.dptAliasName, A.dptCreateDate, A.dptStopFlag, A.dptStopDate "
        ' Every actMain row of the year is paired with each of its actMainAss rows, if any. The
        ' department is matched to the association's unit number or, when there is no association
        ' row or its unit is NULL, to the main entry's unit. No DISTINCT is applied, so a
        ' department appears once per matching entry or association row.
        StrSql += " FROM actMain M " & vbCrLf &
            "             Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo " & vbCrLf &
            "             Join codDepartName A On IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) =A.dptCode " & vbCrLf
        ' The year is required and written unquoted. It is the only condition that always applies.
        StrSql += " Where 1=1 And M.acmYear=" & parAcmYear

        ' A zero or negative entry number leaves the number open.
        If parAcmNo > 0 Then
            StrSql += " And M.acmNo=" & parAcmNo
        End If
        '2014.1.27 改動
        If parAcmWordNum <> Nothing Then
            ' The word number compared is the first non-NULL of acmTopWordNum, acmSourWordNum and
            ' acmWordNum, so an entry is matched on its top number whenever it has one.
            StrSql += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & SqlText(parAcmWordNum) & "'"
        End If
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        ' Unlike the other builders, ORDER BY is added only when parOrderTxt is given; otherwise
        ' the row order is left to the database.
        If parOrderTxt <> Nothing Then StrSql += " Order By " & parOrderTxt
        Return StrSql

    End Function


    ''' <summary>
    ''' 產生編組名稱資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetTeamSql(Optional ByVal parField As String = Nothing,
           Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
           Optional ByVal parDate As String = Nothing,
           Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Teams carry no code version.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            ' The default list includes D.dptName, which makes the check below add the department
            ' join.
            StrSql = " SELECT  A.teaCode, A.teaName, A.teaAliasNo, A.teaLevel, A.teaKind, A.teaAllFlag, A.teaDptCode,  A.teaCreateDate, A.teaStopFlag, A.teaStopDate, D.dptName  "
        End If
        StrSql += " FROM codTeamName A "
        ' The department join is added only if the column text contains D. after its first
        ' character. The test is a case-sensitive substring search, not a parse of aliases. A
        ' caller's parField without that text gets no join and must not use D.
        If StrSql.IndexOf("D.") > 0 Then
            StrSql += " Left Join codDepartName D on A.teaDptCode= D.dptCode "
        End If
        StrSql += " Where 1=1 "
        ' Exact match on team code, prefix match on team name.
        If parID <> Nothing Then StrSql += " and  A.teaCode = '" & SqlText(parID) & "'"
        If parName <> Nothing Then StrSql += " and  A.teaName like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Unlike the StrToDate builders, this window is the calendar month of parDate as
            ' parsed by CDate under the current culture. For any day in February of a leap year Y
            ' the bounds become Y/2/1 and Y/2/29, the last day coming from DateTime.DaysInMonth.
            ' CDate throws InvalidCastException on text it cannot read, and a comma pair is not
            ' split.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.teaCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.teaStopFlag,'')<>'1' OR A.teaStopDate>'" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function


    ''' <summary>
    ''' 產生職別名稱資料Sql字串(Version 1)
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetRankSqlV1(Optional ByVal parField As String = Nothing,
        Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Reads a table with Chinese table and column names and aliases the columns to English
        ' result names such as RankID and RankName.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            StrSql = " SELECT 職別代碼 as RankID, 職別名稱 as RankName, 職別代號 as RankNo, 等階 as RankLevel, 建立日期 as CreateDate, 停用否 as StopFlag, 停用日期 as StopDate "
        End If
        ' No alias is given, so parField and parWhereTxt must use the bare column names.
        StrSql += " FROM 職別名稱 "
        StrSql += " Where 1=1 "
        If parID <> Nothing Then StrSql += " and  職別代碼 = '" & SqlText(parID) & "'"
        If parName <> Nothing Then StrSql += " and  職別名稱 like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same month window as GetTeamSql, but this table marks a stopped rank with Y rather
            ' than 1.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( 建立日期,'')<='" & parEMDate & "' AND ( ISNULL(停用否,'')<>'Y' OR 停用日期>'" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生職別名稱資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetRankSql(Optional ByVal parField As String = Nothing,
        Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Reads codRankName with no alias, so caller text must use bare column names.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            ' The default list ends with vbCrLf so the FROM clause starts on its own line.
            StrSql = "  SELECT ranCode, ranName, ranAliasNo, ranAliasName, ranLevel, ranCreateDate, ranStopFlag, ranStopDate " & vbCrLf

        End If
        StrSql += " FROM codRankName "
        StrSql += " Where 1=1 "
        If parID <> Nothing Then StrSql += " and  ranCode = '" & SqlText(parID) & "'"
        If parName <> Nothing Then StrSql += " and  ranName like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt
        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same month window as GetTeamSql, with Y as the stopped mark.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( ranCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(ranStopFlag,'')<>'Y' OR ranStopDate>'" & parYDate & "')) "
        End If

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If

        Return StrSql

    End Function

    ''' <summary>
    ''' 產生職員基本資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetStaffSql(Optional ByVal parField As String = Nothing,
        Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' Staff rows come from the Chinese-named staff table under alias A.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        ' The test is written the other way round from the other builders, but the effect is the
        ' same: an empty parField selects the default list.
        If parField = Nothing Then
            StrSql = " SELECT  A.員工代碼 as StaffID, A.員工姓名 as StaffName, A.身份證號 as PersonalID, A.員工代號 as StaffNo, A.入職日期 as CreateDate, A.離職否 as StopFlag, A.離職日期 as StopDate, 預設轉入銀行 as DefBank "
        Else
            StrSql = parField
        End If

        StrSql += " FROM 員工基本資料 A "
        ' The bank-account join is added only when the column text mentions B.. The default list
        ' does not, so the join appears only through the caller's parField. Being a left outer
        ' join, it returns a staff member once per matching bank row.
        If StrSql.IndexOf("B.") > 0 Then

            StrSql += " Left Outer Join 員工銀行帳戶 B On A.員工代碼=B.員工代碼 "
        End If

        StrSql += " Where 1=1 "

        ' Exact match on staff code, prefix match on staff name.
        If parID <> Nothing Then StrSql += " and A.員工代碼 = '" & SqlText(parID) & "'"
        If parName <> Nothing Then StrSql += " and  A.員工姓名 like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        '20150519 Modify
        If parDate <> Nothing Then
            ' Month window on hire and leave: kept are staff hired by the month's last day who
            ' have not left (Y) or left after its first day.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            StrSql = StrSql & " AND (ISNULL( 入職日期,'')<='" & parEMDate & "' AND ( ISNULL(離職否,'')<>'Y' OR 離職日期>'" & parYDate & "')) "
        End If
        '-----------------------------------

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function


    ''' <summary>
    ''' Runs a query instead of returning text: it asks BLLbasPayName.GetSelectData for pay codes
    ''' with a label of code, space, name.
    ''' </summary>
    Public Shared Function GetStaffDataForDDL(Optional ByVal parPayKind As Integer = -1, Optional ByVal parBgtDepCode As String = Nothing) As DataTable

        Dim BLLbasPayName As New BLLbasPayName
        Dim StrField As String
        Dim StrWhere As String
        Dim StrOrder As String

        ' Code 01 named X gives the label 01 X.
        StrField = " Select payCode, payCode  +' ' + payName  As payName "
        StrWhere = ""
        ' The default -1 means any pay kind. 0 and above filter on it, written as an unquoted
        ' number.
        If parPayKind > -1 Then StrWhere += " And payKind= " & parPayKind
        ' Each condition starts with And so the two can be chained. With no filters, StrWhere
        ' stays empty.
        If parBgtDepCode <> Nothing Then StrWhere += " And dptCode='" & SqlText(parBgtDepCode) & "'"
        ' Finally disposes the BLL object whether the query returns or throws. The Catch only
        ' rethrows with Throw, which keeps the original stack trace.
        Try
            Return BLLbasPayName.GetSelectData(Nothing, StrField, StrWhere, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Throw
        Finally
            BLLbasPayName.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' 產生工作站資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetStationSqlV1(Optional ByVal parField As String = Nothing,
        Optional ByVal parStationID As String = Nothing, Optional ByVal parDepID As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Reads the Chinese-named station table under alias A.
        Dim StrSql As String

        If parField = Nothing Then

            ' The default list includes B.部門名稱, which makes the check below add the department
            ' join.
            StrSql = " SELECT  A.工作站代碼 as StationID, A.工作站名稱 as StationName, A.工作站代號 as StationNo, A.經辦人員 as StationChief , A.建立日期 as CreateDate, A.停用否 as StopFlag,   A.停用日期 as StopDate, A.部門代碼 as DepID, B.部門名稱 as DepName "
        Else
            StrSql = parField
        End If

        StrSql += " FROM 工作站名稱 A  "

        ' Same substring test as in GetTeamSql: any B. after the first character of the column
        ' text adds the join.
        If StrSql.IndexOf("B.") > 0 Then
            StrSql += "  Left join 部門名稱 B On A.部門代碼=B.部門代碼 "
        End If

        StrSql += " Where 1=1 "

        ' Station and department codes are matched exactly; the station name is a prefix match.
        If parStationID <> Nothing Then StrSql += " and  A.工作站代碼 = '" & SqlText(parStationID) & "'"
        If parDepID <> Nothing Then StrSql += " and  A.部門代碼 = '" & SqlText(parDepID) & "'"
        If parName <> Nothing Then StrSql += " and  A.工作站名稱 like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生工作站資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetStationSql(Optional ByVal parField As String = Nothing,
        Optional ByVal parStationID As String = Nothing, Optional ByVal parDepID As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Station rows come from codDepWorkName under alias S.
        Dim StrSql As String

        If parField = Nothing Then
            ' The default list pulls the department name as D.dptName, so the department join
            ' below is added.
            StrSql = "  SELECT S.ageAgentNo, S.dptCode, dptwCode, dptwCreateDate, dptwName " & vbCrLf & _
       "           , dptwAliasNo, dptwAliasName, dptwStopFlag, dptwStopDate " & vbCrLf & _
       "           , D.dptName " & vbCrLf

        Else
            StrSql = parField
        End If

        StrSql += " FROM codDepWorkName S  "

        ' The join is keyed on the department code that the station row carries.
        If StrSql.IndexOf("D.") > 0 Then
            StrSql += "  Left join codDepartName D On D.dptCode=S.dptCode "
        End If

        StrSql += " Where 1=1 "

        If parStationID <> Nothing Then StrSql += " and  S.dptWCode = '" & SqlText(parStationID) & "'"
        If parDepID <> Nothing Then StrSql += " and  S.dptCode = '" & SqlText(parDepID) & "'"
        If parName <> Nothing Then StrSql += " and  S.dptWName like '" & SqlText(parName) & "%'"
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1 ,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生社群用語資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetPhraseSql(Optional ByVal parField As String = Nothing,
        Optional ByVal parID As String = Nothing, Optional ByVal parSysUserNo As String = Nothing, Optional ByVal parName As String = Nothing,
        Optional ByVal parTeamCode As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing,
        Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parDepCode As String = Nothing) As String
        ' Reads phrases and the names of their team, user and department.
        Dim StrSql As String


        If parField = Nothing Then

            ' The default list mentions T., S. and BD., so all three lookup joins are added.
            StrSql = " Select A.teaCode, usrNo, phaCode, phaData , phaShareKind, phaEditKind, phaDelKind , T.teaName, S.usrName " & vbCrLf & _
                     "   , A.depCode, BD.dptName " & vbCrLf
        Else
            StrSql = parField
        End If

        StrSql += " FROM basPhrase  A  "

        ' Each lookup join is added only when its alias text appears in the column list. The
        ' checks are plain substring searches, so any column text containing S. or T. after its
        ' first character adds that join.
        If StrSql.IndexOf("T.") > 0 Then
            StrSql += " Left JOIN codTeamName T ON A.teaCode = T.teaCode "
        End If
        If StrSql.IndexOf("S.") > 0 Then
            StrSql += " Left JOIN sysBaseUser S ON A.usrNo = S.PK_usrNo "
        End If
        If StrSql.IndexOf("BD.") > 0 Then '20150209 Add
            StrSql += " Left JOIN codDepartName BD ON A.depCode = BD.dptCode "
        End If

        StrSql += " Where 1=1 "

        ' A phrase is visible when it is shared with everyone (kind 2), belongs to parSysUserNo,
        ' or is shared with parTeamCode (kind 1) or parDepCode (kind 3). One pair of parentheses
        ' wraps these alternatives, so the and conditions after it apply to all of them. With no
        ' user, team or department given, only kind 2 phrases remain.
        StrSql += " And ( A.phaShareKind = '2' " & vbCrLf
        ' The user number goes through CLng and is written unquoted. A non-numeric value throws.
        If parSysUserNo <> Nothing Then StrSql += " Or A.usrNo= " & CLng(parSysUserNo) & vbCrLf
        If parTeamCode <> Nothing Then StrSql += " Or (A.teaCode ='" & SqlText(parTeamCode) & "' And A.phaShareKind='1' ) " & vbCrLf
        If parDepCode <> Nothing Then StrSql += " Or (A.DepCode ='" & SqlText(parDepCode) & "' And A.phaShareKind='3' ) " & vbCrLf
        StrSql += ")"

        ' Exact match on phrase code, prefix match on phrase text.
        If parID <> Nothing Then
            StrSql += " and A.phaCode= '" & SqlText(parID) & "' "
        End If
        If parName <> Nothing Then
            StrSql += " and A.phaData like  '" & SqlText(parName) & "%' "
        End If
        If parWhereTxt <> Nothing Then
            StrSql += parWhereTxt
        End If
        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1,2 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生部門職員資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetDepStaffSql(Optional ByVal parField As String = Nothing,
        Optional ByVal parDepID As String = Nothing, Optional ByVal parStationID As String = Nothing, Optional ByVal parRankID As String = Nothing, Optional ByVal parStaffID As String = Nothing,
        Optional ByVal parSDate As String = Nothing,
        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' Reads the assignment table BWKM and always joins the department, staff, rank and station
        ' names, whatever parField lists.
        Dim StrSql As String

        If parField = Nothing Then

            ' Every column is aliased to an English result name.
            StrSql = " SELECT A.BWDPT as DepID, D.部門名稱 as DepName, A.BWAQN as RankID, R.職別名稱 as RankName, A.BWENO as StaffID, S.員工姓名 as StaffName, A.BWNUM as StationID, DS.工作站名稱 as StationName , A.BWSDT as CreateDate, A.BWEND as StopFlag , A.BWEDT as StopDate "
        Else
            StrSql = parField
        End If

        StrSql += " From BWKM A  "
        ' All four joins are left outer joins, so an assignment with no matching name row is still
        ' returned with NULL names.
        StrSql += " Left Outer Join 部門名稱 D ON A.BWDPT = D.部門代碼 "
        StrSql += " Left Outer Join 員工基本資料 S ON A.BWENO = S.員工代碼 "
        StrSql += " Left Outer Join 職別名稱 R ON A.BWAQN = R.職別代碼 "
        ' A station is identified by department and station code together, so the join needs both.
        StrSql += " Left Outer Join 工作站名稱 DS ON A.BWDPT = DS.部門代碼 and  A.BWNUM = DS.工作站代碼 "

        StrSql += " Where 1=1 "


        If parDepID <> Nothing Then StrSql += " And A.BWDPT= '" & SqlText(parDepID) & "' "
        If parStationID <> Nothing Then StrSql += " And A.BWNUM= '" & SqlText(parStationID) & "' "
        If parStaffID <> Nothing Then StrSql += " And A.BWENO= '" & SqlText(parStaffID) & "' "
        If parRankID <> Nothing Then StrSql += " And A.BWAQN= '" & SqlText(parRankID) & "' "
        ' The start date is matched exactly as text, not turned into a window as parDate is in
        ' other builders.
        If parSDate <> Nothing Then StrSql += " And A.BWSDT= '" & SqlText(parSDate) & "' "
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            ' The default order is department, staff, station, rank, start date.
            StrSql += " A.BWDPT,  A.BWENO, A.BWNUM, A.BWAQN, A.BWSDT "
        End If
        Return StrSql

    End Function

    Public Shared Function GetWorkUnitSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parYear As Integer = 0, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing,
    Optional ByVal parDate As String = Nothing, Optional ByVal parJoinFlag As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Queries codBizName like GetBizNameSql. Here parJoinFlag is the separator text placed
        ' between version and code.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        ElseIf parJoinFlag <> Nothing Then
            ' With parJoinFlag ':', business code B1 under version 5 becomes 5:B1. The flag goes
            ' through SqlText because it sits inside a quoted SQL literal.
            StrSql = " Select (Convert(varchar, A.codCodeVer) + '" & SqlText(parJoinFlag) & "' + A.BizCode) as bizCode , A.bizName "
        Else
            StrSql = " Select A.codCodeVer, A.bizCode, A.bizName, A.bizAliasNo, A.bizAliasName, A.bizCreateDate, A.bizStopFlag, bizStopDate "
        End If
        StrSql += "   From  codBizName  A  Where 1=1 "

        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        ' The version is written as a quoted literal here, while GetBizNameSql writes it unquoted.
        StrSql += " and codCodeVer ='" & parYear & "' "
        If parID <> Nothing Then
            StrSql += " and BizCode ='" & SqlText(parID) & "' "
        End If
        If parName <> Nothing Then
            StrSql += " and BizName like '" & SqlText(parName) & "%'"
        End If

        'Add 2011.12.16
        If parDate <> Nothing Then
            ' Same CDate month window as GetTeamSql, over the biz columns, with 1 as the stopped
            ' mark.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( bizCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(bizStopFlag,'')<>'1' OR bizStopDate>'" & parYDate & "')) "

        End If

        ' parWhereTxt follows the date window.
        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1,2 "
        End If
        Return StrSql

    End Function


    ''' <summary>
    ''' 產生部門對應資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetDepBizSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing,
   Optional ByVal parDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Maps departments to business units per code version, with the department and business
        ' names joined in.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String


        If parField <> Nothing Then
            StrSql = parField
        Else

            ' The default list mentions D. and W., so both joins below are added.
            StrSql = " Select A.codCodeVer, A.dpzDepCode , A.dpzBizCode, D.dptName, W.BizName , A.dpzCreateDate, A.dpzStopFlag, A.dpzStopDate  "
        End If

        StrSql += " From  codDepBiz A "
        If StrSql.IndexOf("D.") > 0 Then
            StrSql += " Left Join codDepartName D On  D.dptCode= A.dpzDepCode "
        End If
        If StrSql.IndexOf("W.") > 0 Then
            ' The business-name join also matches the code version, so a business code used in
            ' several versions takes its name from the mapping's own version.
            StrSql += " Left Join codBizName W On  W.BizCode= A.dpzBizCode and W.codCodeVer=A.codCodeVer "
        End If
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        ' A zero year is replaced by the working version before it is written unquoted.
        StrSql += " Where 1=1 And A.codCodeVer = " & parYear & " "

        If parDepCode <> Nothing Then StrSql += " and A.dpzDepCode ='" & SqlText(parDepCode) & "' "
        If parWorkUnitCode <> Nothing Then
            StrSql += " and A.dpzBizCode = '" & SqlText(parWorkUnitCode) & "' "
        End If

        'Add 2012.08.21
        If parDate <> Nothing Then
            ' Same CDate month window as GetTeamSql, over the dpz columns.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.dpzCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.dpzStopFlag,'')<>'1' OR A.dpzStopDate>'" & parYDate & "')) "
        End If

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            ' The default order is version, department code, business code.
            StrSql += " 1,2, 3 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生控制部門對應資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetCtrlDepBizSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing,
   Optional ByVal parDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Builds the same statement as GetDepBizSql, reading from codCtrlDepBiz instead.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String


        If parField <> Nothing Then
            StrSql = parField
        Else
            ' The default list mentions D. and W., so both joins are added.
            StrSql = " Select A.codCodeVer, A.dpzDepCode , A.dpzBizCode, D.dptName, W.BizName , A.dpzCreateDate, A.dpzStopFlag, A.dpzStopDate  "
        End If

        StrSql += " From  codCtrlDepBiz A "
        If StrSql.IndexOf("D.") > 0 Then
            StrSql += " Left Join codDepartName D On  D.dptCode= A.dpzDepCode "
        End If
        If StrSql.IndexOf("W.") > 0 Then
            StrSql += " Left Join codBizName W On  W.BizCode= A.dpzBizCode and W.codCodeVer=A.codCodeVer "
        End If
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        StrSql += " Where 1=1 And A.codCodeVer = " & parYear & " "

        If parDepCode <> Nothing Then StrSql += " and A.dpzDepCode ='" & SqlText(parDepCode) & "' "
        If parWorkUnitCode <> Nothing Then
            StrSql += " and A.dpzBizCode = '" & SqlText(parWorkUnitCode) & "' "
        End If

        'Add 2012.08.21
        If parDate <> Nothing Then
            ' Same CDate month window as GetTeamSql, over the dpz columns.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.dpzCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.dpzStopFlag,'')<>'1' OR A.dpzStopDate>'" & parYDate & "')) "
        End If

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1,2, 3 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' 產生編組對應資料Sql字串
    ''' </summary>
    ''' <param name="parField">建構欄位字串</param>
    ''' <remarks></remarks>
    Public Shared Function GetTeamBizSql(Optional ByVal parField As String = Nothing,
    Optional ByVal parYear As Integer = 0, Optional ByVal parTeamCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing,
   Optional ByVal parDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Uses the same dpz column names as the department mappings, but here dpzDepCode holds a
        ' team code.
        Dim StrSql As String
        Dim parYDate As String
        Dim parEMDate As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            ' The default list mentions T. and W., so both joins are added.
            StrSql = " Select A.codCodeVer, A.dpzDepCode , A.dpzBizCode, T.teaName, W.BizName , A.dpzCreateDate, A.dpzStopFlag, A.dpzStopDate  "
        End If
        StrSql += " From  codTeamBiz A "
        If StrSql.IndexOf("T.") > 0 Then
            ' The team name is found by joining dpzDepCode to codTeamName.teaCode, and parTeamCode
            ' filters the same column.
            StrSql += " Left Join codTeamName T On  T.teaCode= A.dpzDepCode "
        End If
        If StrSql.IndexOf("W.") > 0 Then
            StrSql += " Left Join codBizName W On  W.BizCode= A.dpzBizCode and W.codCodeVer=A.codCodeVer "
        End If
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        StrSql += " Where 1=1 And A.codCodeVer = " & parYear & " "

        If parTeamCode <> Nothing Then StrSql += " and A.dpzDepCode ='" & SqlText(parTeamCode) & "' "
        If parWorkUnitCode <> Nothing Then
            StrSql += " and A.dpzBizCode = '" & SqlText(parWorkUnitCode) & "' "
        End If

        'Add 2012.07.11
        If parDate <> Nothing Then
            ' Same CDate month window as GetTeamSql, over the dpz columns.
            parYDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parEMDate = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & DateTime.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            '------------------------------------------------
            StrSql = StrSql & " AND (ISNULL( A.dpzCreateDate,'')<='" & parEMDate & "' AND ( ISNULL(A.dpzStopFlag,'')<>'1' OR A.dpzStopDate>'" & parYDate & "')) "
        End If

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += " 1,2, 3 "
        End If
        Return StrSql

    End Function

    Public Shared Function GetSubCatSql(parOulYear As Integer, Optional ByVal parField As String = Nothing,
                                     Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parSubCatName As String = Nothing,
                                     Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' parOulYear must be passed, but 0 still means the working version.
        Dim StrSql As String

        If parField <> Nothing Then
            StrSql = parField
        Else
            StrSql = " Select   SubCatCode, SubCatName  "
        End If


        If parOulYear = 0 Then
            parOulYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If

        ' The version is written unquoted straight after 1=1.
        StrSql += "  From codSubsidyCatName  Where 1=1  " & _
            " And codCodeVer =" & parOulYear

        ' The code filter is a prefix LIKE, not the exact match the other builders use, so code 1
        ' also matches 10, 11 and so on.
        If parSubCatCode <> Nothing Then
            StrSql += " And SubCatCode Like '" & SqlText(parSubCatCode) & "%'"
        End If
        If parSubCatName <> Nothing Then
            StrSql += " And SubCatName Like '" & SqlText(parSubCatName) & "%'"
        End If

        If parWhereTxt <> Nothing Then StrSql += parWhereTxt

        StrSql += " Order By  "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            ' The default order is by the first column only.
            StrSql += " 1 "
        End If
        Return StrSql

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' literal: a'b becomes a''b.
    ''' Nothing is returned as Nothing. The percent sign and underscore are left as they are, so
    ''' inside a name filter they still act as LIKE patterns.
    ''' </summary>
    Private Shared Function SqlText(ByVal parValue As String) As String
        If parValue Is Nothing Then Return parValue
        Return parValue.Replace("'", "''")
    End Function

End Class
