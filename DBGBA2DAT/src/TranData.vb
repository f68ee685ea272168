' Reads the GBA2_tagtmbudgetdetail staging rows for one transfer number and reshapes them into the
' record sections GE, GF, GG, GH, GI, GJ, GK, G05 and G09, then renders any such table as XML.
' Each section has a private builder that returns SQL text. A matching public GetTran…DT method
' binds @parAcvWTranBNo, runs that SQL through DBSQLTool.GetDBTable with the caller's optional
' connection and transaction, and shortens the summarization text where the section has one. The
' GetTran…XML methods pass a table to TableToElem, which writes one results element holding a row
' element per record. GetGBATmpTableSql and GetGBATmpTableDT form a separate merged summary query
' that opens and closes its own connection.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports ToolsFun
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

''' <summary>
''' Every member is Shared and there are no fields, so nothing is kept between calls; each call
''' builds fresh SQL text and a fresh table.
''' </summary>
Public Class TranData
    '合併繳庫檔(收入)------------------------------------------------------
    Public Shared Function GetGBATmpTableSql( _
                                      ByVal parAcvTranBNo As String _
                                    , Optional ByVal parYear As Integer = 0 _
                                    , Optional ByVal parGroupFlag As String = "0" _
                                   ) As String

        Dim Result As String
        ' MyKey joins fiscal year, entry number, account type and actGroupNo with dashes, so 104,
        ' 5, 1 and 3 become '104-5-1-3'. Max picks the largest such string in a group. Because the
        ' final ORDER BY 1 sorts this varchar, '104-12-…' comes before '104-5-…'. The gf_objectno
        ' CASE rewrites object codes under account 211400 to their first two characters plus '00',
        ' so '2135' becomes '2100'. GROUP BY still uses the raw gf_objectno, so '2135' and '2140'
        ' remain separate rows that both show '2100'.
        Result = " SELECT DISTINCT " & _
                "     Max( convert(varchar, gf_fiscalyear) " & vbCrLf & _
                " + '-' + convert(varchar, ge_entryno) " & vbCrLf & _
                " + '-' + convert(varchar, gf_accounttype)  " & vbCrLf & _
                " + '-' + convert(varchar, actGroupNo) " & vbCrLf & _
                " ) As MyKey " & vbCrLf & _
                " , gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " & vbCrLf & _
                " , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " & vbCrLf & _
                " , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, " & _
                 "(Case When gf_accountno='211400' And len(gf_objectno)>=2 " & _
                      "then Left(gf_objectno,2) +'00' " & _
                      "Else  gf_objectno End) As gf_objectno " & _
                 " , MIN(gf_customeruniversalno) AS gf_customeruniversalno " & vbCrLf & _
                " , MAX(gf_summarization) AS gf_summarization, SUM(gf_amount) AS gf_amount " & vbCrLf & _
                " , MAX(gh_deducyear) AS gh_deducyear, MAX(gh_deducvoucherno) AS gh_deducvoucherno " & vbCrLf & _
                " , MAX(gh_deducamt) AS gh_deducamt, ge_entryno " & vbCrLf & _
                " , MAX(ge_entrydate) AS ge_entrydate, Max(ge_amount) AS ge_amount, max(ge_summarization) As ge_summarization " & vbCrLf & _
                " , trnTranKind "
        '--計畫名稱
        Result &= ", (SELECT TOP 1 plnPlanName FROM codPlanCode PN " & vbCrLf & _
                       " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " & vbCrLf & _
                       " AND gf_budgetno LIKE PN.plnAliasNo + '%' AND gf_subprojectno = PN.plnAliasNo1 " & vbCrLf & _
                       " ORDER BY   PN.plnPlanCode DESC) " & _
                       " AS plnPlanName " & vbCrLf
        ' Each plan lookup keeps only plan codes with a non-blank plnAliasNo whose code version
        ' equals gf_budgetyear, and takes the highest plnPlanCode when several match. The
        ' plnPlanName lookup above matches by budget-number prefix and subproject. WorkPlanName
        ' here needs an exact budget number and a level range covering 3. A NULL plnLevelEnd
        ' narrows that range to plnLevel alone, and the name is returned with the alias in front,
        ' as 'A01-name'.
        Result &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') + '-' + plnPlanName FROM codPlanCode PN " & vbCrLf & _
                       " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " & vbCrLf & _
                       " AND gf_budgetno = PN.plnAliasNo  And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel) " & vbCrLf & _
                       " ORDER BY   PN.plnPlanCode DESC) " & _
                       " AS WorkPlanName " & vbCrLf
        ' SubPlanName uses the prefix-and-subproject match of plnPlanName plus a level range
        ' covering 4, and puts plnAliasNo1 rather than plnAliasNo in front of the name.
        Result &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') + '-' + plnPlanName FROM codPlanCode PN " & vbCrLf & _
                       " WHERE NULLIF (plnAliasNo, '') IS NOT NULL AND PN.codCodeVer = gf_budgetyear " & vbCrLf & _
                       " AND gf_budgetno LIKE PN.plnAliasNo + '%' AND gf_subprojectno = PN.plnAliasNo1 " & vbCrLf & _
                       " And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel) " & vbCrLf & _
                       " ORDER BY   PN.plnPlanCode DESC) " & _
                       " AS SubPlanName " & vbCrLf
        ' OulName joins the outlay code and name with a dash, taken from the code version matching
        ' gf_budgetyear. The select-list alias is not visible inside the subquery, so it compares
        ' the raw grouped gf_objectno and not the 211400 rewrite.
        Result &= ", (SELECT TOP 1 OD.oulOutlayCode +'-' + oulOutlayName FROM codOutlayCode OD " & vbCrLf & _
         " WHERE OD.codCodeVer = gf_budgetyear " & _
         " AND gf_objectno = OD.oulOutlayCode " & vbCrLf & _
         " ORDER BY   OD.oulOutlayCode DESC) " & _
         " AS OulName " & vbCrLf
        ' dptName takes the newest department row whose code equals the group's largest
        ' acmWorkUnitNo and whose creation year minus 1911 does not exceed the fiscal year. A row
        ' created in 2014 gives 103 and qualifies for fiscal year 104; one created in 2016 gives
        ' 105 and does not. gf_customername is shown only when the plan with the highest
        ' plnPlanCode prefixing the budget number has a plnAbatedKind greater than '0' in string
        ' comparison. A missing plan or NULL kind yields NULL. Both LEFT JOINs keep rows that have
        ' no matching budget source or account kind.
        Result &= " , MAX(dbo.GBA2_tagtmbudgetdetail.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                " , (SELECT TOP 1 dptName FROM codDepartName DD WHERE (DD.dptCode = Max(acmWorkUnitNo)) " & vbCrLf & _
                " AND (YEAR(dptCreateDate) - 1911 <= gf_fiscalyear) Order By dptCreateDate Desc ) AS dptName " & vbCrLf & _
                " , MAX(dbo.GBA2_tagtmbudgetdetail.acmWordNum) AS acmWordNum " & vbCrLf & _
                " , MAX(BO.orgName) AS orgName, MAX(AK.accKindName) AS accKindName " & vbCrLf & _
                " , (CASE WHEN  (SELECT TOP 1 C.plnAbatedKind FROM codPlanCode C " & vbCrLf & _
                        " WHERE ISNULL(C.plnAliasNo, '') <> '' " & vbCrLf & _
                        " AND C.codCodeVer = MAX(GBA2_tagtmbudgetdetail.gf_budgetyear) " & vbCrLf & _
                        " AND MAX(GBA2_tagtmbudgetdetail.gf_budgetno) LIKE C.plnPlanCode + '%' " & vbCrLf & _
                        " ORDER BY   C.plnPlanCode DESC) " & vbCrLf & _
                  " > '0' " & vbCrLf & _
                  " THEN MAX(dbo.GBA2_tagtmbudgetdetail.gf_customername) ELSE NULL END) AS gf_customername " & vbCrLf & _
                " FROM GBA2_tagtmbudgetdetail " & vbCrLf & _
                " LEFT OUTER JOIN codBgtOrigin BO ON BO.orgCode = dbo.GBA2_tagtmbudgetdetail.gf_budgetsource " & vbCrLf & _
                " LEFT OUTER JOIN codAccKindName AK ON AK.accKind = dbo.GBA2_tagtmbudgetdetail.gf_ordinaryid " & vbCrLf & _
                " WHERE  1=1 " & vbCrLf
        ' The year filter is added only for a positive parYear, so the default 0 reads every
        ' fiscal year. GetGBATmpTableDT binds @parYear under the same test, and the two must stay
        ' in step or SQL Server reports an undeclared variable.
        If parYear > 0 Then
            Result &= " And (gf_fiscalyear = @parYear ) " & vbCrLf
        End If
        ' In VB a String compared with Nothing treats Nothing as an empty string, so both Nothing
        ' and "" leave this filter out. Both parts are trimmed before joining, so stored values
        ' 'A1 ' and ' 7' match a parameter of 'A17'.
        If parAcvTranBNo <> Nothing Then
            Result &= "  AND LTrim(RTrim(gf_processdate)) + LTrim(RTrim(gf_processno)) = @parAcvTranBNo " & vbCrLf
        End If
        ' Each group is one combination of these raw key columns. Every other column appears only
        ' inside an aggregate or a correlated subquery.
        Result &= " GROUP BY  gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " & vbCrLf & _
                " , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " & vbCrLf & _
                " , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno " & vbCrLf & _
                " , ge_entryno, trnTranKind " & vbCrLf
        ' With parGroupFlag "1", the voucher and payment number columns join the grouping and
        ' split a group into one row per distinct voucher combination. Those columns are not
        ' selected, so the split rows can show identical keys with different amounts. Any other
        ' value, including the default "0", leaves them out.
        If parGroupFlag = "1" Then
            Result &= " , acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, " & _
                        " acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1" '增加需依照收入傳票號碼+款項編號
        End If
        ' Groups whose amounts sum to zero or less are dropped; a group holding 500 and -500 sums
        ' to 0 and disappears.
        Result &= " Having Sum(gf_amount) > 0 "
        ' Sorts by the first selected column, MyKey.
        Result &= " Order By 1 "
        Return Result
    End Function

    ''' <summary>
    ''' Builds the summary SQL from the same three arguments and runs it on a connection created by
    ''' MsDbFun.NewConn and opened here. It takes no transaction argument, so it runs outside any
    ''' caller's transaction.
    ''' </summary>
    Public Shared Function GetGBATmpTableDT(ByVal parAcvTranBNo As String, Optional ByVal parYear As Integer = 0, Optional ByVal parGroupFlag As String = "0") As DataTable
        Dim Cmd As New SqlCommand
        Dim Cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        Cn.Open()
        With Cmd
            .CommandType = CommandType.Text
            .CommandText = GetGBATmpTableSql(parAcvTranBNo, parYear, parGroupFlag)
            .Connection = Cn
            With .Parameters
                If parYear > 0 Then
                    ' @parYear is bound only under the same parYear > 0 test that decides whether
                    ' the SQL refers to it.
                    .Add(New SqlParameter("@parYear", parYear))
                End If
                ' @parAcvTranBNo is bound on every call, even when the SQL leaves out its filter
                ' for an empty number.
                .Add(New SqlParameter("@parAcvTranBNo", parAcvTranBNo))
            End With
            Try
                Return MsDbFun.GetDbTable(Cmd, Nothing, Nothing, -1)
            Catch ex As Exception
                Throw ex
            Finally
                ' Finally runs after the table is returned or an exception is raised, so the
                ' command is disposed and the connection closed on both paths.
                .Dispose()
                Cn.Close()
                Cn.Dispose()
            End Try
        End With
    End Function
    '取得單一單號資料集合
    Public Shared Function GetTranData(ByVal parAcvTranBNo As String) As SortedList

    End Function
    '取得單筆傳票資料(GE)------------------------------------------------------
    Private Shared Function GetTranGESql() As String
        ' Produces one header row per distinct set of selected values for the transfer number. The
        ' entry user comes from the @parEntryuserno parameter instead of the table, and ge_pusdcno
        ' is the fixed value '0101'. Unlike GetGBATmpTableSql, the gf_processdate + gf_processno
        ' match does not trim, so padded stored values must equal the parameter exactly. Rows with
        ' a NULL or non-positive ge_amount are excluded.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear AS ge_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As ge_accounttype" & vbCrLf)
            .Append("       , gf_importrecno AS ge_importrecno" & vbCrLf)
            .Append("       , ge_entrydate AS ge_entrydate" & vbCrLf)
            .Append("       , @parEntryuserno AS ge_entryuserno" & vbCrLf)
            .Append("       , ge_entryno AS ge_entryno" & vbCrLf)
            .Append("       , ge_amount AS ge_amount" & vbCrLf)
            .Append("       , ge_summarization AS ge_summarization" & vbCrLf)
            .Append("       , NULL AS ge_receptcnt" & vbCrLf)
            .Append("       , '0101' AS ge_pusdcno" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            .Append("   AND ISNULL(ge_amount,0)> 0 " & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GF----------------------------------------------------------------
    Private Shared Function GetTranGFSql() As String
        ' Selects rows with trnTranKind '0' and groups them like GetGBATmpTableSql without its
        ' voucher columns. It sums gf_amount per group, drops groups summing to zero or less, and
        ' orders by import record number. The grouping includes columns not shown, such as
        ' gf_agenno and ge_entryno, so two rows may show the same visible keys. DISTINCT merges
        ' only rows identical in every selected column.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear AS gf_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gf_accounttype" & vbCrLf)
            .Append("       , gf_importrecno AS gf_importrecno" & vbCrLf)
            .Append("       , gf_accountno AS gf_accountno" & vbCrLf)
            .Append("       , gf_dcid AS gf_dcid" & vbCrLf)
            .Append("       --, Max(gf_seqno) As gf_seqno " & vbCrLf)
            ' Pads the largest sequence number to three digits: 7 becomes '007' and 12 becomes
            ' '012'. At 1000 or more REPLICATE gets a negative count and returns NULL, which makes
            ' the whole value NULL.
            .Append("       , REPLICATE('0',3-LEN(max(gf_seqno)))+ convert(varchar,max(gf_seqno))  As gf_seqno " & vbCrLf)
            ' A NULL budget year falls back to the fiscal year.
            .Append("       , IsNull(gf_budgetyear, gf_fiscalyear) AS gf_budgetyear" & vbCrLf)
            .Append("       , gf_budgetsource AS gf_budgetsource" & vbCrLf)
            .Append("       , gf_budgetno AS gf_budgetno" & vbCrLf)
            .Append("       , gf_ordinaryid AS gf_ordinaryid" & vbCrLf)
            .Append("       , gf_subprojectno AS gf_subprojectno" & vbCrLf)
            .Append("       , gf_objectno AS gf_objectno" & vbCrLf)
            .Append("       , Max(gf_expanlno) As gf_expanlno" & vbCrLf)
            .Append("       , Max(gf_customeruniversalno) As gf_customeruniversalno" & vbCrLf)
            ' Customer name is a blank constant here, while the GG, GH and GI sections read
            ' gf_customername.
            .Append("       , '' As gf_customername" & vbCrLf)
            .Append("       , Max(gf_summarization) As gf_summarization" & vbCrLf)
            .Append("       , Sum(gf_amount) As gf_amount" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("           And trnTranKind='0'" & vbCrLf)
            .Append("           And gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            .Append("   GROUP BY  gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " & vbCrLf)
            .Append("           , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " & vbCrLf)
            .Append("           , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno " & vbCrLf)
            .Append("           , ge_entryno, trnTranKind " & vbCrLf)
            .Append("   Having Sum(gf_amount) > 0 " & vbCrLf)
            .Append("   Order By gf_importrecno" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GG--------------------------------------------------------------
    Private Shared Function GetTranGGSql() As String
        ' Same grouping, total, HAVING test and order as the GF query, but for rows with
        ' trnTranKind '1'. It reports gf_budgetno as the subaccount and has no budget or object
        ' columns.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear As gg_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gg_accounttype" & vbCrLf)
            .Append("       , gf_importrecno AS gg_importrecno" & vbCrLf)
            .Append("       , gf_accountno AS gg_accountno" & vbCrLf)
            .Append("       , gf_dcid AS gg_dcid" & vbCrLf)
            .Append("       , Max(gf_seqno) AS gg_seqno" & vbCrLf)
            .Append("       , gf_budgetno As gg_subaccountno" & vbCrLf)
            .Append("       , Max(gf_customeruniversalno) As gg_customeruniversalno" & vbCrLf)
            .Append("       , Max(gf_customername) As gg_customername" & vbCrLf)
            .Append("       , Max(gf_summarization) As gg_summarization" & vbCrLf)
            ' gg_amount is the group's total, the same total that HAVING tests.
            .Append("       , Sum(gf_amount) As gg_amount" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("           And trnTranKind='1'" & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            .Append("   GROUP BY  gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate " & vbCrLf)
            .Append("           , gf_processno, gf_importrecno, gf_accountno, gf_dcid, gf_budgetyear " & vbCrLf)
            .Append("           , gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno " & vbCrLf)
            .Append("           , ge_entryno, trnTranKind " & vbCrLf)
            .Append("   Having Sum(gf_amount) > 0 " & vbCrLf)
            .Append("   Order By gf_importrecno" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GH--------------------------------------------------------------
    Private Shared Function GetTranGHSql() As String
        ' Lists deductions on rows with trnTranKind '0' and gf_dcid '2' whose deduction voucher
        ' number is not blank after trailing spaces are removed. NULL and all-space voucher
        ' numbers both fail this test.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("        gf_fiscalyear As gh_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gh_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As gh_importrecno" & vbCrLf)
            .Append("       , gf_accountno As gh_accountno" & vbCrLf)
            .Append("       , gf_dcid As gh_dcid" & vbCrLf)
            .Append("       , Max(gf_seqno) As gh_seqno" & vbCrLf)
            .Append("       , IsNull(gf_budgetyear, gf_fiscalyear) AS gh_budgetyear" & vbCrLf)
            .Append("       , gf_budgetsource As gh_budgetsource" & vbCrLf)
            .Append("       , gf_budgetno As gh_budgetno" & vbCrLf)
            .Append("       , gf_ordinaryid As gh_ordinaryid" & vbCrLf)
            .Append("       , gf_subprojectno As gh_subprojectno " & vbCrLf)
            .Append("       , gf_objectno As gh_objectno" & vbCrLf)
            .Append("       , Max(gf_expanlno) As gh_expanlno " & vbCrLf)
            .Append("       , Max(gf_customeruniversalno) As gh_customeruniversalno " & vbCrLf)
            .Append("       , Max(gf_customername) As gh_customername " & vbCrLf)
            .Append("       , gh_deducyear As gh_deducyear " & vbCrLf)
            .Append("       , gh_deducvoucherno As gh_deducvoucherno " & vbCrLf)
            .Append("       , Max(gh_deducseqno) As gh_deducseqno " & vbCrLf)
            .Append("       , Sum(gh_deducamt) As gh_deducamount" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("           And trnTranKind='0'" & vbCrLf)
            .Append("   And gf_dcid='2' And IsNull(RTrim(gh_deducvoucherno),'') <>''" & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            ' Grouping by deduction year and voucher gives one row per voucher within each detail
            ' key, with gh_deducamount summing that voucher's deduction amounts. There is no
            ' HAVING clause, so zero totals are kept.
            .Append(" Group By  " & vbCrLf)
            .Append("  gf_fiscalyear, gf_accounttype, gf_importrecno, gf_accountno, gf_dcid" & vbCrLf)
            .Append(", gf_budgetyear, gf_budgetsource, gf_budgetno, gf_ordinaryid" & vbCrLf)
            .Append(", gf_subprojectno, gf_objectno, gh_deducyear, gh_deducvoucherno " & vbCrLf)
            .Append("   Order By gf_importrecno" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GI--------------------------------------------------------------
    Private Shared Function GetTranGISql() As String
        ' Applies the same deduction filter as GH but to trnTranKind '1' rows, with no grouping.
        ' Each matching detail row gives its own row unless DISTINCT finds an identical one.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear As gi_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gi_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As gi_importrecno" & vbCrLf)
            .Append("       , gf_accountno As gi_accountno" & vbCrLf)
            .Append("       , gf_dcid AS gi_dcid" & vbCrLf)
            .Append("       , gf_seqno As gi_seqno" & vbCrLf)
            .Append("       , gf_budgetno As gi_subaccountno" & vbCrLf)
            .Append("       , gf_customeruniversalno AS gi_customeruniversalno" & vbCrLf)
            .Append("       , gf_customername As gi_customername" & vbCrLf)
            .Append("       , gf_summarization As gi_summarization" & vbCrLf)
            .Append("       , gh_deducyear As gi_deducyear" & vbCrLf)
            .Append("       , gh_deducvoucherno As gi_deducvoucherno" & vbCrLf)
            .Append("       , gh_deducseqno As gi_deducseqno" & vbCrLf)
            .Append("       , gh_deducamt As gi_deducamount" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("           And trnTranKind='1'" & vbCrLf)
            .Append("   And gf_dcid='2' And IsNull(RTrim(gh_deducvoucherno),'') <>''" & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            .Append("   Order By gf_importrecno" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GJ--------------------------------------------------------------
    Private Shared Function GetTranGJSql() As String
        ' Returns one row per distinct fiscal year, account type and import record number for the
        ' transfer number; every other column is a constant.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear As gj_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gj_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As gj_importrecno" & vbCrLf)
            ' This text is an SQL line comment inside the query. The vbCrLf at its end closes it,
            ' and without that break the next appended column would be commented out too.
            .Append("--2015.01.23 修改預設值帶4       , 1 As gj_takemethod" & vbCrLf)
            '關帳後支票輸入方式為4
            .Append("       , 4 As gj_takemethod" & vbCrLf)
            .Append("       , Null As gj_takecheckno" & vbCrLf)
            .Append("       , Null As gj_voucherusetype" & vbCrLf)
            .Append("       , Null As gj_payremark" & vbCrLf)
            .Append("       , Null As gj_windowname" & vbCrLf)
            .Append("       , Null As gj_windowte" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'GK--------------------------------------------------------------
    Private Shared Function GetTranGKSql() As String
        ' Runs as two statements in one batch. The first copies distinct rows into #TempGFTable
        ' with an IDENTITY column numbering them from 1. The second selects from that table with
        ' the number padded to three digits, so 3 becomes '003'. Only rows with a positive
        ' ge_amount are copied, and gk_checkamt carries that amount; most other columns are fixed
        ' blanks or constants.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("       gf_fiscalyear As gk_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As gk_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As gk_importrecno" & vbCrLf)
            ' The IDENTITY() function is allowed only in SELECT … INTO, which is why the numbering
            ' goes through a temporary table instead of a plain SELECT.
            .Append("       , IDENTITY(int, 1,1) As gk_seq" & vbCrLf)
            .Append("       , '' As gk_customeruniversalno" & vbCrLf)
            .Append("       , '1' As gk_customername" & vbCrLf)
            .Append("       , '' As gk_bankaccount" & vbCrLf)
            .Append("       , '' As gk_bankaccountname" & vbCrLf)
            .Append("       , '' As gk_bankno" & vbCrLf)
            .Append("       , '' As gk_bankname" & vbCrLf)
            .Append("       , ge_amount As gk_checkamt" & vbCrLf)
            .Append("       , '' As gk_checkremark" & vbCrLf)
            .Append("       , 0 As gk_receipttype" & vbCrLf)
            .Append("       , '' As gk_remarktext" & vbCrLf)
            .Append("       , '' As gk_address" & vbCrLf)
            .Append("       , '' As gk_citem" & vbCrLf)
            .Append("       , '' As gk_ctype" & vbCrLf)
            .Append("       , '' As gk_offdata" & vbCrLf)
            .Append("       , '' As gk_getdate" & vbCrLf)
            .Append("       , '' As gk_payableamt" & vbCrLf)
            .Append("       , '' As gk_payamt" & vbCrLf)
            .Append("       , '' As gk_paydate" & vbCrLf)
            ' Another SQL line comment kept in the text; its trailing vbCrLf ends it before the
            ' next column.
            .Append("--2015.01.26       , isnull(gk_memo,'1') As gk_memo" & vbCrLf)
            '抓取繳庫檔裡一組的摘要欄位的傳票是,同一組傳票號碼GK的值都一樣
            .Append("       ,(select isnull(max(gk_memo),'1') from GBA2_tagtmbudgetdetail as t Where 1 = 1 AND t.gf_processdate + t.gf_processno=@parAcvWTranBNo AND t.gf_importrecno=GBA2_tagtmbudgetdetail.gf_importrecno ) As gk_memo " & vbCrLf)

            .Append("       , '1' As gk_explain" & vbCrLf)
            .Append("       --, '' As gk_depositexchtrack" & vbCrLf)
            .Append("       --, '' As gk_depositexchseq" & vbCrLf)
            ' The gk_memo subquery above lacks the ge_amount filter, so it reads every row of the
            ' same transfer number and import record. It returns their largest gk_memo, or '1'
            ' when all are NULL.
            .Append("       Into #TempGFTable " & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 1 " & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
            .Append("   AND ISNULL(ge_amount,0)> 0 " & vbCrLf)
            ' The second statement names each column explicitly because gk_seq is returned only as
            ' the padded gk_seqno.
            .Append("   ; Select  gk_fiscalyear, gk_accounttype, gk_importrecno, REPLICATE('0',3-Len(gk_seq))+ convert(varchar,gk_seq) As gk_seqno, gk_customeruniversalno, gk_customername, gk_bankaccount, gk_bankaccountname  " & vbCrLf)
            .Append("  , gk_bankno, gk_bankname, gk_checkamt, gk_checkremark, gk_receipttype, gk_remarktext, gk_address, gk_citem, gk_ctype, gk_offdata, gk_getdate, gk_payableamt, gk_payamt, gk_paydate, gk_memo, gk_explain From #TempGFTable" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'G05--------------------------------------------------------------
    Private Shared Function GetTranG05Sql() As String
        ' The 1 = 2 condition makes the query return no rows, so the table carries only the g05_
        ' column layout. The trnTranKind and gf_ordinaryid conditions after it have no effect
        ' while that condition stays.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("        gf_fiscalyear As g05_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As g05_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As g05_importrecno" & vbCrLf)
            .Append("       , gf_accountno As g05_accountno" & vbCrLf)
            .Append("       , gf_dcid As g05_dcid" & vbCrLf)
            .Append("       , gf_seqno As g05_seqno" & vbCrLf)
            .Append("       , Null As g05_assetno1  --資本資產編號-類" & vbCrLf)
            .Append("       , Null As g05_assetno2  --資本資產編號-項" & vbCrLf)
            .Append("       , Null As g05_assetno3  --資本資產編號-目" & vbCrLf)
            .Append("       , Null As g05_assetno4  --資本資產編號-節" & vbCrLf)
            .Append("       , Null As g05_assetno5" & vbTab & "--資本資產編號-號" & vbCrLf)
            .Append("       , Null As g05_assetsepno  --區分" & vbCrLf)
            .Append("       , Null As g05_assetseqno  --資本資產分號" & vbCrLf)
            .Append("       , Null As g05_totalrevno --整體財務帳收入科目編號" & vbCrLf)
            .Append("       , Null As g05_totalexpno" & vbTab & vbTab & "--整體財務帳費用科目編號/計畫收入歸屬之職能" & vbCrLf)
            .Append("       , Null As g05_buydate     --取得/增減日期/折舊日期" & vbCrLf)
            .Append("       , gf_amount As g05_amount   --數量" & vbCrLf)
            .Append("       , Null As g05_total     --金額" & vbCrLf)
            .Append("       , Null As g05_useyear" & vbTab & vbTab & "--使用/增加年限/已使用年數" & vbCrLf)
            .Append("       , Null As g05_residual     --殘值" & vbCrLf)
            .Append("       , Null As g05_depreciation  --折舊方法" & vbCrLf)
            .Append("       , gf_summarization As g05_summarization  --明細摘要" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 2 " & vbCrLf)
            .Append("           And trnTranKind='0'" & vbCrLf)
            .Append("           And IsNull(gf_ordinaryid,'')='2' " & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function
    'G09--------------------------------------------------------------
    Private Shared Function GetTranG09Sql() As String
        ' Also guarded by 1 = 2, so it returns an empty table carrying only the g09_ columns.
        Dim sbSql As New StringBuilder
        With sbSql
            .Append(" Select DISTINCT " & vbCrLf)
            .Append("        gf_fiscalyear As g09_fiscalyear" & vbCrLf)
            .Append("       , gf_accounttype As g09_accounttype" & vbCrLf)
            .Append("       , gf_importrecno As g09_importrecno" & vbCrLf)
            .Append("       , gf_accountno As g09_accountno" & vbCrLf)
            .Append("       , gf_dcid As g09_dcid" & vbCrLf)
            .Append("       , gf_seqno As g09_seqno" & vbCrLf)
            .Append("       , Null As g09_debtno --債務編號" & vbCrLf)
            .Append("       , Null As g09_totalrevno --整體財務帳收入科目編號" & vbCrLf)
            .Append("       , Null As g09_totalexpno --整體財務帳費用科目編號 / 計畫收入歸屬之職能" & vbCrLf)
            .Append("       , gf_amount As g09_total --金額" & vbCrLf)
            .Append("       , gf_summarization As g09_summarization--明細摘要" & vbCrLf)
            .Append("   From GBA2_tagtmbudgetdetail " & vbCrLf)
            .Append("   Where 1 = 2 " & vbCrLf)
            .Append("           And trnTranKind='0'" & vbCrLf)
            .Append("           And trnTranKind='1'" & vbCrLf)
            .Append("   AND gf_processdate + gf_processno=@parAcvWTranBNo" & vbCrLf)
        End With
        Return sbSql.ToString
    End Function

    'GE--------------GetTranGEDT
    Public Shared Function GetTranGEDT(ByVal parEntryuserno As String, ByVal parAcvWTranBNo As String, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Binds the transfer number and the entry user as VarChar parameters and runs the GE query
        ' through DBSQLTool.GetDBTable. The connection and transaction are handed over exactly as
        ' the caller passed them. Each ge_summarization in the returned table is then shortened.
        Dim bTran As String = GetTranGESql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parEntryuserno"
            .Value = parEntryuserno
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            ' Keeps the leading characters of the summary, up to the count StrFun.GetLineCnt
            ' returns for it with arguments 120 and 1. Only the in-memory table is changed, not
            ' the database.
            dr("ge_summarization") = Left(StrFun.GetDef(dr("ge_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("ge_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function

    'GF--------------GetTranGFDT
    Public Shared Function GetTranGFDT(ByVal parAcvWTranBNo As String, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Same steps as GetTranGEDT, but only the transfer number is bound.
        Dim bTran As String = GetTranGFSql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            ' Shortens gf_summarization with the same 120 and 1 arguments as the GE section.
            dr("gf_summarization") = Left(StrFun.GetDef(dr("gf_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("gf_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function

    'GG--------------GetTranGGDT
    Public Shared Function GetTranGGDT(ByVal parAcvWTranBNo As String, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Same steps as GetTranGFDT, run on the GG query.
        Dim bTran As String = GetTranGGSql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            ' Shortens gg_summarization the same way as the other sections.
            dr("gg_summarization") = Left(StrFun.GetDef(dr("gg_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("gg_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function

    'GH----------------GetTranGHDT
    Public Shared Function GetTranGHDT(ByVal parAcvWTranBNo As String, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Has no shortening loop, because the GH query selects no summarization column.
        Dim bTran As String = GetTranGHSql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Return dt
    End Function

    'GI----------------GetTranGIDT
    Public Shared Function GetTranGIDT(ByVal parAcvWTranBNo As String, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Same steps as GetTranGFDT, run on the GI query.
        Dim bTran As String = GetTranGISql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            ' Shortens gi_summarization the same way; with no grouping in the GI query, this runs
            ' once per detail row.
            dr("gi_summarization") = Left(StrFun.GetDef(dr("gi_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("gi_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function

    'GJ----------------GetTranGJDT
    Public Shared Function GetTranGJDT(ByVal parAcvWTranBNo As String, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' No shortening loop; the GJ query returns only keys and constants.
        Dim bTran As String = GetTranGJSql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Return dt
    End Function

    'GK----------------GetTranGKDT
    Public Shared Function GetTranGKDT(ByVal parAcvWTranBNo As String, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' The SELECT … INTO statement returns no result set, so the first result set of the batch
        ' is the select from #TempGFTable.
        Dim bTran As String = GetTranGKSql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Return dt
    End Function

    'G05--------------GetTranG05DT
    Public Shared Function GetTranG05DT(ByVal parAcvWTranBNo As String, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Runs a query that returns no rows, so the loop below does nothing and the caller gets an
        ' empty table with the g05_ columns.
        Dim bTran As String = GetTranG05Sql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            dr("g05_summarization") = Left(StrFun.GetDef(dr("g05_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("g05_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function
    'G09--------------GetTranG09DT
    Public Shared Function GetTranG09DT(ByVal parAcvWTranBNo As String, _
                                   Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
                                   Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable
        ' Same as GetTranG05DT: the G09 query returns no rows, so the loop is skipped and the
        ' table is empty.
        Dim bTran As String = GetTranG09Sql()
        Dim pms As New ParameterCollection
        '
        Dim prm As SqlParameter
        '
        prm = New SqlParameter
        With prm
            .ParameterName = "@parAcvWTranBNo"
            .Value = parAcvWTranBNo
            .SqlDbType = SqlDbType.VarChar
            .Size = 0
        End With
        pms.Add(prm)
        '
        Dim dt As DataTable = DBSQLTool.GetDBTable(bTran, pms, parSqlCn, parSqlTrans)
        Dim dr As DataRow
        '
        For Each dr In dt.Rows
            dr("g09_summarization") = Left(StrFun.GetDef(dr("g09_summarization"), Nothing), StrFun.GetLineCnt(StrFun.GetDef(dr("g09_summarization"), Nothing), 120, 1))
        Next
        '
        Return dt
    End Function

    'GE_XML-------------------------------------------------------------
    Public Shared Function GetTranGEXML(ByRef parDT As DataTable) As String
        ' Each GetTran…XML method only wraps TableToElem and returns its OuterXml. parDT is taken
        ' ByRef but never reassigned, and TableToElem only reads it.
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGFXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGGXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGHXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGIXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGJXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranGKXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    ''' <summary>
    ''' Follows the same pattern and accepts whatever table the caller supplies.
    ''' </summary>
    Public Shared Function GetTranGLXML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranG05XML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    Public Shared Function GetTranG09XML(ByRef parDT As DataTable) As String
        Return TableToElem(parDT).OuterXml
    End Function

    '抓取所有單一單號的XML檔案
    Public Shared Function GetAllXMLFiles(ByVal parAcvWTranBNo As String) As Object

    End Function

    ''' <summary>
    ''' 將DataTable轉成XmlElement
    ''' </summary>
    ''' <param name="objTable">來源DataTable</param>
    ''' <returns>依DataRow、DataColumn結構組成的XmlElement</returns>
    ''' <remarks></remarks>
    Public Shared Function TableToElem( _
                         ByVal objTable As DataTable _
                        ) As System.Xml.XmlElement
        ' The element is created by a new XmlDocument but never appended to it; OuterXml still
        ' serializes the element and all its children.
        Dim xmlDoc As New XmlDocument
        Dim xmlElem As XmlElement
        Dim xmlResult As XmlElement = xmlDoc.CreateElement("results")
        Dim dr As DataRow

        ' Writes one row element per DataRow in table order, with one attribute per column in
        ' column order. An empty table produces just '<results />'.
        For Each dr In objTable.Rows
            xmlElem = xmlDoc.CreateElement("row")
            For Each dc As DataColumn In objTable.Columns
                ' DBNull becomes an empty attribute, so NULL and an empty string look the same in
                ' the XML; ge_receptcnt, which the GE query always returns as NULL, is written as
                ' ge_receptcnt="".
                If Not dr.IsNull(dc.ColumnName) Then
                    ' CStr converts with the current culture, so dates and decimals take the
                    ' machine's format. Column names become attribute names unchanged and must be
                    ' valid XML names, as every alias in these queries is.
                    xmlElem.SetAttribute(dc.ColumnName, CStr(dr(dc.ColumnName)))
                Else
                    xmlElem.SetAttribute(dc.ColumnName, "")
                End If
            Next
            ' Each finished row element is appended under results, keeping the table's row order.
            xmlResult.AppendChild(xmlElem)
        Next
        Return xmlResult
    End Function

End Class
