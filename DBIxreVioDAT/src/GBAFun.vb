' Builds the SQL that stages payment-visa rows in GBA_tagtmbudgetdetail, and turns the staged rows
' into tab-separated text lines. getSQL returns a two-statement batch. It totals matched rows into
' a temp table, then inserts one detail row per master account line, tagged with a process date
' and number. GetGBATmpTableSql and GetGBATmpTableDT read the staged rows back for one process
' key, aggregated per entry and account. GetTranData walks them in MyKey order and calls the
' TranXX formatters to fill seven text blocks, fetching GH deduction rows through GetGHDT whenever
' the import record changes. Option Strict Off is what lets the formatters assign Object-typed
' DataRow values straight to strings.
Option Strict Off
Option Explicit On

Imports ToolsFun
Imports ToolsFun.StrFun
Imports SqlDbHelper

''' <summary>
''' Every member is Public Shared, so nothing is kept between calls; each method works only from its
''' arguments and the database.
''' </summary>
Public Class GBAFun


    Public Shared Function GetGBATmpTableSql(ByVal parAcvTranBNo As String _
            , Optional ByVal parYear As Integer = 0 _
            , Optional ByVal parGroupFlag As String = "0") As String


        Dim Sql As String

        Sql = " SELECT DISTINCT "
        ' MyKey joins fiscal year, entry number, account type and group number with '-', e.g. 113,
        ' 5, 1 and 7 give '113-5-1-7'. GetTranData treats a change in this value as a new entry,
        ' and ORDER BY 1 sorts on it. Because it is text, the order is by character, so '113-10-…'
        ' sorts before '113-9-…'.
        Sql = Sql & "     Max( convert(varchar, gf_fiscalyear) " _
                & vbCrLf & " + '-' + convert(varchar, ge_entryno) " _
                & vbCrLf & " + '-' + convert(varchar, gf_accounttype)  " _
                & vbCrLf & " + '-' + convert(varchar, actGroupNo) " _
                & vbCrLf & " ) As MyKey "
        ' For account 211400 the object number keeps its first two characters plus '00', e.g.
        ' '5103' becomes '5100'; shorter values and other accounts pass through. GROUP BY uses the
        ' raw gf_objectno, so raw codes that map to the same output stay separate rows. Tabs are
        ' removed from both summaries, which keeps them from adding fields to the tab-separated
        ' lines built later.
        Sql = Sql & vbCrLf _
                & " , gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " _
                & vbCrLf & " , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " _
                & vbCrLf & " , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, " _
                & "(Case When gf_accountno='211400' And len(gf_objectno)>=2 then Left(gf_objectno,2) +'00' Else  gf_objectno End) As gf_objectno" _
                & " " _
                & " , MIN(gf_customeruniversalno) AS gf_customeruniversalno " _
                & vbCrLf & " , RTrim(Replace(MAX(gf_summarization),Char(9),'')) AS gf_summarization, SUM(gf_amount) AS gf_amount " _
                & vbCrLf & " , MAX(gh_deducyear) AS gh_deducyear, MAX(gh_deducvoucherno) AS gh_deducvoucherno " _
                & vbCrLf & " , MAX(gh_deducamt) AS gh_deducamt, ge_entryno " _
                & vbCrLf & " , MAX(ge_entrydate) AS ge_entrydate, Max(ge_amount) AS ge_amount, RTrim(Replace(MAX(ge_summarization),Char(9),'')) As ge_summarization " _
                & vbCrLf & " , trnTranKind "
        ' With flag "1" these voucher key columns are selected bare, so they must also appear in
        ' the matching GROUP BY block further down. The two blocks have to list the same columns
        ' or SQL Server rejects the query.
        If parGroupFlag = "1" Then
            Sql = Sql & " , acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, " _
                & " acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1"
        Else
            ' Without the flag only acmNo1, acpPayNo and acpPayNo1 come back, each as a MAX over
            ' the group, and the other voucher keys are not in the result.
            Sql = Sql & " , Max(acmNo1) As acmNo1, Max(acpPayNo) As acpPayNo " _
                    & vbCrLf & " , Max(acpPayNo1) As acpPayNo1 " _
                    & vbCrLf
        End If
        ' Looks up a plan name in codPlanCode for the row's budget year. The plan's alias must be
        ' a prefix of gf_budgetno and its second alias must equal gf_subprojectno. NULLIF(...) IS
        ' NOT NULL skips plans with an empty or null alias, and TOP 1 with ORDER BY plnPlanCode
        ' DESC picks the highest matching code.
        Sql = Sql _
                & ", (SELECT TOP 1 plnPlanName FROM codPlanCode PN " _
                & vbCrLf & " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " _
                & vbCrLf & " AND gf_budgetno LIKE PN.plnAliasNo + '%' AND gf_subprojectno = PN.plnAliasNo1 " _
                & vbCrLf & " ORDER BY   PN.plnPlanCode DESC)  AS plnPlanName " _
                & vbCrLf
        ' WorkPlanName needs an exact alias match and a plan whose level range covers 3. The range
        ' runs from plnLevel to plnLevelEnd, or is just plnLevel when the end is null. The name is
        ' prefixed with the alias and a '-'.
        Sql = Sql _
                & ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') + '-' + plnPlanName FROM codPlanCode PN " _
                & vbCrLf & " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " _
                & vbCrLf & " AND gf_budgetno = PN.plnAliasNo  And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel) " _
                & vbCrLf & " ORDER BY   PN.plnPlanCode DESC)  AS WorkPlanName " _
                & vbCrLf
        ' SubPlanName uses the same prefix and second-alias match as plnPlanName, restricted to
        ' plans whose level range covers 4, and prefixed with plnAliasNo1.
        Sql = Sql _
                & ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') + '-' + plnPlanName FROM codPlanCode PN " _
                & vbCrLf & " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " _
                & vbCrLf & " AND gf_budgetno LIKE PN.plnAliasNo + '%' AND gf_subprojectno = PN.plnAliasNo1 " _
                & vbCrLf & " And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel) " _
                & vbCrLf & " ORDER BY   PN.plnPlanCode DESC)  AS SubPlanName " _
                & vbCrLf
        ' The correlated subquery sees the table column gf_objectno, not the reshaped alias above,
        ' so the outlay name is looked up with the raw object number for the budget year.
        Sql = Sql _
                & ", (SELECT TOP 1 OD.oulOutlayCode +'-' + oulOutlayName FROM codOutlayCode OD " _
                & vbCrLf & " WHERE OD.codCodeVer = gf_budgetyear" _
                & " " _
                & " AND gf_objectno = OD.oulOutlayCode " _
                & vbCrLf & " ORDER BY   OD.oulOutlayCode DESC)  AS OulName " _
                & vbCrLf
        ' dptName takes the newest department record for the group's MAX work unit whose creation
        ' year minus 1911 is not greater than gf_fiscalyear. gf_customername is returned only when
        ' the plan found by a budget number prefix has plnAbatedKind greater than '0' as a string
        ' comparison; otherwise the column is NULL.
        Sql = Sql _
                & " , MAX(dbo.GBA_tagtmbudgetdetail.acmWorkUserNo) AS acmWorkUserNo " _
                & vbCrLf & " , (SELECT TOP 1 dptName FROM codDepartName DD WHERE (DD.dptCode = Max(acmWorkUnitNo)) " _
                & vbCrLf & " AND (YEAR(dptCreateDate) - 1911 <= gf_fiscalyear) Order By dptCreateDate Desc ) AS dptName " _
                & vbCrLf & " , MAX(dbo.GBA_tagtmbudgetdetail.acmWordNum) AS acmWordNum " _
                & vbCrLf & " , MAX(BO.orgName) AS orgName, MAX(AK.accKindName) AS accKindName " _
                & vbCrLf & " , (CASE WHEN  (SELECT TOP 1 C.plnAbatedKind FROM codPlanCode C " _
                & vbCrLf & " WHERE ISNULL(C.plnAliasNo, '') <> '' " _
                & vbCrLf & " AND C.codCodeVer = MAX(GBA_tagtmbudgetdetail.gf_budgetyear) " _
                & vbCrLf & " AND MAX(GBA_tagtmbudgetdetail.gf_budgetno) LIKE C.plnPlanCode + '%' " _
                & vbCrLf & " ORDER BY   C.plnPlanCode DESC) " _
                & vbCrLf & " > '0' " _
                & vbCrLf & " THEN MAX(dbo.GBA_tagtmbudgetdetail.gf_customername) ELSE NULL END)" _
                & " AS gf_customername " _
                & vbCrLf
        ' The two LEFT JOINs only add lookup names, so staged rows with no matching origin or kind
        ' code still appear, with null orgName or accKindName. WHERE 1=1 lets each optional filter
        ' below begin with AND.
        Sql = Sql _
                & " FROM GBA_tagtmbudgetdetail " _
                & vbCrLf & " LEFT OUTER JOIN codBgtOrigin BO ON BO.orgCode = dbo.GBA_tagtmbudgetdetail.gf_budgetsource " _
                & vbCrLf & " LEFT OUTER JOIN codAccKindName AK ON AK.accKind = dbo.GBA_tagtmbudgetdetail.gf_ordinaryid " _
                & vbCrLf & " WHERE  1=1 " _
                & vbCrLf
        ' The year filter is written only when parYear > 0, the same condition under which
        ' GetGBATmpTableDT adds @parYear.
        If parYear > 0 Then
            Sql = Sql & " And (gf_fiscalyear = @parYear ) " & vbCrLf
        End If

        ' parAcvTranBNo <> Nothing is a VB string comparison, so both Nothing and "" skip the
        ' filter and every process is returned. The match is the trimmed process date followed by
        ' the trimmed process number, e.g. '1130105' and '12' match '113010512'.
        If parAcvTranBNo <> Nothing Then
            Sql = Sql & "  AND LTrim(RTrim(gf_processdate)) + LTrim(RTrim(gf_processno)) = @parAcvTranBNo " & vbCrLf
        End If

        ' The correlated name subqueries may only use grouped columns or aggregates, which is why
        ' the columns they reference appear in this list.
        Sql = Sql & " GROUP BY  gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " _
                & vbCrLf & " , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " _
                & vbCrLf & " , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno " _
                & vbCrLf & " , ge_entryno, trnTranKind " _
                & vbCrLf

        ' This must mirror the flag "1" select list above column for column.
        If parGroupFlag = "1" Then
            Sql = Sql & " , acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, " _
                & " acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1"
        End If

        ' Groups whose summed amount is zero or negative are dropped, so pairs that net to 0
        ' produce no row and no output line.
        Sql = Sql _
                & " Having Sum(gf_amount) > 0 "

        ' Sorting on MyKey keeps the rows of one entry next to each other, and the change
        ' detection in GetTranData depends on that.
        Sql = Sql _
                & " Order By 1 "

        Return Sql
    End Function

    Public Shared Function GetGBATmpTableDT(ByVal parAcvTranBNo As String _
                                , Optional ByVal parYear As Integer = 0 _
                                , Optional ByVal parGroupFlag As String = "0") As DataTable

        Dim cmd As New SqlClient.SqlCommand
        Dim Conn As SqlClient.SqlConnection = NewConn(Nothing, Nothing)
        ' The connection is opened before the command runs and is closed and disposed in Finally,
        ' so it is released whether GetDbTable returns or throws.
        Conn.Open()
        With cmd
            .CommandType = CommandType.Text
            .CommandText = GetGBATmpTableSql(parAcvTranBNo, parYear, parGroupFlag)
            .Connection = Conn

            With .Parameters

                If parYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parYear", parYear))
                End If

                .Add(New SqlClient.SqlParameter("@parAcvTranBNo", parAcvTranBNo))

            End With

            Dim Dt As DataTable

            ' Any exception from GetDbTable leaves through the Catch after the Finally cleanup has
            ' run, so the Return is reached only on success.
            Try
                Dt = GetDbTable(cmd, Nothing, Nothing, -1)
            Catch myex As Exception
                Throw myex
            Finally
                ' Inside the With block, .Dispose() disposes the command itself.
                .Dispose()
                Conn.Close()
                Conn.Dispose()
            End Try

            Return Dt

        End With
    End Function

    ''' <summary>
    ''' Builds the deduction query. It keeps rows with a non-blank gh_deducvoucherno and gf_dcid
    ''' '2', summed per account, budget coordinates and deduction voucher. Unlike GetGBATmpTableSql
    ''' it writes filter values into the text: the year and import record as integers, and the
    ''' process key as a quoted literal with single quotes doubled. That is why GetGHDT passes no
    ''' parameters.
    ''' </summary>
    Public Shared Function GetGHSql(ByVal parAcvTranBNo As String _
                    , Optional ByVal parYear As Integer = 0 _
                    , Optional ByVal parImportRecNo As Integer = 0) As String

        Dim Sql As String

        Sql = " SELECT DISTINCT     gf_fiscalyear, gf_accounttype, gf_importrecno, gf_accountno " _
                & " " _
                & ", gf_dcid, gf_fiscalyear, gf_budgetyear, gf_budgetsource, gf_ordinaryid" _
                & ", gf_budgetno  , gf_subprojectno, gf_objectno, gh_deducyear, gh_deducvoucherno, " _
                & " Sum( gh_deducamt) As gh_deducamt " _
                & " FROM GBA_tagtmbudgetdetail " _
                & vbCrLf & " Where IsNull(RTrim(gh_deducvoucherno),'') <>''  "

        ' A year or import record number of zero or less adds no filter, so that condition then
        ' spans all years or all records.
        If parYear > 0 Then
            Sql = Sql & " And (gf_fiscalyear =" & parYear & ") " & vbCrLf
        End If

        If parAcvTranBNo <> Nothing Then
            Sql = Sql & "  AND LTrim(RTrim(gf_processdate)) + LTrim(RTrim(gf_processno)) ='" & Replace(parAcvTranBNo, "'", "''") & "'" & vbCrLf
        End If

        If parImportRecNo > 0 Then
            Sql = Sql & " And gf_importrecno =" & parImportRecNo & vbCrLf
        End If

        ' Only dcid '2' rows are summed, so for every row this query returns, TranGH writes '2' in
        ' its dcid field.
        Sql = Sql & " And  gf_dcid='2' " _
                & " "

        Sql = Sql _
                & " Group By     gf_fiscalyear, gf_accounttype, gf_importrecno, gf_accountno " _
                & " " _
                & ", gf_dcid, gf_fiscalyear, gf_budgetyear, gf_budgetsource, gf_ordinaryid" _
                & ", gf_budgetno  , gf_subprojectno, gf_objectno, gh_deducyear, gh_deducvoucherno "

        ' Ordering by import record number keeps the GH lines in the sequence of the record
        ' numbers.
        Sql = Sql _
                & " Order By gf_importrecno "

        Return Sql

    End Function

    ''' <summary>
    ''' Runs GetGHSql through the five-argument GetDbTable overload with a plain SQL string; no
    ''' command object or parameters are involved.
    ''' </summary>
    Public Shared Function GetGHDT(ByVal parAcvTranBNo As String _
                    , Optional ByVal parYear As Integer = 0 _
                    , Optional ByVal parImportRecNo As Integer = 0) As DataTable

        Dim Sql As String = GetGHSql(parAcvTranBNo, parYear, parImportRecNo)
        Return GetDbTable(Sql, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary>
    ''' Reads the staged rows for one process key, using the default year and group flag, and builds
    ''' all seven text blocks in one pass. Each block is the concatenation of lines from one TranXX
    ''' formatter. A block that never receives a line stays Nothing in the returned list.
    ''' </summary>
    Public Shared Function GetTranData(ByVal parAcvTranBNo As String) As SortedList
        Dim TmpDT As DataTable = GetGBATmpTableDT(parAcvTranBNo)

        ' The accumulators start as Nothing. VB string concatenation treats Nothing as empty, so
        ' the first & simply yields the first line.
        Dim GeCont As String
        Dim GFCont As String
        Dim GGCont As String
        Dim GHCont As String
        Dim GICont As String
        Dim GJCont As String
        Dim GKCont As String

        ' keycode holds the MyKey of the last row that started an entry; LastImportRecNo holds the
        ' last import record whose GH rows were fetched.
        Dim keycode As String = ""
        Dim LastImportRecNo As Integer = 0

        For cnt As Integer = 0 To TmpDT.Rows.Count - 1
            ' GE, GJ and GK lines are written once per distinct MyKey rather than once per row.
            ' Because the query sorts by MyKey, keys A, A, B give two GE lines. The & "" turns a
            ' DBNull key into an empty string for the comparison.
            If keycode <> TmpDT.Rows(cnt)("MyKey") & "" Then
                keycode = TmpDT.Rows(cnt)("MyKey")
                GeCont = GeCont & TranGE(TmpDT.Rows(cnt))
                GJCont = GJCont & TranGJ(TmpDT.Rows(cnt))
                GKCont = GKCont & TranGK(TmpDT.Rows(cnt))
            End If
            ' A trnTranKind of '0' sends the row to GF and may trigger GH. Every other value,
            ' including blank or null, sends it to GG and possibly GI.
            If Trim(TmpDT.Rows(cnt)("trnTranKind") & "") = "0" Then
                GFCont = GFCont & TranGF(TmpDT.Rows(cnt))
                ' Insert H
                If LastImportRecNo <> Val(TmpDT.Rows(cnt)("gf_importrecno") & "") Then
                    LastImportRecNo = CInt(Val(TmpDT.Rows(cnt)("gf_importrecno") & ""))
                    ' The GH query uses the same process key plus this row's fiscal year and
                    ' import record number.
                    Dim GhDT As DataTable = GetGHDT(parAcvTranBNo _
                   , CInt(Val(TmpDT.Rows(cnt)("gf_fiscalyear") & "")) _
                   , CInt(Val(TmpDT.Rows(cnt)("gf_importrecno") & "")))

                    For RCnt As Integer = 0 To GhDT.Rows.Count - 1
                        GHCont = GHCont & TranGH(GhDT.Rows(RCnt))
                    Next
                End If

            Else

                ' A GG line is written for every grouped row with a non-'0' tran kind, not once
                ' per entry.
                GGCont = GGCont & TranGG(TmpDT.Rows(cnt))

                ' A GI line is added only when the row carries a deduction voucher number that is
                ' not blank after trimming.
                If Trim(TmpDT.Rows(cnt)("gh_deducvoucherno") & "") <> "" Then
                    GICont = GICont & TranGI(TmpDT.Rows(cnt))
                End If

            End If

        Next

        ' All seven keys are always added, so callers can index the list without checking for
        ' missing keys. SortedList orders them by key, not by the order of the Add calls.
        Dim RetValSL As SortedList = New SortedList
        RetValSL.Add("GE", GeCont)
        RetValSL.Add("GF", GFCont)
        RetValSL.Add("GH", GHCont)
        RetValSL.Add("GG", GGCont)
        RetValSL.Add("GI", GICont)
        RetValSL.Add("GJ", GJCont)
        RetValSL.Add("GK", GKCont)

        Return RetValSL

    End Function

    ''' <summary>
    ''' Writes one GE line from the fiscal year, account type, import record, process date, entry
    ''' number, entry amount and entry summary, separated by tabs. The summary is cut with Left to
    ''' the length GetLineCnt returns for 115 and 1.
    ''' </summary>
    Public Shared Function TranGE(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & Row("gf_processdate")
        RetStr = RetStr & vbTab & Row("ge_entryno")
        RetStr = RetStr & vbTab & GetDef(Row("ge_amount"), 0)
        RetStr = RetStr & vbTab & Left(GetDef(Row("ge_summarization"), Nothing), GetLineCnt(GetDef(Row("ge_summarization"), Nothing), 115, 1))
        ' The final bare tab leaves an empty last field before the CRLF.
        RetStr = RetStr & vbTab

        Return RetStr & vbCrLf
    End Function

    ''' <summary>
    ''' Writes one GF line. dcid and ordinaryid are reduced to two values: exactly "2" stays "2" and
    ''' anything else, including null, becomes "1". GetDef is given the fiscal year as the fallback
    ''' for the budget year and "10" for the budget source.
    ''' </summary>
    Public Shared Function TranGF(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & Row("gf_accountno")
        If GetDef(Row("gf_dcid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If

        RetStr = RetStr & vbTab & GetDef(Row("gf_budgetyear"), Row("gf_fiscalyear"))
        RetStr = RetStr & vbTab & GetDef(Row("gf_budgetsource"), "10")
        ' The budget number is padded with zeros and cut to 11 characters. 'ABC123' becomes
        ' 'ABC12300000', and a 13-character value loses its last two characters.
        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_budgetno"), Nothing) & "00000000000", 11)
        If GetDef(Row("gf_ordinaryid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If
        ' Only the first two characters of the trimmed sub-project number are kept here, while
        ' TranGH keeps up to ten.
        RetStr = RetStr & vbTab & Left(Trim(Row("gf_subprojectno") & ""), 2)
        ' Object numbers shorter than four characters are padded with zeros to four, e.g. '51'
        ' becomes '5100'. Longer values pass through GetDef uncut. IIf evaluates both branches, so
        ' both expressions run for every row.
        RetStr = RetStr & vbTab & IIf(Len(Trim(Row("gf_objectno") & "")) < 4 _
                                      , Left(Trim(Row("gf_objectno") & "") & "0000", 4) _
                                      , GetDef(Row("gf_objectno"), Nothing))
        ' These three bare tabs leave three empty fields between the object number and the
        ' summary.
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        ' GF and GG cut summaries with a GetLineCnt limit of 120, while GE uses 115.
        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_summarization"), Nothing), GetLineCnt(GetDef(Row("gf_summarization"), Nothing), 120, 1))
        RetStr = RetStr & vbTab & GetDef(Row("gf_amount"), 0)

        Return RetStr & vbCrLf

    End Function

    ''' <summary>
    ''' Writes one GH line from a GetGHDT row. The leading fields follow TranGF's rules, then come
    ''' two empty fields, the deduction year, the voucher number and the summed deduction amount.
    ''' </summary>
    Public Shared Function TranGH(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & Row("gf_accountno")
        If GetDef(Row("gf_dcid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If

        RetStr = RetStr & vbTab & GetDef(Row("gf_budgetyear"), Row("gf_fiscalyear"))
        RetStr = RetStr & vbTab & GetDef(Row("gf_budgetsource"), "10")
        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_budgetno"), Nothing) & "00000000000", 11)
        If GetDef(Row("gf_ordinaryid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If
        ' The sub-project number is trimmed, cut to ten characters and trimmed again, so spaces
        ' inside the first ten that end up trailing are also removed.
        RetStr = RetStr & vbTab & Trim(Left(Trim(Row("gf_subprojectno") & ""), 10))
        RetStr = RetStr & vbTab & IIf(Len(Trim(Row("gf_objectno") & "")) < 4 _
                                      , Left(Trim(Row("gf_objectno") & "") & "0000", 4) _
                                      , GetDef(Row("gf_objectno"), Nothing))
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & Row("gh_deducyear")
        RetStr = RetStr & vbTab & GetDef(Row("gh_deducvoucherno"), Nothing)
        RetStr = RetStr & vbTab & GetDef(Row("gh_deducamt"), 0)

        Return RetStr & vbCrLf
    End Function

    ''' <summary>
    ''' Writes one GG line: the key fields, the reduced dcid, the first ten characters of the budget
    ''' number, two empty fields, the summary and the amount. Unlike GF, it has no budget year,
    ''' source, kind, sub-project or object fields.
    ''' </summary>
    Public Shared Function TranGG(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & Row("gf_accountno")
        If GetDef(Row("gf_dcid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If

        ' The budget number is not padded here, so a value shorter than ten characters stays
        ' short.
        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_budgetno"), Nothing), 10)

        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_summarization"), Nothing), GetLineCnt(GetDef(Row("gf_summarization"), Nothing), 120, 1))
        RetStr = RetStr & vbTab & GetDef(Row("gf_amount"), 0)

        Return RetStr & vbCrLf

    End Function

    ''' <summary>
    ''' Writes one GI line from the same staged row as GG. It puts the first ten characters of the
    ''' sub-project number where GG has the budget number, followed by the deduction year, voucher
    ''' and amount.
    ''' </summary>
    Public Shared Function TranGI(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & Row("gf_accountno")
        If GetDef(Row("gf_dcid"), Nothing) = "2" Then
            RetStr = RetStr & vbTab & "2"
        Else
            RetStr = RetStr & vbTab & "1"
        End If

        RetStr = RetStr & vbTab & Left(GetDef(Row("gf_subprojectno"), Nothing), 10)
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & Row("gh_deducyear")
        RetStr = RetStr & vbTab & GetDef(Row("gh_deducvoucherno"), Nothing)
        RetStr = RetStr & vbTab & GetDef(Row("gh_deducamt"), 0)

        Return RetStr & vbCrLf
    End Function

    ''' <summary>
    ''' Takes only the fiscal year, account type and import record from the row, followed by the
    ''' literal "1" and five empty fields.
    ''' </summary>
    Public Shared Function TranGJ(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & "1"
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab

        Return RetStr & vbCrLf
    End Function

    ''' <summary>
    ''' Takes the row's key fields, the literal "1" and fixed literal fields. The entry amount lands
    ''' in the eleventh tab-separated field and "0" in the thirteenth, followed by two empty fields.
    ''' </summary>
    Public Shared Function TranGK(ByVal Row As DataRow) As String
        Dim RetStr As String

        RetStr = Row("gf_fiscalyear")
        RetStr = RetStr & vbTab & Row("gf_accounttype")
        RetStr = RetStr & vbTab & Row("gf_importrecno")
        RetStr = RetStr & vbTab & "1"
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & "?"
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & GetDef(Row("ge_amount"), 0)
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab & "0"
        RetStr = RetStr & vbTab
        RetStr = RetStr & vbTab

        Return RetStr & vbCrLf
    End Function

    Public Shared Function getSQL(ByVal ProcessDate As String, ByVal ProcessNo As String _
                    , Optional ByVal TranDate As String = "", Optional ByVal UpdUserNo As String = "" _
                    , Optional ByVal AgenNo As String = "5705", Optional ByVal AgenType As String = "C" _
                    , Optional ByVal parLastYearVoucher As Boolean = False)
        Dim Sql As String

        Sql = ""
        ' First branch: primary visa rows from ActPayVisa. When the payment has no group number,
        ' acpGroupNo becomes '_' + word number + pay number + '-0'; word 'W12' with pay number 7
        ' gives '_W127-0'.
        Sql = Sql & " SELECT PV.acmYear,ISNULL(Convert(varChar(20),P.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P.acpPayNo)+'-0') AS acpGroupNo " & vbCrLf
        ' ActPayVisaGBA (PVB) values win over ActPayVisa through ISNULL. A matched override row
        ' therefore replaces the prepay flag, budget year, source, kind, plan code and outlay
        ' code.
        Sql = Sql & ",ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag, P.acpMemo,P.acpPayCnt" & vbCrLf
        Sql = Sql & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Sql = Sql & ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        ' acmPayName prefers the actMain2 name when acmNo2 is set, then the actMain1 name when
        ' acmNo is set, and finally ActMain's own name.
        Sql = Sql & ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (" _
                & "SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        Sql = Sql & "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (" _
                & "SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' Here trnExchKind is the effective prepay flag, defaulting to '0'; the second and third
        ' branches hard-code '2' and '3'.
        Sql = Sql & ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0')  As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' Every candidate plnPlanCode is a prefix of the same plan code, so ORDER BY plnPlanCode
        ' DESC picks the longest. With codes '12' and '1203' both prefixing '120305', '1203' is
        ' chosen.
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf
        ' GBAFlag is 1 when an override row was joined and 0 otherwise.
        Sql = Sql & ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf

        ' In this branch the Prv_ columns equal the plain ones. In the later branches they carry
        ' the original visa's values, which the insert uses for account 211400.
        Sql = Sql & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS Prv_acvOutlayCode" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf

        Sql = Sql & " , trnBgtKind "

        Sql = Sql & ", P.acpSubMemo " & vbCrLf
        ' The join condition also does the filtering: the visa must be in @acmYear, have an empty
        ' or null acvExchNo, and have a pay year equal to its own year.
        Sql = Sql & " FROM ActPayVisa PV" _
                & " Join ActPay P ON PV.acmYear=@acmYear And NULLIF(PV.acvExchNo,'') IS  NULL" _
                & " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear " _
                & "And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo " _
                & "And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        Sql = Sql & " LEFT OUTER JOIN" & vbCrLf
        Sql = Sql & " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNoPrv=PV.acmNoPrv And PVB.acvNo=PV.acvNo" & vbCrLf
        Sql = Sql & " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        Sql = Sql & " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        Sql = Sql & " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        Sql = Sql & " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        ' GBA_ActTran supplies the account type, entry number, dcid and tran kind. A rule matches
        ' when its plan code is a prefix of the effective plan code and each kind filter is blank
        ' or equals the row's value. A visa matching several rules yields several rows.
        Sql = Sql & " JOIN GBA_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=IsNull(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag), '0'))" & vbCrLf
        Sql = Sql & " WHERE ISNULL(PV.acvTranBNo,'')=@AcvTranBNo" & vbCrLf
        ' UNION ALL keeps duplicates, so identical rows from different branches are never merged.
        Sql = Sql & " UNION ALL " & vbCrLf

        ' Second branch: secondary visa rows from ActPayVisa1, joined back to their original
        ' ActPayVisa row. Values fall back from PV1B to PV1 to PV, and the group suffix uses
        ' acpPayNo1 instead of '0'.
        Sql = Sql & " SELECT PV1.acmYear,ISNULL(Convert(varchar(20),P1.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo " & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag, ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' Prv_acvExchNo carries the original visa's exchange number, which the insert later writes
        ' as the deduction voucher number.
        Sql = Sql & ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        Sql = Sql & "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        Sql = Sql & ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf
        Sql = Sql & ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf

        Sql = Sql & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS Prv_acvOutlayCode" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf

        Sql = Sql & " , trnBgtKind "

        Sql = Sql & ", IsNull(P1.acpSubMemo, P.acpSubMemo) As acpSubMemo " & vbCrLf

        ' The secondary payment's year must equal acpPayYear1, or acpPayYear when acpPayYear1 is
        ' null.
        Sql = Sql & " FROM ActPayVisa1 PV1" _
                & " Join ActPay1 P1 ON PV1.acmYear=@acmYear And NULLIF(PV1.acvExchNo,'') IS  NULL" _
                & " And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear) " _
                & " AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo " _
                & "And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        Sql = Sql & " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        Sql = Sql & " LEFT OUTER JOIN" & vbCrLf
        Sql = Sql & " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        Sql = Sql & " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        Sql = Sql & " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        Sql = Sql & " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        Sql = Sql & " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        Sql = Sql & " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo ) "
        ' The parenthesised join attaches the original visa and its payment. Their prepay flag,
        ' memo, kind and Prv_ values feed this branch.
        Sql = Sql & " JOIN (ActPayVisa PV Join ActPay P ON PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        Sql = Sql & "   ON PV1.acmYear=PV.acmYear And  PV1.acmNo= PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf

        Sql = Sql & " LEFT OUTER JOIN" & vbCrLf
        Sql = Sql & " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        Sql = Sql & " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        Sql = Sql & " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        Sql = Sql & " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf

        ' Rules are matched with exchange kind '2' here, whatever the row's prepay flag is.
        Sql = Sql & " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        Sql = Sql & " WHERE ISNULL(PV1.acvTranBNo,'')=@AcvTranBNo" & vbCrLf
        Sql = Sql & " UNION ALL " & vbCrLf

        ' Third branch: the same secondary rows again, but with acvAdjustMoney as the amount and
        ' exchange kind '3'. A secondary row with a non-zero adjustment therefore appears in both
        ' the second and the third branch.
        Sql = Sql & " SELECT PV1.acmYear,ISNULL(Convert(varChar(20),P1.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        Sql = Sql & ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvAdjustMoney As acvMoney,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        Sql = Sql & "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        Sql = Sql & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        Sql = Sql & ",'3' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf
        Sql = Sql & ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf

        Sql = Sql & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf
        Sql = Sql & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS Prv_acvOutlayCode" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf
        Sql = Sql & ",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf

        Sql = Sql & " , trnBgtKind "

        Sql = Sql & ", IsNull(P1.acpSubMemo, P.acpSubMemo) As acpSubMemo " & vbCrLf

        Sql = Sql & " FROM ActPayVisa1 PV1" _
                & " Join ActPay1 P1 ON PV1.acmYear=@acmYear And NULLIF(PV1.acvExchNo,'') IS  NULL" _
                & " And P1.acmYear=IsNull(P1.acpPayYear1,P1.acpPayYear)" _
                & " AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo " _
                & "And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        Sql = Sql & " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        ' Zero adjustments are excluded, so this branch contributes rows only where an adjustment
        ' amount exists.
        Sql = Sql & " And PV1.acvAdjustMoney <>0 " & vbCrLf
        Sql = Sql & " LEFT OUTER JOIN" & vbCrLf
        Sql = Sql & " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        Sql = Sql & " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        Sql = Sql & " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        Sql = Sql & " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        Sql = Sql & " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        Sql = Sql & " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) "
        Sql = Sql & " JOIN (ActPayVisa PV Join ActPay P ON  PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        Sql = Sql & "   ON PV1.acmYear=PV.acmYear And  PV1.acmNo = PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        Sql = Sql & " LEFT OUTER JOIN" & vbCrLf
        ' This override join compares acmNo with IsNull fallbacks on both sides, unlike the
        ' acmNoPrv equality used in the first branch.
        Sql = Sql & " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPRv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        Sql = Sql & " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        Sql = Sql & " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        Sql = Sql & " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        Sql = Sql & " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='3') " & vbCrLf
        Sql = Sql & " WHERE ISNULL(PV1.acvTranBNo,'')=@AcvTranBNo" & vbCrLf

        ' The three branches become derived table E, joined to agtcglmasteracc (gb) on account
        ' type and entry number. This FROM fragment is reused by both statements below, so totals
        ' and details start from the same joined rows.
        Sql = " FROM agtcglmasteracc gb JOIN (" & vbCrLf & Sql & " ) E " & vbCrLf _
            & " ON gb.gb_accounttype=E.trnAccountType AND gb.gb_entryno=E.trnEntryNo " & vbCrLf

        Dim ResultSql As String

        ' SELECT INTO creates #TmpGBA_Main with one row per year, entry, account type and group
        ' number. IDENTITY numbers those rows from 1, and that number becomes gf_importrecno. The
        ' join adds a dcid match: the master line's dcid must equal the rule's, or be 1 when the
        ' rule's dcid is 0.
        ResultSql = "SELECT IDENTITY(int, 1,1) AS importrecno,acmYear AS fiscalyear" & vbCrLf _
                    & ",GETDATE() AS upddatetime,gb_accounttype AS accounttype" & vbCrLf _
                    & ",gb_entryno AS entryno,SUM((CASE WHEN (gb.gb_dcid=trnDcId or (trnDcId=0 And gb.gb_dcid=1)) THEN acvMoney END)) AS ge_amount,RTrim(replace(MAX(acpMemo),char(9),'')) AS ge_summarization,SUM(acpPayCnt) AS receptcnt" & vbCrLf _
                    & ",acpGroupNo As actGroupNo" & vbCrLf _
                    & " INTO #TmpGBA_Main " & vbCrLf _
                    & Sql _
                    & " AND (gb.gb_dcid=trnDcId or (trnDcId=0 And gb.gb_dcid=1)) " & vbCrLf _
                    & " WHERE gb_autodetailid<>'2'" & vbCrLf _
                    & " GROUP BY acmYear,gb_entryno,gb_accounttype,acpGroupNo; " _
                    & vbCrLf & vbCrLf

        ' The column list must line up position by position with the SELECT that follows.
        ResultSql = ResultSql & "INSERT INTO GBA_tagtmbudgetdetail(gf_fiscalyear, gf_agenno, gf_agentype" & _
                    ", gf_accounttype" & _
                    ", gf_processdate, " & _
                        "gf_processno, gf_importrecno, gf_accountno, gf_dcid, " & _
                      " gf_budgetyear,gf_budgetsource, gf_budgetno, gf_ordinaryid" & _
                      ", gf_subprojectno, gf_objectno, " & _
                        "gf_customeruniversalno, gf_customername," & _
                          "gf_expanlno, gf_summarization" & _
                          ",gf_amount," & _
                         "gf_upduserno, gf_upddatetime" & _
                             ",gh_deducyear,gh_deducvoucherno,gh_deducamt" & _
                             ",ge_entrydate,ge_entryno,ge_amount,ge_summarization,ge_receptcnt" & _
                             ",trnTranKind,trnExchKind,actGroupNo,GBAFlag" & _
                             ",acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo" & _
                             ",acpPayNo1,acvSubNo1" & _
                             ", acmWordNum, acmWorkUnitNo, acmWorkUserNo " & _
                           ") " & vbCrLf
        ' The detail insert has no dcid match in its join, so every master line of a matched entry
        ' gets a row. Budget columns are filled only when the line's dcid equals the rule's or the
        ' rule's dcid is 0; other lines get NULL. Account 211400 takes the Prv_ values of the
        ' original visa.
        ResultSql = ResultSql & "SELECT fiscalyear,'" & Replace(AgenNo, "'", "''") & "' AS agenno,'" & Replace(AgenType, "'", "''") & "' AS agentype,accounttype,@Processdate AS processdate" & vbCrLf _
                                & ",@ProcessNo AS processno,importrecno,gb_accountno AS accountno,gb_dcid AS dcid" _
                                & ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN Prv_acvOutlayYear ELSE acvOutlayYear END) END) AS budgetyear"
        ' With parLastYearVoucher the budget source is used as selected. Otherwise a trnBgtKind of
        ' '1' forces '90'.
        If parLastYearVoucher = True Then
            ResultSql = ResultSql & " ,(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN Prv_acvBgtSourceCode ELSE acvBgtSourceCode END)  END) AS budgetsource" & vbCrLf
        Else
            ResultSql = ResultSql & " , ( Case When IsNull(trnBgtKind,'0')='1' Then '90' Else   (CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN Prv_acvBgtSourceCode ELSE acvBgtSourceCode END)  END) End ) AS budgetsource" & vbCrLf
        End If
        ' The budget number prefers the plan alias over the raw plan code. For accounts 211400 and
        ' 221400 the object number is the first two characters of the original outlay code.
        ResultSql = ResultSql & ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN ISNULL(Prv_plnAliasNo,Prv_acvPlanCode) ELSE ISNULL(plnAliasNo,acvPlanCode) END)  " _
                    & " END) AS budgetno,(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN Prv_acvAccKind ELSE acvAccKind END) END) AS ordinaryid" & vbCrLf _
                    & ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='211400' THEN Prv_plnAliasNo1 ELSE plnAliasNo1 END) END) AS subprojectno " & vbCrLf _
                    & ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (Case When gb_accountno='211400' Or gb_accountno='221400' Then Left( Prv_acvOutlayCode,2) Else acvOutlayCode End ) END) AS objectno" & vbCrLf
        ' customeruniversalno is always an empty string, and a null acvMoney is stored as 0.
        ResultSql = ResultSql & ",'' AS customeruniversalno,acmPayName AS customername,expanlno,RTrim(replace(acvMemo,char(9),'')) AS summarization, " _
                & "IsNull(acvMoney,0) AS amount" & vbCrLf
        ResultSql = ResultSql & ",'" & Replace(UpdUserNo, "'", "''") & "' AS upduserno,upddatetime" & vbCrLf
        ' Deduction columns are filled only on account 211400 lines that pass the dcid test. With
        ' parLastYearVoucher the year is the pay year. Otherwise it is the fiscal year, and a
        ' trnBgtKind of '1' on a secondary row, where acpPayNo1 is not null, forces the voucher
        ' number to '300001'.
        If parLastYearVoucher = True Then
            ResultSql = ResultSql & ",(CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acpPayYear END) AS gh_deducyear,(CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN Prv_acvExchNo END) AS deducvoucherno,(CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acvMoney END ) AS deducamt" & vbCrLf
        Else
            ResultSql = ResultSql & ", (CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN fiscalyear END) AS fiscalyear, ( Case When IsNull(trnBgtKind,'0')='1' And Not E.acpPayNo1 Is Null Then  '300001' Else  (CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN Prv_acvExchNo END) End ) AS deducvoucherno,(CASE WHEN gb_accountno='211400' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acvMoney END ) AS deducamt" & vbCrLf
        End If
        ' IIf only picks which parameter name goes into the text: @TranDate when TranDate was
        ' given, otherwise @Processdate.
        ResultSql = ResultSql & "," & IIf(TranDate = "", "@Processdate", "@TranDate") & " AS entrydate"
        ResultSql = ResultSql & ",entryno,ge_amount,ge_summarization,receptcnt" & vbCrLf _
                    & ",trnTranKind,trnExchKind,actGroupNo,GBAFlag" & vbCrLf _
                    & ",acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo" _
                    & ",acpPayNo1,acvSubNo1" & vbCrLf _
                    & ", acmWordNum, acmWorkUnitNo, acmWorkUserNo "
        ' Joining #TmpGBA_Main on year, entry, account type and group number copies each group's
        ' import record number, entry total, summary and receipt count onto every detail row of
        ' that group.
        ResultSql = ResultSql & Sql _
                    & " JOIN #TmpGBA_Main T ON T.fiscalyear=acmYear AND T.entryno=gb_entryno AND T.accounttype=gb_accounttype AND T.actGroupNo=acpGroupNo" & vbCrLf _
                    & " WHERE gb_autodetailid<>'2' " & vbCrLf

        Return ResultSql

    End Function
End Class
