Imports ToolsFun

Public Class BasicDataSql
    ''' <summary>  
    ''' 取得資料來源SQL  
    ''' </summary>  
    ''' <param name="parCodeVer"> </param>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parCode">編點</param>  
    ''' <param name="parName">名稱</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parJoinFlag">要串接式的分隔符號</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns>SQL</returns>  
    Public Shared Function GetCodBgtGroupSql(parCodeVer As Integer, _
                                        Optional ByVal parField As String = Nothing, _
                                        Optional ByVal parCode As String = Nothing, _
                                        Optional ByVal parName As String = Nothing, _
                                        Optional ByVal parDate As String = Nothing, _
                                        Optional ByVal parJoinFlag As String = ":", _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing) As String
        ' Every '<> Nothing' test below treats an empty string the same as Nothing, because Visual
        ' Basic compares a Nothing string as equal to "". A non-empty parField replaces the whole
        ' SELECT list, so it must itself start with Select and end where a FROM clause can follow.
        Dim tmpSql As String
        Dim parEndTime As String '結束時間  
        Dim parStartTime As String '開始時間  
        If parField <> Nothing Then
            tmpSql = parField
        Else
            ' With the default ':' separator the result has two columns, e.g. version 100 and
            ' group code 'A1' give BgtGroupCode '100:A1'. Passing an empty or Nothing separator
            ' switches to the full row layout instead.
            If parJoinFlag <> Nothing Then
                tmpSql = " Select (Convert(varchar, BG.codCodeVer)  + '" & parJoinFlag & "' + BG.grpCode)  as BgtGroupCode, " & _
                         " grpName As BgtGroupName"
            Else
                tmpSql = " Select codCodeVer, grpCode, grpName, grpAliasNo, grpAliasName, grpCreateDate, grpStopFlag, grpStopDate "
            End If
        End If

        ' 'Where 1=1' is always true and lets every optional filter below begin with ' And',
        ' whatever combination of filters is present.
        tmpSql &= "  From " & _
                  "  codBgtGroup BG  Where 1=1 "

        ' A version of 0 means no version was given, and the value from WebDateFun.GetWorkCYear()
        ' is used instead, so the query is always limited to exactly one code version.
        If parCodeVer = 0 Then
            parCodeVer = WebDateFun.GetWorkCYear()
        End If
        tmpSql &= " And BG.codCodeVer= " & parCodeVer & " "

        ' Code is an exact match and name is a prefix match: 'Ad' selects every group whose name
        ' starts with 'Ad'. Quotes in either value are doubled by QuoteText before being placed
        ' inside the literal.
        If parCode <> Nothing Then
            tmpSql &= " And BG.grpCode= '" & QuoteText(parCode) & "' "
        End If

        If parName <> Nothing Then
            tmpSql &= " And BG.grpName Like '" & QuoteText(parName) & "%' "
        End If

        ' Extra where text is appended right after the previous condition with no separator, so
        ' callers must start it with a space and ' And'.
        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If


        ' parDate is either one date or 'start,end'. With one date, the same string gives both
        ' bounds, and the end bound comes from WebDateFun.StrToDate called with 31 as its second
        ' argument. With a comma, the part before it gives the start, the part after it gives the
        ' end, and any further parts are ignored. A row passes when its create date (NULL read as
        ' '') is not after the end and it is either not flagged '1' as stopped or its stop date
        ' lies after the start.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( BG.grpCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(BG.grpStopFlag,'')<>'1' OR BG.grpStopDate >'" & parStartTime & "')) "
        End If

        ' Without order text the rows are sorted by the first selected column, by position, which
        ' works for the default list and for a custom one alike.
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If
        Return tmpSql
    End Function

    ''' <summary>  
    ''' 取得資料來源SQL  
    ''' </summary>  
    ''' <param name="parCodeVer"> </param>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parCode">編點</param>  
    ''' <param name="parName">名稱</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parJoinFlag">要串接式的分隔符號</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns>SQL</returns>  
    Public Shared Function GetCodBgtOriginSql(parCodeVer As Integer, _
                                        Optional ByVal parField As String = Nothing, _
                                        Optional ByVal parCode As String = Nothing, _
                                        Optional ByVal parName As String = Nothing, _
                                        Optional ByVal parDate As String = Nothing, _
                                        Optional ByVal parJoinFlag As String = ":", _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing) As String
        ' Builds the same query as GetCodBgtGroupSql, but over codBgtOrigin with the org* columns.
        ' With the default separator, version 100 and origin code 'B2' give BgtOrgCode '100:B2'.
        Dim tmpSql As String
        Dim parEndTime As String '結束時間  
        Dim parStartTime As String '開始時間  
        If parField <> Nothing Then
            tmpSql = parField
        Else
            If parJoinFlag <> Nothing Then
                tmpSql = " Select (Convert(varchar, BO.codCodeVer)  + '" & parJoinFlag & "' + BO.orgCode)  as BgtOrgCode, " & _
                         " orgName As BgtOrgName "
            Else
                tmpSql = " Select codCodeVer, orgCode, orgName, orgAliasNo, orgAliasName, orgCreateDate, orgStopFlag, orgStopDate "
            End If
        End If

        tmpSql &= "  From " & _
                  "  codBgtOrigin BO  Where 1=1 "

        ' As in the group query, version 0 is replaced by WebDateFun.GetWorkCYear(), so one
        ' version is always selected.
        If parCodeVer = 0 Then
            parCodeVer = WebDateFun.GetWorkCYear()
        End If
        tmpSql &= " And BO.codCodeVer= " & parCodeVer & " "

        If parCode <> Nothing Then
            tmpSql &= " And BO.orgCode= '" & QuoteText(parCode) & "' "
        End If

        If parName <> Nothing Then
            tmpSql &= " And BO.orgName Like '" & QuoteText(parName) & "%' "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If


        ' Same period rule as the group query: one date or 'start,end', and rows created by the
        ' end and not stopped before the start are kept.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( BO.orgCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(BO.orgStopFlag,'')<>'1' OR BO.orgStopDate >'" & parStartTime & "')) "
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If
        Return tmpSql
    End Function

    ''' <summary>  
    ''' 取得部門名稱 SQL  
    ''' </summary>  
    ''' <param name="parAgentNo">agentNo</param>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parID">編點</param>  
    ''' <param name="parName">名稱</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parLevel">階層</param>  
    ''' <param name="parFullName">全名</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns>SQL</returns>  
    Public Shared Function GetDepSql(parAgentNo As String, Optional ByVal parField As String = Nothing, _
                                            Optional ByVal parID As String = Nothing, _
                                            Optional ByVal parName As String = Nothing, _
                                            Optional ByVal parDate As String = Nothing, _
                                            Optional ByVal parLevel As Integer = 0,
                                            Optional ByVal parFullName As Boolean = False, _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing) As String
        ' A non-empty parField is used as the whole SELECT list. The default list reads department
        ' columns plus the agent number and name; because the join is a left join, departments
        ' whose agent number has no ebsAgent row still appear, with NULL agent columns.
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            If parFullName Then

            Else
                tmpSql = " Select  " & _
                         "dptCode, dptName, dptLevel  , dptBgtFlag, dptWorkFlag, depCtrlAllFlag  " & _
                         ", dptTeamFlag, teaCode, dptAliasNo, dptAliasName  " & _
                         ", dptCreateDate, dptStopFlag, dptStopDate, A.ageAgentNo, A.ageAgentName "
            End If
        End If

        ' Department rows are narrowed by agent number instead of by a version column, so no
        ' default version is substituted here.
        tmpSql &= " FROM codDepartName D "
        tmpSql &= " Left Join ebsAgent A On A.ageAgentNo=D.ageAgentNo "
        tmpSql &= " Where 1=1  "
        ' An empty or Nothing agent number leaves the departments of every agent in the result.
        If parAgentNo <> Nothing Then
            tmpSql &= " And D.ageAgentNo ='" & QuoteText(parAgentNo) & "' "
        End If
        If parID <> Nothing Then
            tmpSql &= " and  dptCode = '" & QuoteText(parID) & "'"
        End If
        If parName <> Nothing Then
            tmpSql &= " and  dptName like '" & QuoteText(parName) & "%'"
        End If
        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        ' Same period rule as the code lookups, applied to the department's create date, stop flag
        ' and stop date.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If

            tmpSql &= " AND (ISNULL( D.dptCreateDate,'') <='" & parEndTime & "' AND" & _
                      " ( ISNULL(D.dptStopFlag,'') <> '1' OR D.dptStopDate > '" & parStartTime & "')) "
        End If

        ' The default order is by the first two selected columns, which for the default list means
        ' department code, then name.
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 ,2 "
        End If

        Return tmpSql
    End Function
    ''' <summary>  
    ''' SQL  
    ''' </summary>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parID">編號</param>  
    ''' <param name="parName">名稱</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns>SQL</returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetTeamSql(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, _
                                           Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As String
        ' The default list reads D.dptName from the department table, which is joined only when
        ' the SELECT text refers to it.
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            tmpSql = " SELECT  A.teaCode, A.teaName, A.teaAliasNo, A.teaLevel, A.teaKind, A.teaAllFlag, A.teaDptCode, " & _
                     " A.teaCreateDate, A.teaStopFlag, A.teaStopDate, D.dptName  "
        End If

        tmpSql &= " FROM codTeamName A "
        ' The department join is added only when 'D.' occurs in the text after its first
        ' character, so a custom parField that uses D. columns gets the join and one without them
        ' does not. Where text is appended later and does not count. The join matches on
        ' department code alone.
        If tmpSql.IndexOf("D.") > 0 Then
            tmpSql &= " Left Join codDepartName D on A.teaDptCode= D.dptCode "
        End If
        tmpSql &= " Where 1=1 "


        If parID <> Nothing Then
            tmpSql = tmpSql & " and  A.teaCode = '" & QuoteText(parID) & "'"
        End If
        If parName <> Nothing Then
            tmpSql = tmpSql & " and  A.teaName like '" & QuoteText(parName) & "%'"
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        ' Here parDate is a single date parsed with CDate, and the period is its whole calendar
        ' month: '2024/2/15' puts '2024/2/1' into parEndTime and '2024/2/29' into parStartTime,
        ' with DaysInMonth handling leap years. The last day bounds the create date and the first
        ' day bounds the stop date, so a team must exist by month end and not be stopped on or
        ' before the first.
        If parDate <> Nothing Then
            parEndTime = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parStartTime = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & Date.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            tmpSql = tmpSql & " AND (ISNULL( A.teaCreateDate,'')<='" & parStartTime & "' AND" & _
                      " ( ISNULL(A.teaStopFlag,'')<>'1' OR A.teaStopDate>'" & parEndTime & "')) "
        End If

        ' Without order text the rows are sorted by the first two columns, which for the default
        ' list means team code, then name.
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 ,2 "
        End If
        Return tmpSql
    End Function

    Public Shared Function GetEbsDataSourceSql(Optional ByVal parField As String = Nothing, _
                                            Optional ByVal parID As String = Nothing, _
                                            Optional ByVal parName As String = Nothing, _
                                            Optional ByVal parDate As String = Nothing, _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing) As String

        ' Builds the ebsDataSour lookup. This table has no version column, so only the id, the
        ' name prefix, the extra where text and the period filter narrow the result.
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            tmpSql = " SELECT    dtsDataSourNo, dtsDataName, dtsDataDesc, dtsDataDir " & _
                     " , dtsDataApName, dtsDataParam, dtsDataApVer, dtsDataApDTime, dtsDataAloneFlag " & _
                     " , dtsCreateDate, dtsStopFlag, dtsStopDate "
        End If

        tmpSql &= " FROM ebsDataSour DS Where 1=1 "

        If parID <> Nothing Then
            tmpSql &= " And dtsDataSourNo = '" & QuoteText(parID) & "' "
        End If

        ' The name is a prefix match. Only single quotes are doubled, so '%' or '_' inside the
        ' value still act as LIKE wildcards.
        If parName <> Nothing Then
            tmpSql &= " And dtsDataName Like '" & QuoteText(parName) & "%' "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If


        ' Same one-date or 'start,end' period rule, applied to the data source's create date, stop
        ' flag and stop date.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If

            tmpSql &= " AND (ISNULL( DS.dtsCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(DS.dtsStopFlag,'')<>'1' OR DS.dtsStopDate >'" & parStartTime & "')) "
        End If

        tmpSql &= " Order By "

        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If
        Return tmpSql
    End Function

    ''' <summary>
    ''' Returns the plan-code query for one version of parPlanTableName, which defaults to
    ''' codPlanCode. parField comes first positionally but may be Nothing or empty to use a built-in
    ''' list. parJoinFlag only decides whether the two-column code/name layout is used; its value is
    ''' not written into the SQL, and the separator is always ':'. parLevel defaults to '2', so
    ''' level-1 rows are left out unless the caller passes Nothing or an empty string.
    ''' </summary>
    Public Shared Function GetPlanSql(parField As String, Optional parYear As Integer = 0, Optional ByVal parPlanID As String = Nothing, _
                                            Optional ByVal parPlanName As String = Nothing, _
                                            Optional ByVal parLevel As String = "2", _
                                            Optional ByVal parDate As String = Nothing, _
                                            Optional ByVal parJoinFlag As String = Nothing, _
                                            Optional ByVal parFullName As Boolean = False, _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing, _
                                            Optional ByVal parPlanTableName As String = "codPlanCode") As String
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            If parJoinFlag <> Nothing Then
                ' With parFullName set, the name column prefixes the parent plan's name and a
                ' full-width dash, e.g. child 'A0101' at level 3 under parent 'A01' named X reads
                ' 'X－' plus the child's name. When no parent row matches, ISNULL drops the prefix
                ' and leaves only the child's name.
                If parFullName Then
                    tmpSql = " Select  CONVERT(varchar, A.codCodeVer) + ':' + CONVERT(varchar, A.plnPlanCode)  as plnPlanCode" & _
                        " , ISNULL(B.plnPlanName + '－', '') + ISNULL(A.plnPlanName, '') AS plnPlanName "
                Else
                    ' Short layout: code '0101' in version 100 gives plnPlanCode '100:0101' and a
                    ' plnPlanName made of the code, a full-width space and the name.
                    tmpSql = " Select  " & _
                             " Convert(varchar, A.codCodeVer) + ':' +  A.plnPlanCode as plnPlanCode, " & _
                             " A.plnPlanCode + '　' + A.plnPlanName as plnPlanName"
                End If
            Else
                tmpSql = " Select  A.codCodeVer, A.plnPlanCode, A.plnPlanName, A.plnLevel, A.plnLevelEnd," & _
                         " A.plnCreateDate, A.plnStopFlag, A.plnStopDate, A.plnAliasNo, A.plnCodeSide, A.plnAccKind," & _
                         " A.plnCodeKind, A.plnCodeType, A.plnCodeFinal, A.plnCheckNo, A.plnAliasName "
            End If
        End If
        tmpSql &= " FROM " & parPlanTableName & " A "
        ' The parent join B needs the same version, a code that A's code starts with followed by
        ' at least one more character (the '_%' pattern needs one), and a level exactly one lower.
        ' It is added whenever parFullName is set, even if the SELECT list does not read B.
        If parFullName Then
            tmpSql &= " Left Join " & parPlanTableName & " B ON A.codCodeVer = B.codCodeVer AND A.plnPlanCode LIKE B.plnPlanCode + '_%' AND  " & _
                      " A.plnLevel = B.plnLevel + 1 "
        End If
        ' Version 0 falls back to WebDateFun.GetWorkCYear(). The version test opens the WHERE
        ' clause here, so every later condition begins with ' and'.
        If parYear = 0 Then parYear = WebDateFun.GetWorkCYear()
        tmpSql &= " Where A.codCodeVer =" & parYear & " "


        If parPlanID <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanCode = '" & QuoteText(parPlanID) & "'"
        End If
        If parPlanName <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanName like '" & QuoteText(parPlanName) & "%'"
        End If
        ' The level is inserted unquoted into a numeric comparison, so parLevel must hold a
        ' number; with '2', rows at level 2 and deeper are kept.
        If parLevel <> Nothing Then
            tmpSql = tmpSql & " and A.plnLevel >=  " & parLevel & " "
        End If

        ' Same one-date or 'start,end' period rule, applied to the plan's create date, stop flag
        ' and stop date.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( A.plnCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate >'" & parStartTime & "')) "
        End If
        ' In this function the extra where text comes after the period filter. All parts are
        ' joined by AND, so their order does not change the result.
        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1, 2 "
        End If
        Return tmpSql
    End Function

    ''' <summary>
    ''' Same as GetPlanSql, except that the table is fixed to codBgtPlanCode for both the main rows
    ''' and the parent join. The default SELECT list is A.*, so the returned columns follow the
    ''' table definition.
    ''' </summary>
    Public Shared Function GetBgtPlanSql(parField As String, Optional parYear As Integer = 0, Optional ByVal parPlanID As String = Nothing, _
                                                Optional ByVal parPlanName As String = Nothing, _
                                                Optional ByVal parLevel As String = "2", _
                                                Optional ByVal parDate As String = Nothing, _
                                                Optional ByVal parJoinFlag As String = Nothing, _
                                                Optional ByVal parFullName As Boolean = False, _
                                                Optional ByVal parWhereTxt As String = Nothing, _
                                                Optional ByVal parOrderTxt As String = Nothing) As String
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            If parJoinFlag <> Nothing Then
                If parFullName Then
                    tmpSql = " Select  CONVERT(varchar, A.codCodeVer) + ':' + CONVERT(varchar, A.plnPlanCode)  as plnPlanCode" & _
                        " , ISNULL(B.plnPlanName + '－', '') + ISNULL(A.plnPlanName, '') AS plnPlanName "
                Else
                    tmpSql = " Select  " & _
                             " Convert(varchar, A.codCodeVer) + ':' +  A.plnPlanCode as plnPlanCode, " & _
                             " A.plnPlanCode + '　' + A.plnPlanName as plnPlanName"
                End If
            Else
                tmpSql = " Select  A.*  "
            End If
        End If
        tmpSql &= " FROM codBgtPlanCode A "
        If parFullName Then
            tmpSql &= " Left Join codBgtPlanCode B ON A.codCodeVer = B.codCodeVer AND A.plnPlanCode LIKE B.plnPlanCode + '_%' AND  " & _
                      " A.plnLevel = B.plnLevel + 1 "
        End If
        ' Version 0 falls back to WebDateFun.GetWorkCYear(), as in GetPlanSql.
        If parYear = 0 Then parYear = WebDateFun.GetWorkCYear()
        tmpSql &= " Where A.codCodeVer =" & parYear & " "

        If parPlanID <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanCode = '" & QuoteText(parPlanID) & "'"
        End If
        If parPlanName <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanName like '" & QuoteText(parPlanName) & "%'"
        End If
        ' The level is written unquoted into a numeric comparison. The default '2' keeps level 2
        ' and deeper; Nothing or "" removes the filter.
        If parLevel <> Nothing Then
            tmpSql = tmpSql & " and A.plnLevel >=  " & parLevel & " "
        End If

        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( A.plnCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate >'" & parStartTime & "')) "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1, 2 "
        End If
        Return tmpSql
    End Function

    ''' <summary>
    ''' A variant of GetBgtPlanSql whose default SELECT names its columns, A.plnAliasNo1 included.
    ''' Main rows come from codBgtPlanCode, while the parent rows for the full-name layout are read
    ''' from parPlanTableName, which defaults to codPlanCode. The parent prefix therefore appears
    ''' only when that table holds a matching code one level up in the same version.
    ''' </summary>
    Public Shared Function GetBgtPlanSqlV1(parField As String, Optional parYear As Integer = 0, Optional ByVal parPlanID As String = Nothing, _
                                                Optional ByVal parPlanName As String = Nothing, _
                                                Optional ByVal parLevel As String = "2", _
                                                Optional ByVal parDate As String = Nothing, _
                                                Optional ByVal parJoinFlag As String = Nothing, _
                                                Optional ByVal parFullName As Boolean = False, _
                                                Optional ByVal parWhereTxt As String = Nothing, _
                                                Optional ByVal parOrderTxt As String = Nothing, _
                                                Optional ByVal parPlanTableName As String = "codPlanCode") As String
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            If parJoinFlag <> Nothing Then
                If parFullName Then
                    tmpSql = " Select  CONVERT(varchar, A.codCodeVer) + ':' + CONVERT(varchar, A.plnPlanCode)  as plnPlanCode" & _
                        " , ISNULL(B.plnPlanName + '－', '') + ISNULL(A.plnPlanName, '') AS plnPlanName "
                Else
                    tmpSql = " Select  " & _
                             " Convert(varchar, A.codCodeVer) + ':' +  A.plnPlanCode as plnPlanCode, " & _
                             " A.plnPlanCode + '　' + A.plnPlanName as plnPlanName"
                End If
            Else
                tmpSql = " Select  A.codCodeVer, A.plnPlanCode, A.plnPlanName, A.plnLevel, A.plnLevelEnd, A.plnCreateDate," & _
                        " A.plnStopFlag, A.plnStopDate, A.plnAliasNo, A.plnCodeSide, A.plnAccKind, A.plnCodeKind," & _
                        " A.plnCodeType, A.plnCodeFinal, A.plnCheckNo, A.plnAliasName, A.plnAliasNo1 "
            End If
        End If
        tmpSql &= " FROM codBgtPlanCode A "
        If parFullName Then
            tmpSql &= " Left Join " + parPlanTableName + " B ON A.codCodeVer = B.codCodeVer AND A.plnPlanCode LIKE B.plnPlanCode + '_%' AND  " & _
                      " A.plnLevel = B.plnLevel + 1 "
        End If
        ' Version 0 falls back to WebDateFun.GetWorkCYear(), so exactly one version of
        ' codBgtPlanCode is read.
        If parYear = 0 Then parYear = WebDateFun.GetWorkCYear()
        tmpSql &= " Where A.codCodeVer =" & parYear & " "

        If parPlanID <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanCode = '" & QuoteText(parPlanID) & "'"
        End If
        If parPlanName <> Nothing Then
            tmpSql = tmpSql & " and  A.plnPlanName like '" & QuoteText(parPlanName) & "%'"
        End If
        If parLevel <> Nothing Then
            tmpSql = tmpSql & " and A.plnLevel >=  " & parLevel & " "
        End If

        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( A.plnCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(A.plnStopFlag,'')<>'1' OR A.plnStopDate >'" & parStartTime & "')) "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1, 2 "
        End If
        Return tmpSql
    End Function

    ''' <summary>  
    ''' 取得用途別科目SQL  
    ''' </summary>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parYear">年度</param>  
    ''' <param name="parID">編號</param>  
    ''' <param name="parName">名稱</param>  
    ''' <param name="parLevel">階層</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetOutlaySql(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parYear As String = Nothing, _
                                           Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, _
                                           Optional ByVal parLevel As Integer = 1, _
                                           Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As String

        ' parYear is a String in this function. A value equal to 0 is replaced by
        ' WebDateFun.GetWorkCYear(), and the result is written unquoted into the version
        ' comparison.
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parField <> Nothing Then
            tmpSql = parField
        Else
            tmpSql = " Select  A.codCodeVer, A.oulOutlayCode, A.oulOutlayName, A.oulAliasNo," & _
                     " A.oulLevel, A.oulCreateDate, A.oulStopFlag, A.oulStopDate " & _
                     " , A.oulLevelEnd, A.oulAccKind, A.oulCodeKind, oulCodeFinal, oulMapMainCode," & _
                     " oulMapPlanCode, oulMapWorkCode, oulCheckNo " & _
                     " , oulAliasName "
        End If

        tmpSql &= " FROM codOutlayCode A "

        If parYear = 0 Then parYear = WebDateFun.GetWorkCYear()
        tmpSql &= " Where A.codCodeVer = " & parYear & " "

        If parID <> Nothing Then
            tmpSql = tmpSql & " and  A.oulOutlayCode = '" & QuoteText(parID) & "'"
        End If
        If parName <> Nothing Then
            tmpSql = tmpSql & " and  A.oulOutlayName like '" & QuoteText(parName) & "%'"
        End If
        ' The level condition is always present, even when the caller leaves parLevel out. With
        ' the default 1 it reads oulLevel >= '1', with the level written as a quoted literal.
        tmpSql = tmpSql & " and A.oulLevel >=  '" & parLevel & "' "

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If


        ' Same one-date or 'start,end' period rule, applied to the outlay code's create date, stop
        ' flag and stop date.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( A.oulCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(A.oulStopFlag,'')<>'1' OR A.oulStopDate >'" & parStartTime & "')) "
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 ,2 "
        End If
        Return tmpSql
    End Function
    ''' <summary>  
    ''' 取得單位名稱SQL  
    ''' </summary>  
    ''' <param name="parAgentNo"></param>  
    ''' <param name="parAgentName"></param>  
    ''' <param name="parSelectField">選擇欄位</param>  
    ''' <param name="parMarkName">序號</param>  
    ''' <param name="parSysKind">單位別</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetEbsAgentSql(Optional ByVal parAgentNo As String = Nothing, _
                                             Optional ByVal parAgentName As String = Nothing, _
                                             Optional ByVal parSelectField As String = Nothing, _
                                             Optional ByVal parMarkName As String = Nothing, _
                                             Optional ByVal parSysKind As String = Nothing, _
                                             Optional ByVal parWhereTxt As String = Nothing, _
                                             Optional ByVal parOrderTxt As String = Nothing) As String
        ' Builds the agent list with no version or date filter; every filter is optional, and they
        ' combine with AND. Agent number and system kind must match exactly, while agent name and
        ' mark name match by prefix.
        Dim tmpSql As String
        If parSelectField <> Nothing Then
            tmpSql = parSelectField
        Else
            tmpSql = "Select  " & _
                     " ageAgentNo, ageAgentName, ageAgentTel, ageAgentAddr, ageAgentAdm " & _
                     " , ageAgentType, ageCityName, ageMarkName, ageSysName, ageSysKind  " & _
                     " , ageAccAdmName, ageUserName, ageUserTel, ageUserEmail, ageAgentOrderNo " & _
                     " , ageCreateDate, ageStopFlag, ageStopDate "
        End If

        tmpSql &= " " & _
                  " From ebsAgent "
        tmpSql &= " Where 1=1 "

        If parAgentNo <> Nothing Then
            tmpSql &= " And ageAgentNo= '" & QuoteText(parAgentNo) & "' "
        End If

        If parAgentName <> Nothing Then
            tmpSql &= " And ageAgentName Like '" & QuoteText(parAgentName) & "%'    "
        End If

        If parMarkName <> Nothing Then
            tmpSql &= " And ageMarkName LIke '" & QuoteText(parMarkName) & "%' "
        End If

        If parSysKind <> Nothing Then
            tmpSql &= " And ageSysKind ='" & QuoteText(parSysKind) & "'"
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        ' Without order text the rows are sorted by the first column, which for the default list
        ' is the agent number.
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If

        Return tmpSql
    End Function
    ''' <summary>  
    ''' 取得資料來源代碼與名稱  
    ''' </summary>  
    ''' <param name="parAgentNo">單位編號</param>  
    ''' <param name="parTeamCode">部門編號</param>  
    ''' <param name="parOulYear">年度</param>  
    ''' <param name="parPlanCode">計畫編號</param>  
    ''' <param name="parOulCode">用途別編號</param>  
    ''' <param name="parSelectField">選擇欄位</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <param name="parPlanTableName">計畫資料表</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetEstAccCodeSql1(parAgentNo As String, Optional ByVal parTeamCode As String = Nothing, _
                                                Optional parOulYear As Integer = 0, _
                                                Optional ByVal parPlanCode As String = Nothing, _
                                                Optional ByVal parOulCode As String = Nothing, _
                                               Optional ByVal parSelectField As String = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, _
                                               Optional ByVal parOrderTxt As String = Nothing,
                                               Optional ByVal parPlanTableName As String = "codPlanCode") As String
        ' The default list reads account-code rows with the plan name (P), the department name (D)
        ' and MapPlanName, the name of the mapped plan in the same version. The CASE has no ELSE,
        ' so MapPlanName is NULL when accMapPlanCode is NULL or empty. The scalar subquery must
        ' find at most one row, or SQL Server raises an error.
        Dim tmpSql As String
        If parSelectField <> Nothing Then
            tmpSql = parSelectField
        Else
            tmpSql = " SELECT  A.ageAgentNo, accTeaCode, accCodeVer, accMainCode, accPlanCode " & _
                     " , accWorkCode, accOutlayCode, accAccKind, accCodeKind, accCodeType  " & _
                     " , accMapMainCode, accMapPlanCode, accMapWorkCode, accCheckNo  " & _
                     " , accAliasNo, accAliasName, accCreateDate, accStopFlag, accStopDate " & _
                     " , P.plnPlanName, D.dptName " & _
                     " , (Case When IsNull(accMapPlanCode,'')<>'' " & _
                     "Then (Select plnPlanName From " + parPlanTableName + " Where plnPlanCode=accMapPlanCode And codCodeVer=accCodeVer ) " & _
                     "End ) As MapPlanName "
        End If
        tmpSql &= " FROM  estAccCode A  "
        ' All four joins are added whatever the SELECT list reads. The plan join compares the
        ' unqualified plnPlanCode and codCodeVer, and the department join matches both the agent
        ' number and the team code.
        tmpSql = tmpSql + " Left Join " + parPlanTableName + " P On plnPlanCode =accPlanCode And codCodeVer=accCodeVer "
        tmpSql &= " Left Join ebsAgent G On G.ageAgentNo =A.ageAgentNo   "
        tmpSql &= " Left Join codDepartName D On D.ageAgentNo = A.ageAgentNo And D.dptCode=A.accTeaCode "
        tmpSql &= "   Where 1=1  "

        ' Comparing with "" gives the same result as the '<> Nothing' tests, so both Nothing and
        ' "" skip the agent filter.
        If parAgentNo <> "" Then
            tmpSql = tmpSql & " And A.ageAgentNo ='" & QuoteText(parAgentNo) & "'"
        End If
        If parTeamCode <> Nothing Then
            tmpSql = tmpSql & " And accTeaCode ='" & QuoteText(parTeamCode) & "'"
        End If
        ' Only a positive year narrows the version. Unlike GetEstAccCodeSql, 0 returns rows of
        ' every version.
        If parOulYear > 0 Then
            tmpSql = tmpSql & " And accCodeVer =" & parOulYear
        End If
        If parPlanCode <> Nothing Then
            tmpSql = tmpSql & " And accPlanCode ='" & QuoteText(parPlanCode) & "'"
        End If
        If parOulCode <> Nothing Then
            tmpSql = tmpSql & " And accOutlayCode ='" & QuoteText(parOulCode) & "'"
        End If
        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If
        ' There is no default ORDER BY here, so without parOrderTxt the row order is left to the
        ' database.
        If parOrderTxt <> Nothing Then
            tmpSql &= " Order By " & parOrderTxt
        End If
        Return tmpSql
    End Function
    ''' <summary>  
    ''' 取得計畫底下資料來源代碼與名稱  
    ''' </summary>  
    ''' <param name="parAgentNo">單位編號</param>  
    ''' <param name="parDepCode">部門編號</param>  
    ''' <param name="parOulYear">年度</param>  
    ''' <param name="parPlanCode">計畫編號</param>  
    ''' <param name="parOulCode">屬性編號</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parSelectField">選擇欄位</param>  
    ''' <param name="parShowType">顯示方式</param>  
    ''' <param name="parFullName"></param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetEstAccCodeSql(parAgentNo As String, _
                                            Optional parDepCode As String = Nothing, _
                                            Optional parOulYear As Integer = 0, _
                                            Optional ByVal parPlanCode As String = Nothing, _
                                            Optional ByVal parOulCode As String = Nothing, _
                                            Optional ByVal parDate As String = Nothing, _
                                            Optional ByVal parSelectField As String = Nothing, _
                                            Optional ByVal parShowType As String = "2", _
                                            Optional ByVal parFullName As String = "1", _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing,
                                            Optional ByVal parPlanTableName As String = "codPlanCode") As String

        ' With parFullName "1" (the default), the outlay name is prefixed by its parent's name and
        ' '---', so parent 'Personnel' and child 'Salary' give 'Personnel---Salary'. A child with
        ' no parent keeps only its own name, and any other parFullName value returns the child
        ' name alone.
        Dim tmpSql As String, parEndTime As String, parStartTime As String
        If parSelectField <> Nothing Then
            tmpSql = parSelectField
        Else
            tmpSql = " Select A.* , D.dptName,  P.plnPlanName "
            If parFullName = "1" Then
                tmpSql &= " , (ISNULL(O1.oulOutlayName + '---', '')  + O.oulOutlayName) AS  oulOutlayName "
            Else
                tmpSql &= " , O.oulOutlayName "
            End If
        End If
        tmpSql += " From estAccCode A "
        tmpSql &= " Left Join ebsAgent G On G.ageAgentNo =A.ageAgentNo   "
        ' Joins are added on demand. Each test looks for an alias prefix ('D.', 'P.', 'PM.',
        ' 'AK.', 'O.') after the first character of the text built so far, which covers the SELECT
        ' list and any join clauses already appended. A custom parSelectField gets the joins whose
        ' aliases it mentions. Aliases used only in parWhereTxt or parOrderTxt are appended later
        ' and trigger nothing. The ebsAgent join is always added.
        If tmpSql.IndexOf("D.") > 0 Then
            tmpSql &= " Left Join codDepartName D On D.ageAgentNo = A.ageAgentNo And D.dptCode=A.accTeaCode "
        End If
        If tmpSql.IndexOf("P.") > 0 Then
            tmpSql = tmpSql + " Left Join " + parPlanTableName + " P On P.plnPlanCode = A.accPlanCode And P.codCodeVer = A.accCodeVer "
        End If
        If tmpSql.IndexOf("PM.") > 0 Then
            tmpSql = tmpSql + " Left Join  " + parPlanTableName + "  PM On PM.plnPlanCode = A.accMapPlanCode And PM.codCodeVer = A.accCodeVer "
        End If
        If tmpSql.IndexOf("AK.") > 0 Then
            tmpSql &= " Left Join codAccKindName AK On AK.accKind = A.accAccKind "
        End If
        If tmpSql.IndexOf("O.") > 0 Then
            tmpSql &= " Left Join codOutlayCode O on O.oulOutlayCode= A.accOutlayCode and O.codCodeVer= A.accCodeVer    "
            ' The parent outlay join O1 follows the same rule as the plan parent join: same
            ' version, O's code starting with O1's code plus at least one character, and O1 one
            ' level higher. It sits inside the O. branch, so the full-name column needs O to be
            ' referenced.
            If parFullName = "1" Then
                tmpSql &= " Left JOIN codOutlayCode O1  ON O1.codCodeVer = O.codCodeVer " & _
                " AND O.oulOutlayCode LIKE O1.oulOutlayCode + '_%'  AND O.oulLevel = O1.oulLevel + 1 "
            End If
        End If
        tmpSql &= " where 1=1 "

        If parDepCode <> Nothing Then
            tmpSql &= " And A.accTeaCode ='" & QuoteText(parDepCode) & "'"
        End If
        ' Version 0 falls back to WebDateFun.GetWorkCYear(), so this query always returns exactly
        ' one version, unlike GetEstAccCodeSql1.
        If parOulYear = 0 Then parOulYear = WebDateFun.GetWorkCYear()
        tmpSql &= " And A.accCodeVer=" & parOulYear
        If parPlanCode <> Nothing Then
            tmpSql &= "  And  A.accPlanCode='" & QuoteText(parPlanCode) & "' "
        End If
        If parOulCode <> Nothing Then
            tmpSql &= "  And  A.accOutlayCode='" & QuoteText(parOulCode) & "' "
        End If
        ' The agent filter is optional. With an empty agent number the rows of every agent in that
        ' version are returned.
        If parAgentNo <> Nothing Then
            tmpSql &= "  And  A.ageAgentNo='" & QuoteText(parAgentNo) & "' "
        End If

        ' Same one-date or 'start,end' period rule, applied to the account code's create date,
        ' stop flag and stop date.
        If parDate <> Nothing Then
            If parDate.IndexOf(",") >= 0 Then
                Dim tmpTimes() As String = parDate.Split(",")
                parStartTime = WebDateFun.StrToDate(tmpTimes(0))
                parEndTime = WebDateFun.StrToDate(tmpTimes(1), 31)
            Else
                parStartTime = WebDateFun.StrToDate(parDate)
                parEndTime = WebDateFun.StrToDate(parDate, 31)
            End If
            tmpSql = tmpSql & " AND (ISNULL( A.accCreateDate,'')<='" & parEndTime & "' AND" & _
                      " ( ISNULL(A.accStopFlag,'')<>'1' OR A.accStopDate >'" & parStartTime & "')) "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1,2 "
        End If
        Return tmpSql
    End Function
    ''' <summary>  
    ''' 取得用途別科目年度SQL  
    ''' </summary>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetOulYearSql(Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parPlanTableName As String = "codPlanCode") As String
        ' Lists each code version present in parPlanTableName once, reading codPlanCode by
        ' default. Extra where text follows 'Where 1 = 1' directly and must start with ' And'.
        Dim tmpSql As String = " Select Distinct codCodeVer From  " + parPlanTableName + "  Where 1 = 1"
        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If
        Return tmpSql
    End Function
    ''' <summary>  
    ''' 匯入組織別資料  
    ''' </summary>  
    ''' <param name="parSourYear">來源年度</param>  
    ''' <param name="parTarYear">版本年度</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function ImportBgtOriginData(parSourYear As Integer, parTarYear As Integer) As String
        Dim mySelCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection
        Dim myTable As DataTable
        Dim tmpSql As String
        myConn = MsDbFun.NewConn(Nothing, Nothing)
        ' The connection is created and opened before the Try block, so a failure there is thrown
        ' to the caller rather than returned as a message. From the Try on, every exit runs the
        ' Finally block that disposes the command and closes the connection, the early 'already
        ' exists' return included.
        myConn.Open()

        Try
            ' The import is refused when the target version already holds any row. The caller must
            ' delete those rows first, so the insert below never adds to an existing version.
            tmpSql = " Select * From codBgtOrigin  Where codCodeVer=" & parTarYear & ""
            With mySelCmd
                .Connection = myConn
                .CommandText = tmpSql
                .CommandType = CommandType.Text
                ' GetDbTable loads the target version's rows, and only their count is used.
                myTable = MsDbFun.GetDbTable(mySelCmd, Nothing, Nothing, -1)
                If myTable.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If

                ' Only source rows whose stop flag is '0' or NULL are copied. Each copy gets the
                ' target version, stop flag '0', its stop date unchanged, and a create date built
                ' from the target year plus 1911: target 113 gives '2024/01/01'.
                tmpSql = "Insert Into codBgtOrigin( codCodeVer, orgCode, orgName, orgAliasNo," & _
                         " orgAliasName, orgCreateDate, orgStopFlag, orgStopDate )  "
                tmpSql = tmpSql & " SELECT " & parTarYear & " ," & _
                        " orgCode, orgName, orgAliasNo, orgAliasName," & _
                        " convert( varchar, (" & parTarYear & " +1911)) + '/01/01' AS orgCreateDate , " & _
                        " '0' As orgStopFlag , orgStopDate " & _
                        " FROM codBgtOrigin Where codCodeVer= " & parSourYear & _
                        " And IsNull(orgStopFlag,'0')= '0'  "
                .CommandText = tmpSql
                ' The copy runs as a single statement. Any SQL error is caught below and its
                ' message is returned in place of "OK".
                .ExecuteNonQuery()
            End With
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        Finally
            mySelCmd.Dispose()
            MsDbFun.CloseConn(myConn)
        End Try

    End Function
    ''' <summary>為沒有版本碼的Table，初化始） 表Ver等於Parameter parSourYear（來源）與parTarYear（目的）</summary>
    ''' <param name="parSourYear">Source年度</param>
    ''' <param name="parTarYear">Target年度</param>
    ''' <returns>成功OK或是錯誤訊息</returns>
    Public Shared Function ImportOutlayCodeData(parSourYear As Integer, parTarYear As Integer) As String
        Dim mySelCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection
        Dim myTable As DataTable
        Dim tmpSql As String
        myConn = MsDbFun.NewConn(Nothing, Nothing)
        myConn.Open()

        Try
            ' Same guard as ImportBgtOriginData: any existing row in the target version blocks the
            ' import.
            tmpSql = " Select * From codOutlayCode Where codCodeVer=" & parTarYear & ""
            With mySelCmd
                .Connection = myConn
                .CommandText = tmpSql
                .CommandType = CommandType.Text
                myTable = MsDbFun.GetDbTable(mySelCmd, Nothing, Nothing, -1)
                If myTable.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If

                tmpSql = "Insert Into codOutlayCode (    codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd  " & _
                        ", oulAccKind, oulCodeKind, oulCodeFinal, oulMapMainCode, oulMapPlanCode  " & _
                        ", oulMapWorkCode, oulCheckNo, oulAliasNo, oulAliasName  " & _
                        ", oulCreateDate, oulStopFlag, oulStopDate  ) "

                ' Unlike the origin import, every source row is copied, stopped ones included.
                ' Each copy is reset to stop flag '0', keeps its stop date, and gets a create date
                ' of (target + 1911)/01/01.
                tmpSql = tmpSql & "  SELECT " & parTarYear & ",  oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd  " & _
                        ", oulAccKind, oulCodeKind, oulCodeFinal, oulMapMainCode, oulMapPlanCode  " & _
                        ", oulMapWorkCode, oulCheckNo, oulAliasNo, oulAliasName  " & _
                        ", convert( varchar, (" & parTarYear & " +1911)) + '/01/01' AS " & _
                        " oulCreateDate, '0' As oulStopFlag, oulStopDate  " & _
                        "From codOutlayCode Where codCodeVer=" & parSourYear & ""

                .CommandText = tmpSql
                .ExecuteNonQuery()
            End With
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        Finally
            mySelCmd.Dispose()
            MsDbFun.CloseConn(myConn)
        End Try

    End Function
    ''' <summary>為沒有版本碼的Table，初化始） 表Ver等於Parameter parSourYear（來源）與parTarYear（目的）</summary>
    ''' <param name="parSourYear">Source年度</param>
    ''' <param name="parTarYear">Target年度</param>
    ''' <returns>成功OK或是錯誤訊息</returns>
    Public Shared Function ImportPlanCodeData(parSourYear As Integer, parTarYear As Integer, Optional ByVal parPlanTableName As String = "codPlanCode") As String
        Dim mySelCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection
        Dim myTable As DataTable
        Dim tmpSql As String
        myConn = MsDbFun.NewConn(Nothing, Nothing)
        myConn.Open()

        Try
            ' parPlanTableName names the table for both the existence check and the insert, so the
            ' copy always stays within one table.
            tmpSql = " Select * From " + parPlanTableName + " Where codCodeVer=" & parTarYear & ""
            With mySelCmd
                .Connection = myConn
                .CommandText = tmpSql
                .CommandType = CommandType.Text
                myTable = MsDbFun.GetDbTable(mySelCmd, Nothing, Nothing, -1)
                If myTable.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If

                tmpSql = "Insert Into " + parPlanTableName + " (    codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd  " & _
                        ", plnCreateDate, plnStopFlag, plnStopDate, plnAliasNo, plnAliasNo1  " & _
                        ", plnAliasName, plnCodeSide, plnAccKind, plnCodeKind  " & _
                        ", plnCodeType, plnCodeFinal, plnCheckNo, plnAbatedKind   ) "

                ' Every source row is copied, stopped ones included, with all columns taken as
                ' they are except version, create date and stop flag. The create date becomes
                ' (target + 1911)/01/01, so 113 gives '2024/01/01', and the stop flag becomes '0'.
                tmpSql = tmpSql & "  SELECT " & parTarYear & ",  plnPlanCode, plnPlanName, plnLevel, plnLevelEnd  " & _
                        ", convert( varchar, (" & parTarYear & " +1911)) + '/01/01' As plnCreateDate, " & _
                        " '0' As  plnStopFlag, plnStopDate  " & _
                        ", plnAliasNo, plnAliasNo1  " & _
                        ", plnAliasName, plnCodeSide, plnAccKind, plnCodeKind  " & _
                        ", plnCodeType, plnCodeFinal, plnCheckNo, plnAbatedKind   " & _
                        "From " + parPlanTableName + " Where codCodeVer= " & parSourYear & ""

                .CommandText = tmpSql
                .ExecuteNonQuery()
            End With
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        Finally
            mySelCmd.Dispose()
            MsDbFun.CloseConn(myConn)
        End Try

    End Function
    ''' <summary>為沒有版本碼的Table，初化始）   
    ''' </summary>
    ''' <param name="parSourYear">Source年度</param>
    ''' <param name="parTarYear">Target年度</param>
    ''' <returns>成功OK或是錯誤訊息</returns>
    Public Shared Function ImportSumCodeData(parSourYear As Integer, parTarYear As Integer) As String
        Dim mySelCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection
        Dim myTable As DataTable
        Dim tmpSql As String
        myConn = MsDbFun.NewConn(Nothing, Nothing)
        myConn.Open()

        Try
            ' Same guard as the other imports: rows already in the target version of codSumCode
            ' block the copy.
            tmpSql = " Select * From codSumCode Where codCodeVer=" & parTarYear & ""
            With mySelCmd
                .Connection = myConn
                .CommandText = tmpSql
                .CommandType = CommandType.Text
                myTable = MsDbFun.GetDbTable(mySelCmd, Nothing, Nothing, -1)
                If myTable.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If

                tmpSql = "Insert Into codSumCode (    codCodeVer, cscPlanSubCode, cscPlanCode, cscWorkCode, cscOutlayCode   " & _
                        ", cscValPlanSubCode, cscValPlanCode, cscValWorkCode, cscValOutlayCode  " & _
                        ", cscValSideKind, cscValRangeKind, cscValSign, cscGroupCode, cscCreateDate  " & _
                        ",  cscStopFlag, cscStopDate  ) "

                ' Every summary-rule row of the source version is copied with its columns as they
                ' are, except that the version is set to the target, the create date to (target +
                ' 1911)/01/01 and the stop flag to '0'.
                tmpSql = tmpSql & "  SELECT " & parTarYear & ",  cscPlanSubCode, cscPlanCode, cscWorkCode, cscOutlayCode   " & _
                        ", cscValPlanSubCode, cscValPlanCode, cscValWorkCode, cscValOutlayCode  " & _
                        ", cscValSideKind, cscValRangeKind, cscValSign, cscGroupCode  " & _
                        ", convert( varchar, (" & parTarYear & " +1911)) + '/01/01' As cscCreateDate  " & _
                        ", '0' As  cscStopFlag, cscStopDate  " & _
                        "From codSumCode Where codCodeVer= " & parSourYear & ""

                .CommandText = tmpSql
                .ExecuteNonQuery()
            End With
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        Finally
            mySelCmd.Dispose()
            MsDbFun.CloseConn(myConn)
        End Try
    End Function
    ''' <summary>  
    ''' 為跟門有版本碼的Table，初化始（科目資料）  
    ''' </summary>  
    ''' <param name="parSourYear">Source年度</param>  
    ''' <param name="parTarYear">Target年度</param>  
    ''' <param name="parAgentNo">單位</param>  
    ''' <returns>成功OK或是錯誤訊息</returns>  
    ''' <remarks></remarks>  
    Public Shared Function ImportAccCodeData(parSourYear As Integer, parTarYear As Integer, parAgentNo As String) As String
        Dim mySelCmd As New SqlClient.SqlCommand
        Dim myConn As SqlClient.SqlConnection
        Dim myTable As DataTable
        Dim tmpSql As String
        myConn = MsDbFun.NewConn(Nothing, Nothing)
        myConn.Open()
        Try

            ' Both the existence check and the copy are limited to one agent, so rows of other
            ' agents already in the target version do not block the import. The agent number is
            ' sent as the @AgentNo parameter, and If(parAgentNo, "") turns Nothing into "".
            tmpSql = " Select * From estAccCode  " & _
                    "Where accCodeVer=" & parTarYear & " and ageAgentNo= @AgentNo "
            With mySelCmd
                .Connection = myConn
                .CommandText = tmpSql
                .CommandType = CommandType.Text
                .Parameters.AddWithValue("@AgentNo", If(parAgentNo, ""))
                myTable = MsDbFun.GetDbTable(mySelCmd, Nothing, Nothing, -1)
                If myTable.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If

                ' The insert reuses the same command object, so the @AgentNo parameter added above
                ' stays attached and only the command text changes. Only the agent's rows whose
                ' stop flag is '0' or NULL are copied, each with the target version, a create date
                ' of (target + 1911)/01/01 and stop flag '0'.
                .CommandText = "Insert Into estAccCode (   " & _
                        "ageAgentNo, accTeaCode, accCodeVer, accMainCode, accPlanCode " & vbCrLf & _
                        " , accWorkCode, accOutlayCode, accAccKind, accCodeKind, accCodeType  " & _
                        " , accMapMainCode, accMapPlanCode, accMapWorkCode, accCheckNo  " & _
                        ", accAliasNo, accAliasName, accCreateDate, accStopFlag, accStopDate )  "
                .CommandText &= " Select ageAgentNo, accTeaCode, " & parTarYear & " As accCodeVer, accMainCode, accPlanCode " & vbCrLf & _
                       " , accWorkCode, accOutlayCode, accAccKind, accCodeKind, accCodeType  " & _
                       " , accMapMainCode, accMapPlanCode, accMapWorkCode, accCheckNo  " & _
                       ", accAliasNo, accAliasName, convert( varchar, (" & parTarYear & " +1911)) + '/01/01' As accCreateDate, '0' As accStopFlag, accStopDate  " & _
                       "From estAccCode Where accCodeVer=" & parSourYear & "" & _
                       " And ageAgentNo=@AgentNo And IsNull(accStopFlag,'0')= '0'   "
                .ExecuteNonQuery()
            End With
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        Finally
            mySelCmd.Dispose()
            MsDbFun.CloseConn(myConn)
        End Try
    End Function

    ''' <summary>
    ''' Builds the report-menu query over estBgtMenu for one page kind, default "0", which is always
    ''' filtered. A year of 0 means every year, unlike the code lookups, which substitute a default
    ''' version. AgentFullName is the agent name with the system name in brackets. pmuPageFullName
    ''' is indented by one full-width space per level below 1, so a level-3 page gets two leading
    ''' spaces.
    ''' </summary>
    Public Shared Function GetReportIndexSql(parAgentNo As String, parYear As Integer, Optional ByVal parKind As String = "0", _
                                             Optional ByVal parPageNo As String = Nothing, _
                                               Optional ByVal parPageName As String = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, _
                                               Optional ByVal parOrderTxt As String = Nothing,
                                            Optional ByVal parSelectField As String = Nothing
                                             ) As String
        Dim tmpSql As String = " Select    pmuPageNo, BM.ageAgentNo, pmuPageKind, pmuPageYear, pmuPageLevel " & _
                               " , pmuPageName, pmuPageOrdNo, pmuPageStart, pmuPageCnt, pmuDataSourNo " & _
                               " , ageAgentName, ageAgentName +'(' + ageSysName +')'  As AgentFullName  " & _
                               " , REPLICATE('　', pmuPageLevel - 1) + pmuPageName As pmuPageFullName "
        ' A non-empty parSelectField replaces the default list built above, so it must begin with
        ' Select.
        If parSelectField <> Nothing Then
            tmpSql = parSelectField
        End If
        tmpSql &= " FROM estBgtMenu BM "
        tmpSql &= " Left Join ebsAgent A On A.ageAgentNo=BM.ageAgentNo "
        ' The kind goes through QuoteText even when it is Nothing. The Nothing result is then
        ' concatenated as empty text, giving pmuPageKInd = ''.
        tmpSql &= " Where pmuPageKInd = '" & QuoteText(parKind) & "' "
        If parAgentNo <> Nothing Then
            tmpSql = tmpSql & " And BM.ageAgentNo = '" & QuoteText(parAgentNo) & "' "
        End If

        If parYear <> 0 Then
            tmpSql &= " And pmuPageYear  = " & parYear & " "
        End If
        If parPageNo <> Nothing Then
            tmpSql &= " And pmuPageNo='" & QuoteText(parPageNo) & "' "
        End If
        If parPageName <> Nothing Then
            tmpSql &= " And pmuPageName Like '" & QuoteText(parPageName) & "%' "
        End If
        ' Testing against "" gives the same result as the '<> Nothing' tests elsewhere in this
        ' class.
        If parWhereTxt <> "" Then
            tmpSql &= parWhereTxt
        End If
        tmpSql &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1 "
        End If
        Return tmpSql
    End Function
    ''' <summary>  
    ''' 取得單位名稱SQL  
    ''' </summary>  
    ''' <param name="parField">選擇欄位</param>  
    ''' <param name="parAgentNo">序號</param>  
    ''' <param name="parDate">時間</param>  
    ''' <param name="parWhereTxt">其他條件</param>  
    ''' <param name="parOrderTxt">排序</param>  
    ''' <returns></returns>  
    ''' <remarks></remarks>  
    Public Shared Function GetebgAgentSql(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parAgentNo As String = Nothing, _
                                           Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As String
        ' The SELECT list is fixed here and includes the agent's accounting database columns. The
        ' only filters are agent number, a month period and extra where text.
        Dim tmpSql As String = "  SELECT ageAgentNo, ageAgentName, ageAgentTel, ageAgentAddr, ageAgentAdm " & _
                    " , ageAgentType, ageCityName, ageMarkName, ageSysName, ageSysKind " & _
                    " , ageAccAdmName, ageUserName, ageUserTel, ageUserEmail, ageAgentOrderNo " & _
                    " , ageCreateDate, ageStopFlag, ageStopDate,ageAccDBName, ageAccDBUserID, ageAccDBPass, ageAccDBIP " & _
                    " FROM ebsAgent  Where 1=1 "
        Dim parEndTime As String, parStartTime As String
        If parAgentNo <> Nothing Then
            tmpSql = tmpSql & " And ageAgentNo ='" & QuoteText(parAgentNo) & "'  "
        End If

        ' Same month window as GetTeamSql: the date is parsed with CDate and widened to its
        ' calendar month. '2023/11/5' gives '2023/11/1' for the stop-date test and '2023/11/30'
        ' for the create-date test.
        If parDate <> Nothing Then
            parEndTime = CDate(parDate).Year & "/" & CDate(parDate).Month & "/1"
            parStartTime = CDate(parDate).Year & "/" & CDate(parDate).Month & "/" & Date.DaysInMonth(CDate(parDate).Year, CDate(parDate).Month)
            tmpSql = tmpSql & " AND (ISNULL( ageCreateDate,'')<='" & parStartTime & "' AND" & _
                                 " ( ISNULL(ageStopFlag,'')<>'1' OR ageStopDate>'" & parEndTime & "')) "
        End If

        If parWhereTxt <> Nothing Then
            tmpSql &= parWhereTxt
        End If

        ' Without order text the rows are sorted by the first column, the agent number.
        tmpSql &= " Order By   "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= " 1  "
        End If
        Return tmpSql
    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' literal, turning a'b into a''b.
    ''' Nothing is returned as it is, and the &amp; operator then concatenates it as empty text.
    ''' </summary>
    Private Shared Function QuoteText(parValue As String) As String
        If parValue Is Nothing Then
            Return parValue
        End If
        Return parValue.Replace("'", "''")
    End Function

End Class
