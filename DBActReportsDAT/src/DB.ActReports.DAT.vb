Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
''' <summary>
''' ReportGen holds only Shared functions and no fields, so every call builds its SQL from its
''' arguments alone. Most reports come as a pair: a ...Sql function returns query text, and a ...DT
''' function passes the same arguments on and hands the text to ToolsFun.MsDbFun.GetDbTable. Several
''' builders put text from BaseAct.GetAllActMainSql or GetBaseGen01 inside "From ( ... ) DS" and
''' then join code tables or aggregate around it. The outer SQL therefore depends on the exact
''' column names that DS exposes.
''' </summary>
Public Class ReportGen


    ''' <summary>
    ''' 列印審定資料用
    ''' </summary>
    Public Shared Function GetGen01SqlV1(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As String
        ' Builds a grouped summary with one row per accounting year, outlay year, outlay code and
        ' plan code, with money summed and code names looked up. The row-level data comes from
        ' BaseAct.GetAllActMainSql, which receives the custom inner column list below. Its text is
        ' wrapped as derived table DS. The code-table joins and the Group By are collected in
        ' mySelectSql and appended after DS closes.
        Dim mySelectSql As String = ""
        ' IsNull prefers M1/V1 values over M/V values, so a row present on the M1/V1 side supplies
        ' the year, outlay and plan codes, memo and money. Otherwise the M/V values are used. The
        ' aliases must match the names the outer query reads from DS. SQL Server accepts an Order
        ' By inside a derived table only when that select has Top, as this one does with Top 100
        ' percent.
        Dim myInnerSelectSql As String = " SELECT Distinct Top 100 percent     " & vbCrLf & _
        "           IsNull(M1.acmYear, M.acmYear) as acmYear , X.acmWordNum " & vbCrLf & _
        "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
        "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf & _
        "         , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf

        ' The leading comma is needed because the previous fragment ends right after the acvMoney
        ' alias. The outer query reads this column only through Max(acmMonth).
        myInnerSelectSql = myInnerSelectSql & _
        "          , IsNull(M1.acmMonth, M.acmMonth) As acmMonth "

        ' Every non-grouped column is wrapped in Max or Sum, so each group yields one row. For
        ' example, two DS rows with year 110, outlay year 110, outlay code 0301, plan code P1 and
        ' money 100 and 250 collapse into one row with acvMoney 350. Word number, memo and month
        ' then come from the largest value in the group.
        Dim mySqlMain As String = " Select Max(DS.acmWordNum) As acmWordNum, DS.acvOutlayYear, DS.acvOutlayCode, DS.acvPlanCode     " & vbCrLf & _
        "             , Max(O.oulOutlayName) As OulName, Max(PN.plnPlanName) As PlanName " & vbCrLf & _
"             , acmYear, Max(PN.plnPlanName) As PlanName, Max(O.oulOutlayName) As OulName   " & vbCrLf & _
         "             , Sum(acvMoney) As acvMoney, Max(acvMemo) As acvMemo, Max(acmMonth) As acmMonth  " & vbCrLf & _
         "     From ( " & vbCrLf
        ' The returned text sits between "From (" and ") DS", so it must be a complete select that
        ' SQL Server accepts as a derived table. The arguments are positional, so their order must
        ' follow the GetAllActMainSql signature exactly.
        mySqlMain &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, Nothing, -1, parAcmWordNum, "-1", Nothing, Nothing, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, Nothing, Nothing, -1, myInnerSelectSql, parWhereTxt, parOrderTxt, parVisaStageFlag)
        mySqlMain &= " ) DS " & vbCrLf

        ' A null code becomes '' and a null outlay year becomes 0 before matching, so such rows
        ' get null names unless a code row has those exact values. codCodeVer is matched to the
        ' outlay year, which takes names from the code version of that year.
        mySelectSql &= " Left Join codOutlayCode O On IsNull(DS.acvOutlayCode,'') = O.oulOutlayCode   And IsNull(DS.acvOutlayYear,0) = O.codCodeVer  "
        mySelectSql &= " Left Join codPlanCode PN On  IsNull(DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,0) = PN.codCodeVer "

        ' The Group By lists exactly the non-aggregated outer columns. If a plain column is added
        ' to the outer select, it must also be added here, or SQL Server rejects the query.
        mySelectSql &= " Group By " & vbCrLf & _
        "           acmYear, acvOutlayYear " & vbCrLf & _
        "         , acvOutlayCode  " & vbCrLf & _
        "         , acvPlanCode  "
        ' The joins and Group By must follow the closing ") DS". The joins must also come before
        ' the Group By, which the order of building mySelectSql ensures.
        mySqlMain &= mySelectSql
        Return mySqlMain

    End Function


    ''' <summary>
    ''' Passes its arguments unchanged and in the same positional order to GetGen01SqlV1, then runs
    ''' the resulting text. Any parameter added to one signature has to be added at the same
    ''' position in the other.
    ''' </summary>
    Public Shared Function GetGen01DTV1(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As DataTable
        Dim mySqlStr As String = GetGen01SqlV1(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag)

        ' Both are passed as Nothing, so this caller supplies no open connection or transaction of
        ' its own. How the query is then run is decided inside GetDbTable.
        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function

    ''' <summary>
    ''' Returns the row-level SQL for payment visa lines of one year. Each line is joined to its
    ''' payment, main record, visa line, level-2 outlay code and plan code, and optional filters are
    ''' added. GetGen01Sql and GetGen01AllAcmWordNumDT use the returned text as their inner DS, so
    ''' they rely on the column names selected here. The text ends inside the Where clause with no
    ''' closing, grouping or ordering, because the callers add those.
    ''' </summary>
    Public Shared Function GetBaseGen01(ByVal parAcmYear As Integer _
                                                , Optional ByVal parAcmNoPrv As Integer = 0 _
                                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                                , Optional ByVal parAcmNo2 As Integer = -1 _
                                                , Optional ByVal parAcpPayYear As Integer = 0 _
                                                , Optional ByVal parAcpPayNo As Integer = 0 _
                                                , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                                , Optional ByVal parAcmKidNum As String = Nothing _
                                                , Optional ByVal parAcmWordNum As String = Nothing _
                                                , Optional ByVal parAcmPassFlag As String = Nothing _
                                                , Optional ByVal parMarkUnitNo As String = Nothing _
                                                , Optional ByVal parWorkUnitNo As String = Nothing _
                                                , Optional ByVal parBgtUnitNo As String = Nothing _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing) As String
        ' OulName1 and OulCode1 find the level-1 outlay code that is a prefix of the line's code
        ' within the same code version. For example, line code 030102 matches level-1 code 03
        ' through Like '03%'. Top 1 keeps the subquery scalar if several codes qualify. A null
        ' acvPrePayFlag is reported as '0', which the outer grouping relies on.
        Dim mySqlStr As String = " Select " & vbCrLf _
                                    & "       acmWordNum, PV.acpPayNo, acvSubNo " & vbCrLf _
                                    & "   , PV.acvOutlayYear, O.oulOutlayCode, PV.acvPlanCode " & vbCrLf _
                                    & "   , PV.acmYear,PN.plnPlanName  As PlanName, O.oulOutlayName  As OulName   " & vbCrLf _
                                    & "   , PV.acvMoney As acvMoney, PV.acvMemo, acpMemo, acmMonth " & vbCrLf _
                                    & "   , acpProdVisaKind " & vbCrLf _
                                    & "   , (Select Top 1  oulOutlayName From codOutlayCode Where codCodeVer= PV.acvOutlayYear And PV.acvOutlayCode Like  oulOutlayCode + '%' and oulLevel =1  ) As OulName1 " & vbCrLf _
                                    & "   , (Select Top 1  oulOutlayCode From codOutlayCode Where codCodeVer= PV.acvOutlayYear And PV.acvOutlayCode Like  oulOutlayCode + '%' and oulLevel =1  ) As OulCode1 " & vbCrLf _
                                    & "   , IsNull(PV.acvPrePayFlag,'0') As acvPrePayFlag, V.acvBgtKindSet , PN.plnAliasNo1, PV.acvNo " & vbCrLf
        ' The ON clause pins both tables to parAcmYear, so only that year is read. A payment visa
        ' line belongs to the payment whose acmNo equals the line's acmNoPrv when that is set, and
        ' the line's own acmNo otherwise. Integer parameters are concatenated directly into the
        ' text.
        mySqlStr &= " From actPayVisa PV Join  " & vbCrLf & _
                   "               actPay P On PV.acmYear=" & parAcmYear & " And P.acmYear =" & parAcmYear & " And PV.acmYear = P.acmYear And ISNULL(PV.acmNoPrv, PV.acmNo) = P.acmNo  " & vbCrLf & _
        "               And PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo  " & vbCrLf & _
        "           Left Join actMain M ON P.acmYear = M.acmYear And P.acmNo = M.acmNo  " & vbCrLf & _
            "           Left Join actVisa V On PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo " & vbCrLf
        mySqlStr &= " Left Join codOutlayCode O On IsNull(PV.acvOutlayCode,'') Like O.oulOutlayCode +'%'   And IsNull(PV.acvOutlayYear,0) = O.codCodeVer And O.oulLevel=2 "
        mySqlStr &= " Left Join codPlanCode PN On  IsNull(PV.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV.acvOutlayYear,0) = PN.codCodeVer "
        ' "Where 1=1" lets every optional condition below start with And, whichever of them are
        ' present.
        mySqlStr &= " Where 1=1 "

        ' In Visual Basic, comparing a String to Nothing with <> treats Nothing as an empty
        ' string, so both Nothing and "" skip this filter. The SQL counts a null or empty pass
        ' flag as '0'. A caller passing "0" therefore also gets payments whose flag was never set.
        If parAcmPassFlag <> Nothing Then
            mySqlStr &= "   And (ISNULL(NULLIF (P.acpPassFlag, ''),'0') = '" & Replace(parAcmPassFlag, "'", "''") & "') " & vbCrLf
        End If

        ' Replace doubles each single quote so the value stays inside the SQL literal. For
        ' example, A'B becomes 'A''B'.
        If parAcmKidNum <> Nothing Then
            mySqlStr &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            ' Matches the first non-null of the top word number, source word number and own word
            ' number. A main record with top word number T1 is therefore found by passing T1, even
            ' though its own acmWordNum differs.
            mySqlStr &= "  And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf
        End If

        If parMarkUnitNo <> Nothing Then
            mySqlStr &= " And M.acmMarkUnitNo = '" & Replace(parMarkUnitNo, "'", "''") & "'" & vbCrLf
        End If

        If parWorkUnitNo <> Nothing Then
            mySqlStr &= " And M.acmWorkUnitNo = '" & Replace(parWorkUnitNo, "'", "''") & "'" & vbCrLf
        End If

        If parBgtUnitNo <> Nothing Then
            ' When a main record has no budget unit, its work unit is compared instead.
            mySqlStr &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) = '" & Replace(parBgtUnitNo, "'", "''") & "'" & vbCrLf
        End If

        ' The default -1 means no filter. 0 is a real value here, and because of IsNull it also
        ' matches lines whose acmNo1 is null. Pay year and pay number use > 0 instead, so 0 turns
        ' their filters off.
        If parAcmNo1 > -1 Then
            mySqlStr &= " And  IsNull(PV.acmNo1, 0)= " & parAcmNo1 & vbCrLf
        End If

        If parAcpPayYear > 0 Then
            mySqlStr &= " And IsNull(PV.acpPayYear,0) =" & parAcpPayYear & vbCrLf
        End If

        If parAcpPayNo > 0 Then
            mySqlStr &= " And IsNull(PV.acpPayNo,0) =" & parAcpPayNo & vbCrLf
        End If

        ' parWhereTxt is added word for word after the built conditions. It must start with a
        ' space and a connector such as " And ", or the SQL becomes invalid.
        If parWhereTxt <> Nothing Then
            mySqlStr &= parWhereTxt
        End If

        Return mySqlStr
    End Function


    ''' <summary>
    ''' 列印審定資料用
    ''' </summary>
    Public Shared Function GetGen01Sql(ByVal parAcmYear As Integer _
                                                , Optional ByVal parAcmNoPrv As Integer = 0 _
                                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                                , Optional ByVal parAcmNo2 As Integer = -1 _
                                                , Optional ByVal parAcpPayYear As Integer = 0 _
                                                , Optional ByVal parAcpPayNo As Integer = 0 _
                                                , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                                , Optional ByVal parAcmKidNum As String = Nothing _
                                                , Optional ByVal parAcmWordNum As String = Nothing _
                                                , Optional ByVal parAcmPassFlag As String = Nothing _
                                                , Optional ByVal parMarkUnitNo As String = Nothing _
                                                , Optional ByVal parWorkUnitNo As String = Nothing _
                                                , Optional ByVal parBgtUnitNo As String = Nothing _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional parVisaStageFlag As String = "2") As String
        Dim mySqlStr As String = ""

        ' The word number joins the group's largest word number, sub number and pay number. For
        ' example, A12, 1 and 3 give A12-13, and each Max is taken independently. The memo falls
        ' back to acpMemo when every line memo is null. The fixed petty-cash label appears only
        ' when the group's largest acpProdVisaKind is '1'. The "--" line is ignored by SQL Server
        ' only up to its vbCrLf, which keeps "From (" active.
        mySqlStr = " Select Max(acmWordNum) +'-' + convert(varchar, Max(acvSubNo)) + Convert(varchar, Max(acpPayNo)) As acmWordNum, acvOutlayYear, oulOutlayCode, acvPlanCode     " & vbCrLf & _
        "             , acmYear, Max(PlanName) As PlanName, Max(OulName) As OulName   " & vbCrLf & _
         "             , Sum(acvMoney) As acvMoney, IsNull(Max(acvMemo), Max(acpMemo)) As acvMemo, Max(acmMonth) As acmMonth  " & vbCrLf & _
         "             , (Case When IsNull(Max(acpProdVisaKind),'0')='1' Then '零用金支付' Else '' End)  AS acpProdVisaKind " & vbCrLf & _
        "             , Max(OulName1) As OulName1 " & vbCrLf & _
        "             , Max(OulCode1) As OulCode1 " & vbCrLf & _
        "              , IsNull(acvPrePayFlag,'0') As acvPrePayFlag, (Case When IsNull(acvPrePayFlag,'0')='0' Then '' Else  acvBgtKindSet End ) As acvBgtKindSet " & vbCrLf & _
        "              , Max(plnAliasNo1) As plnAliasNo1 " & vbCrLf & _
        "              --, (case when ds.acvPlancode like '321%' then '' else (Select Top 1 plnPlanName From codPlanCode PN Where PN.codcodever=ds.acvoutlayyear and ds.acvPlancode like  pn.plnplancode +'%' order by plnplancode) end ) as L1PlanName " & vbCrLf & _
        "  From  ( " & vbCrLf
        ' Passes sixteen arguments positionally in GetBaseGen01's order. Because that text ends
        ' inside its Where clause, the vbCrLf at the next step puts the closing parenthesis on a
        ' new line after any caller Where text.
        mySqlStr &= GetBaseGen01(parAcmYear _
                                        , parAcmNoPrv _
                                        , parAcmNo1 _
                                        , parAcmNo2 _
                                        , parAcpPayYear _
                                        , parAcpPayNo _
                                        , parAcpPayNo1 _
                                        , parAcmKidNum _
                                        , parAcmWordNum _
                                        , parAcmPassFlag _
                                        , parMarkUnitNo _
                                        , parWorkUnitNo _
                                        , parBgtUnitNo _
                                        , parSelectTxt _
                                        , parWhereTxt _
                                        , parOrderTxt)


        ' The IsNull and Case expressions are repeated exactly as in the select list, so SQL
        ' Server accepts the non-aggregated acvPrePayFlag and acvBgtKindSet columns. Grouping uses
        ' oulOutlayCode, the joined level-2 code, rather than the line's own outlay code. The
        ' budget-kind text is blank for non-prepay rows, so those rows never split by budget kind.
        mySqlStr &= vbCrLf & " ) DS  Group By " & vbCrLf & _
        "           acmYear, acvOutlayYear, IsNull(acvPrePayFlag,'0'), (Case When IsNull(acvPrePayFlag,'0')='0' Then '' Else  acvBgtKindSet End )" & vbCrLf & _
        "         , acvPlanCode, oulOutlayCode  " & vbCrLf
        Return mySqlStr
    End Function

    ''' <summary>
    ''' Lists each distinct line identifier along with its outlay year, level-2 code, plan code and
    ''' prepay data, built from the same GetBaseGen01 rows, and runs the query. The identifier is
    ''' the word number, a hyphen, then acvSubNo*100+acpPayNo. For example, word A12 with sub number
    ''' 2 and pay number 5 gives A12-205.
    ''' </summary>
    Public Shared Function GetGen01AllAcmWordNumDT(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmNoPrv As Integer = 0 _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmNo2 As Integer = -1 _
                                     , Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0 _
                                     , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As DataTable
        Dim mySqlStr As String = " Select Distinct acmWordNum  + '-' + convert( varchar, acvSubNo*100+acpPayNo)  As acmWordNum  " & vbCrLf & _
        "       , acvOutlayYear, oulOutlayCode, acvPlanCode, acvPrePayFlag, (Case When IsNull(acvPrePayFlag,'0')='0' Then '' Else  acvBgtKindSet End ) As acvBgtKindSet " & vbCrLf & _
        " From ( " & vbCrLf
        mySqlStr &= GetBaseGen01(parAcmYear _
                                       , parAcmNoPrv _
                                       , parAcmNo1 _
                                       , parAcmNo2 _
                                       , parAcpPayYear _
                                       , parAcpPayNo _
                                       , parAcpPayNo1 _
                                       , parAcmKidNum _
                                       , parAcmWordNum _
                                       , parAcmPassFlag _
                                       , parMarkUnitNo _
                                       , parWorkUnitNo _
                                       , parBgtUnitNo _
                                       , parSelectTxt _
                                       , parWhereTxt _
                                       , parOrderTxt)


        ' With Select Distinct, SQL Server requires Order By items to appear in the select list,
        ' and this expression is identical to the selected one. The sort is by text, so A12-1005
        ' comes before A12-205.
        mySqlStr &= vbCrLf & " ) DS Order By acmWordNum  + '-' + convert( varchar, acvSubNo*100+acpPayNo) " & vbCrLf
        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function


    ''' <summary>
    ''' Passes its arguments in order to GetGen01Sql and runs the grouped query through GetDbTable
    ''' with no caller connection or transaction.
    ''' </summary>
    Public Shared Function GetGen01DT(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmNoPrv As Integer = 0 _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmNo2 As Integer = -1 _
                                     , Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0 _
                                     , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As DataTable
        Dim mySqlStr As String = GetGen01Sql(parAcmYear _
                                        , parAcmNoPrv _
                                        , parAcmNo1 _
                                        , parAcmNo2 _
                                        , parAcpPayYear _
                                        , parAcpPayNo _
                                        , parAcpPayNo1 _
                                        , parAcmKidNum _
                                        , parAcmWordNum _
                                        , parAcmPassFlag _
                                        , parMarkUnitNo _
                                        , parWorkUnitNo _
                                        , parBgtUnitNo _
                                        , parSelectTxt _
                                        , parWhereTxt _
                                        , parOrderTxt)


        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function


    ''' <summary>
    ''' Builds, for one payment, per-code totals of the payment visa lines tied to the main records
    ''' that GetAllActMainSql returns. DS is left-joined to each actPay/actPayVisa pair that matches
    ''' its year, main number and acmNo1. The Where clause then keeps only rows of the requested pay
    ''' year and pay number, and the result is grouped by the outlay year, plan code and outlay code
    ''' that are in effect.
    ''' </summary>
    Public Shared Function GetGen02SqlV1(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNoPrv As Integer _
                                    , ByVal parAcpPayYear As Integer _
                                    , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As String
        Dim mySelectSql As String = ""
        ' Compared with GetGen01SqlV1, this inner list adds acmNo and acmNo1, which the payment
        ' join needs. acmNo1 becomes 0 when no M1 row exists, so main-level records match payment
        ' lines whose acmNo1 is 0.
        Dim myInnerSelectSql As String = " SELECT Distinct Top 100 percent     " & vbCrLf & _
        "           IsNull(M1.acmYear, M.acmYear) as acmYear , X.acmWordNum " & vbCrLf & _
          "        , IsNull(M1.acmNo1, 0) As acmNo1, IsNull(M1.acmNo, M.acmNo) As acmNo " & vbCrLf & _
         "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
         "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf & _
         "         , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf

        myInnerSelectSql = myInnerSelectSql & _
        "          , IsNull(M1.acmMonth, M.acmMonth) As acmMonth "

        ' Each code first takes the payment line's value, then the main's value, then '' or 0. The
        ' same nested IsNull expressions appear again in the code-table joins and the Group By,
        ' and all copies must stay identical. Money and memo come only from PV, so the totals
        ' reflect the payment lines, not the main's amounts.
        Dim mySqlMain As String = " Select Max(DS.acmWordNum) As acmWordNum " & vbCrLf & _
                "              , IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) As acvOutlayYear  " & vbCrLf & _
                "              , IsNull(IsNull(PV.acvOutlayCode, DS.acvOutlayCode),'')  As acvOutlayCode  " & vbCrLf & _
                "              , IsNull(IsNull(PV.acvPlanCode, DS.acvPlanCode),'') As acvPlanCode     " & vbCrLf & _
                "             , Max(O.oulOutlayName) As OulName, Max(PN.plnPlanName) As PlanName " & vbCrLf & _
                "             , Max(DS.acmYear) As acmYear,  Max( DS.acmMonth) As acmMonth   " & vbCrLf & _
                "             , Sum(PV.acvMoney) As acvMoney, Max(PV.acvMemo) As acvMemo  " & vbCrLf & _
                "     From ( " & vbCrLf
        ' This is the same call as in GetGen01SqlV1, but it passes this builder's inner column
        ' list. Its text becomes DS.
        mySqlMain &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, Nothing, -1, parAcmWordNum, "-1", Nothing, Nothing, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, Nothing, Nothing, -1, myInnerSelectSql, parWhereTxt, parOrderTxt, parVisaStageFlag)
        mySqlMain &= " ) DS " & vbCrLf

        mySelectSql = " , ( Select Sum(acpMoney) From actPay PD " & vbCrLf & _
        "                                                          Where  PD.acmYear =DS.acmYear And PD.acmNo= DS.acmNo And PD.acmNo1=DS.acmNo1  And  PD.acpPayYear = " & parAcpPayYear & " And  PD.acpPayNo < " & parAcpPayNo


        ' The parentheses join actPay to actPayVisa first and then left-join that pair to DS. The
        ' pair links through acmNoPrv when it is set, and DS is matched on the same fallback
        ' number plus acmNo1.
        mySqlMain &= _
        "  Left Join  ( actPay P Join actPayVisa PV On P.acmYear = PV.acmYear And P.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
        "                                                             And P.acpPayYear = PV.acpPayYear And P.acpPayNo = PV.acpPayNo )ON DS.acmYear = PV.acmYear AND DS.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
        "                                                             AND  DS.acmNo1=PV.acmNo1 " & vbCrLf
        ' Names are looked up by the same coalesced code and year used for grouping, so each group
        ' gets the names of its effective codes.
        mySqlMain &= " Left Join codOutlayCode O On IsNull(IsNull(PV.acvOutlayCode, DS.acvOutlayCode),'') = O.oulOutlayCode And IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) = O.codCodeVer " & vbCrLf
        mySqlMain &= " Left Join codPlanCode PN On IsNull(IsNull(PV.acvPlanCode, DS.acvPlanCode),'') = PN.plnPlanCode And IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) = PN.codCodeVer " & vbCrLf

        ' IIf uses the main year when no pay year is given. For example, parAcpPayYear 0 and
        ' parAcmYear 110 give PV.acpPayYear = 110. Because this clause tests PV columns, DS rows
        ' without a matching payment visa line drop out, so the left join acts like an inner join
        ' here.
        mySelectSql = " Where PV.acpPayYear = " & IIf(Val(parAcpPayYear) = 0, parAcmYear, parAcpPayYear) & vbCrLf
        mySelectSql &= " And PV.acpPayNo=" & parAcpPayNo & vbCrLf

        ' Grouping by PV.acmYear is equivalent to grouping by DS year, because the join requires
        ' DS.acmYear = PV.acmYear. This is why the select can safely report Max(DS.acmYear).
        mySelectSql &= " Group By " & vbCrLf & _
        "           PV.acmYear, IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) " & vbCrLf & _
        "         , IsNull(IsNull(PV.acvPlanCode, DS.acvPlanCode),'') " & vbCrLf & _
        "         , IsNull(IsNull(PV.acvOutlayCode, DS.acvOutlayCode),'')   "
        mySqlMain &= mySelectSql
        Return mySqlMain

    End Function


    ''' <summary>
    ''' Returns one row per main record from GetAllActMainSql, with payment figures from correlated
    ''' subqueries. The figures are the count of payments, running totals up to and including
    ''' parAcpPayNo within parAcpPayYear, this payment's amount, and its month, day and pass date.
    ''' Every subquery matches the row on year, main number and acmNo1, where a null acmNo1 counts
    ''' as 0.
    ''' </summary>
    Public Shared Function GetGen02Sql(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNoPrv As Integer _
                                    , ByVal parAcpPayYear As Integer _
                                    , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As String
        Dim mySqlStr As String = ""
        ' For example, with pay numbers 1 to 4 and parAcpPayNo 3, PayCnt is 3 and TotalPay sums
        ' lines of payments 1 to 3. For passed payments with flag '1', a line counts acvPassMoney,
        ' or acvMoney when that is null. Other payments count acvMoney. For example, flag '1' with
        ' pass money 450 and money 500 adds 450. The month, day and date subqueries must find at
        ' most one actPay row, or SQL Server raises an error. 條碼編號 is the word number plus "-"
        ' plus the pay number, such as A12-3.
        mySqlStr = "  Select  " & vbCrLf & _
                    "                     (  Select Count(*)  From  actPay  Where  acmYear = DS.acmYear AND acmNo = DS.acmNo   " & vbCrLf & _
                    "                                                                                  AND acmNo1 = IsNull(DS.acmNo1, 0) and acpPayYear =" & parAcpPayYear & " And acpPayNo <= " & parAcpPayNo & _
                    vbCrLf & "                      ) AS PayCnt    " & vbCrLf & _
                    "                  , (  Select Sum(Case When IsNull(PD.acpPassFlag,'0') = '1' Then IsNull( IsNull(acvPassMoney, acvMoney), 0)  Else IsNull(acvMoney,0)  END) AS TotalPay  " & vbCrLf & _
                    "                                          From actPayVisa PVD   " & vbCrLf & _
                    "                                                          Join actPay PD On PD.acmYear = PVD.acmYear And PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo) " & vbCrLf & _
                    "                                                                                  And PD.acpPayYear = PVD.acpPayYear And PD.acpPayNo = PVD.acpPayNo " & vbCrLf & _
                    "                                          Where   (PVD.acmYear =DS.acmYear ) AND   (PVD.acmNo =DS.acmNo ) " & vbCrLf & _
                    "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PVD.acpPayYear = " & parAcpPayYear & " ) And PVD.acpPayNo <=  " & parAcpPayNo & _
                    vbCrLf & "                     ) AS TotalPay  " & vbCrLf & _
                    "                  , (   Select  Sum(Case When IsNull(PD.acpPassFlag,'0') = '1'  Then IsNull( IsNull(acvPassAdjustMoney, acvAdjustMoney),0) Else  IsNull(acvAdjustMoney,0)  End ) As TotalAdjustMoney  " & vbCrLf & _
                    "                                          From actPayVisa PVD " & vbCrLf & _
                    "                                                          Join actPay PD ON PD.acmYear = PVD.acmYear AND PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf & _
                    "                                                                                  AND PD.acpPayYear = PVD.acpPayYear AND PD.acpPayNo = PVD.acpPayNo " & vbCrLf & _
                    "                                          Where  (PVD.acmYear = DS.acmYear ) AND  (PVD.acmNo =DS.acmNo )  " & vbCrLf & _
                    "                                              And  (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND (PVD.acpPayYear = " & parAcpPayYear & " )  And PVD.acpPayNo <=  " & parAcpPayNo & _
                    vbCrLf & "                      ) As TotalAdustMoney   " & vbCrLf & _
                    "                  , (  Select Sum(Case When IsNull(PD.acpPassFlag,'0') = '1' Then IsNull( IsNull(acvPassMoney, acvMoney), 0)  Else IsNull(acvMoney,0)  END) AS TotalPay  " & vbCrLf & _
                    "                                          From actPayVisa PVD   " & vbCrLf & _
                    "                                                          Join actPay PD On PD.acmYear = PVD.acmYear And PD.acmNo = ISNULL(PVD.acmNoPrv, PVD.acmNo) " & vbCrLf & _
                    "                                                                                  And PD.acpPayYear = PVD.acpPayYear And PD.acpPayNo = PVD.acpPayNo " & vbCrLf & _
                    "                                          Where   (PVD.acmYear =DS.acmYear ) AND   (PVD.acmNo =DS.acmNo ) " & vbCrLf & _
                    "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PVD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf & _
                    "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf & _
                    "                     ) AS PayThisTime  " & vbCrLf & _
                    "                  , IsNull(DS.acmMoney,0) As acmMoney, DS.acmWordNum, DS.acmYear, DS.acmMonth   " & vbCrLf & _
                    "                  , (  Select acpPayMonth  " & vbCrLf & _
                    "                                          From actPay PD " & vbCrLf & _
                    "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf & _
                    "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf & _
                    "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf & _
                    "                     ) AS acpPayMonth  " & vbCrLf & _
                    "                  , (  Select acpPayDay  " & vbCrLf & _
                    "                                          From actPay PD " & vbCrLf & _
                    "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf & _
                    "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf & _
                    "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf & _
                    "                     ) AS acpPayDay  " & vbCrLf & _
                    "                  , (  Select acpPassDate  " & vbCrLf & _
                    "                                          From actPay PD " & vbCrLf & _
                    "                                          Where   (PD.acmYear =DS.acmYear ) AND   (PD.acmNo =DS.acmNo ) " & vbCrLf & _
                    "                                                And (PD.acmNo1 = ISNULL(DS.acmNo1, 0)) AND  (PD.acpPayYear = " & parAcpPayYear & "  )   " & vbCrLf & _
                    "                                                And (PD.acpPayNo=" & parAcpPayNo & ")" & vbCrLf & _
                    "                     ) AS acpPassDate  " & vbCrLf & _
                    "                   , DS.acmWordNum + '-" & parAcpPayNo & "' As 條碼編號 " & vbCrLf

        ' Nothing is passed in the position where the V1 builders pass their inner column list, so
        ' DS gets its columns from GetAllActMainSql itself. The select above needs DS.acmYear,
        ' acmNo, acmNo1, acmMoney, acmWordNum and acmMonth from it.
        Dim mySqlMain As String = "  From (  " & vbCrLf
        mySqlMain &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, Nothing, -1, parAcmWordNum, "-1", Nothing, Nothing, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, _
                        -1, Nothing, Nothing, -1, Nothing, parWhereTxt _
                        , parOrderTxt, parVisaStageFlag)
        mySqlMain &= " ) DS  " & vbCrLf

        ' The select list comes before the From, with no outer Where, Group By or Order By, so
        ' every DS row produces exactly one output row.
        Return mySqlStr & mySqlMain

    End Function


    ''' <summary>
    ''' Passes all fifteen arguments to GetGen02Sql in order, including the visa stage flag, and
    ''' runs the text through GetDbTable.
    ''' </summary>
    Public Shared Function GetGen02DT(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNoPrv As Integer _
                                    , ByVal parAcpPayYear As Integer _
                                    , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As DataTable
        Dim mySqlStr As String = GetGen02Sql(parAcmYear _
                                    , parAcmNoPrv _
                                    , parAcpPayYear _
                                    , parAcpPayNo _
                                    , parAcmNo1 _
                                    , parAcmKidNum _
                                    , parAcmWordNum _
                                    , parAcmPassFlag _
                                    , parMarkUnitNo _
                                    , parWorkUnitNo _
                                    , parBgtUnitNo _
                                    , parSelectTxt _
                                    , parWhereTxt _
                                    , parOrderTxt _
                                    , parVisaStageFlag)


        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function


    ''' <summary>
    ''' 列印付款傳票用
    ''' </summary>
    Public Shared Function GetGen03Sql(ByVal parAcmYear As Integer _
                                              , Optional ByVal parAcmNo As Integer = 0 _
                                              , Optional ByVal parAcmNo1 As Integer = -1 _
                                              , Optional ByVal parAcpPayYear As Integer = 0 _
                                              , Optional ByVal parAcpPayNo As Integer = 0 _
                                              , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                              , Optional ByVal parAcmWordNum As String = Nothing _
                                              , Optional ByVal parAcmKidNum As String = Nothing _
                                              , Optional ByVal parAcpPassFlag As String = Nothing _
                                              , Optional ByVal parBgtDepCode As String = Nothing _
                                              , Optional ByVal parWorkDepCode As String = Nothing _
                                              , Optional ByVal parPlanLevel As Integer = 0 _
                                              , Optional ByVal parOulLevel As Integer = 0 _
                                              , Optional ByVal parSelectTxt As String = Nothing _
                                              , Optional ByVal parWhereTxt As String = Nothing _
                                              , Optional ByVal parOrderTxt As String = Nothing) As String
        ' Builds a detail query over the payment visa lines of one year. Each line is joined to
        ' its payment, main and sub-main records, and to the visa rows at each level, then to
        ' outlay and plan codes. Optional filters follow. The caller can replace the select list,
        ' and the returned text ends inside the Where clause, so the caller may append further
        ' conditions.
        Dim mySqlStr As String
        ' parSelectTxt must be a complete "Select ..." clause, because the From text is appended
        ' directly after it. With Nothing or "", the query selects every column of every joined
        ' table.
        If parSelectTxt <> Nothing Then
            mySqlStr = parSelectTxt
        Else
            mySqlStr = " Select * " & vbCrLf
        End If
        ' V joins only main-level lines, where acmNo1 and acmNo2 are both 0. V1 joins only when
        ' acmNo2 is 0, and V2 matches the full key. For example, a line with acmNo1 2 and acmNo2 0
        ' can pick up a V1 row but no V row. M and M1 use the acmNoPrv fallback, and M1 also
        ' matches the payment's acmNo1.
        mySqlStr &= " From actPayVisa PV Join  " & vbCrLf & _
                   "               actPay P On PV.acmYear=" & parAcmYear & " And P.acmYear =" & parAcmYear & " And PV.acmYear = P.acmYear And ISNULL(PV.acmNoPrv, PV.acmNo) = P.acmNo  " & vbCrLf & _
        "               And PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo  " & vbCrLf & _
        "           Left Join actVisa V On PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo And PV.acmNo1=0 and PV.acmNo2=0 " & vbCrLf & _
        "           Left Join actMain M On PV.acmYear = M.acmYear And IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo " & vbCrLf & _
        "           Left Join actMain1 M1 On PV.acmYear=M1.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=M1.acmNo And P.acmNo1=M1.acmNo1 " & vbCrLf & _
        "           Left Join actVisa1 V1 On PV.acmNo2=0 And PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1  " & vbCrLf & _
        "           Left Join actVisa2 V2 On PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2 " & vbCrLf

        mySqlStr &= " Left Join codOutlayCode O On IsNull(PV.acvOutlayCode,'') Like O.oulOutlayCode +'%' And IsNull(PV.acvOutlayYear,0) = O.codCodeVer "
        ' A positive parOulLevel limits outlay matches to codes whose oulLevel is at least N and
        ' whose oulLevelEnd is at most N. A value of 0 or less adds no limit.
        If parOulLevel > 0 Then
            mySqlStr &= " And O.oulLevel>= " & parOulLevel & " And O.oulLevelEnd<=" & parOulLevel
        End If
        mySqlStr &= " Left Join codPlanCode PN On  IsNull(PV.acvPlanCode,'') = PN.plnPlanCode And IsNull(PV.acvOutlayYear,0) = PN.codCodeVer "
        ' A positive parPlanLevel keeps plan matches whose plnLevel and plnLevelEnd are both at
        ' most N. A value of 0 or less adds no limit.
        If parPlanLevel > 0 Then
            mySqlStr &= " And PN.plnLevel<= " & parPlanLevel & " And PN.plnLevelEnd<=" & parPlanLevel
        End If
        mySqlStr &= " Where 1=1 "

        ' As in GetBaseGen01, a null or empty payment pass flag is compared as '0'. Both Nothing
        ' and "" skip the filter.
        If parAcpPassFlag <> Nothing Then
            mySqlStr &= "   And (ISNULL(NULLIF (P.acpPassFlag, ''),'0') = '" & Replace(parAcpPassFlag, "'", "''") & "') " & vbCrLf
        End If

        If parAcmKidNum <> Nothing Then
            mySqlStr &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf
        End If

        ' This builder compares only M.acmWordNum, while GetBaseGen01 compares the top word
        ' number, then the source word number, then the own word number.
        If parAcmWordNum <> Nothing Then
            mySqlStr &= "  And M.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf
        End If

        ' The work unit prefers the sub-main value when an M1 row exists. The budget unit takes
        ' the first non-null of M1 budget unit, M1 work unit, M budget unit and M work unit. For
        ' example, with no M1 row and a null M budget unit, the M work unit is compared.
        If parWorkDepCode <> Nothing Then
            mySqlStr &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & Replace(parWorkDepCode, "'", "''") & "'" & vbCrLf
        End If

        If parBgtDepCode <> Nothing Then
            mySqlStr &= " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & Replace(parBgtDepCode, "'", "''") & "'" & vbCrLf
        End If

        ' The filter uses the acmNoPrv fallback, so it finds lines filed under another main number
        ' whose previous main number is parAcmNo. 0 or less turns it off.
        If parAcmNo > 0 Then
            mySqlStr &= " And IsNull(PV.acmNoPrv, PV.acmNo) =" & parAcmNo & vbCrLf
        End If

        If parAcmNo1 > -1 Then
            mySqlStr &= " And  IsNull(PV.acmNo1, 0)= " & parAcmNo1 & vbCrLf
        End If

        If parAcpPayYear > 0 Then
            mySqlStr &= " And IsNull(PV.acpPayYear,0) =" & parAcpPayYear & vbCrLf
        End If

        If parAcpPayNo > 0 Then
            mySqlStr &= " And IsNull(PV.acpPayNo,0) =" & parAcpPayNo & vbCrLf
        End If

        ' parWhereTxt is added word for word after the built conditions, so it must begin with a
        ' space and a connector such as " And ".
        If parWhereTxt <> Nothing Then
            mySqlStr &= parWhereTxt
        End If

        Return mySqlStr
    End Function

    ''' <summary>
    ''' Passes 0 for parAcpPayNo1, parPlanLevel and parOulLevel, so the level limits are never
    ''' applied through this path. It then runs the text with no caller connection or transaction.
    ''' </summary>
    Public Shared Function GetGen03DT(ByVal parAcmYear As Integer _
, Optional ByVal parAcmNo As Integer = 0 _
, Optional ByVal parAcmNo1 As Integer = -1 _
, Optional ByVal parAcpPayYear As Integer = 0 _
, Optional ByVal parAcpPayNo As Integer = 0 _
, Optional ByVal parAcmWordNum As String = Nothing _
, Optional ByVal parAcmKidNum As String = Nothing _
, Optional ByVal parAcpPassFlag As String = Nothing _
, Optional ByVal parBgtDepCode As String = Nothing _
, Optional ByVal parWorkDepCode As String = Nothing _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim mySqlStr As String = GetGen03Sql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, 0, parAcmWordNum, parAcmKidNum, _
                                       parAcpPassFlag, parBgtDepCode, parWorkDepCode, 0, 0, parSelectTxt, parWhereTxt, parOrderTxt)

        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function


    ''' <summary>
    ''' 設公庫付款憑單核結單用這支就對
    ''' </summary>
    Public Shared Function GetGen06Sql(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNoPrv As Integer _
                                    , ByVal parAcpPayYear As Integer _
                                    , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As String
        ' Lists the prepaid payment visa lines of one main number in one year. Each line carries
        ' its payment data, plan and outlay names, and the main's effective word number. The year
        ' and main number are always filtered. acmNo1, pay year and pay number are filtered when
        ' they pass their thresholds.
        Dim mySqlStr As String = ""
        ' The acmWordNum subquery returns the first non-null of the top, source and own word
        ' numbers of the main record at acmNoPrv, or at acmNo when acmNoPrv is null. Top 1 keeps
        ' it scalar. Distinct removes repeated rows when several joined code rows yield the same
        ' selected values.
        mySqlStr = " Select Distinct  " & vbCrLf & _
        "                 PV.acmYear, PV.acmNo, PV.acpPayYear, PV.acpPayNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2 " & vbCrLf & _
        "               , PV.acvNo2, PV.acvSubNo, PV.acmNoPrv, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
        "               , PV.acvMoney, PV.acvMemo " & vbCrLf & _
        "               , PV.acvPassMoney, PV.acvPassAdjustMoney  " & vbCrLf & _
        "               , P.acpProdVisaKind, P.acpMarkDate, P.acpMemo   " & vbCrLf & _
        "               , PN.plnPlanName As PlanName , O.oulOutlayName As OulName    " & vbCrLf & _
        "               , ( Select Top 1 IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) From actMain M Where M.acmYear =PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) ) As acmWordNum " & vbCrLf & _
               "       FROM actPayVisa  PV  " & vbCrLf & _
               "               Left Join actPay P On P.acmYear = PV.acmYear And P.acmNo=PV.acmNo and P.acmNo1=PV.acmNo1 and P.acpPayYear =PV.acpPayYear and P.acpPayNo=PV.acpPayNo " & vbCrLf

        mySqlStr &= " Left Join codAccKindName K On   IsNull(PV.acvAccKind, '') = K.accKind    " & vbCrLf
        mySqlStr &= " Left Join codBgtOrigin BO On   IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        mySqlStr &= " Left Join codPlanCode PN On   IsNull( PV.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        ' Unlike the plan join above, this join has no IsNull, so a line with a null outlay code
        ' or year gets a null OulName.
        mySqlStr &= " Left Join codOutlayCode O On  PV.acvOutlayCode = O.oulOutlayCode   And PV.acvOutlayYear = O.codCodeVer   " & vbCrLf
        mySqlStr &= " Left Join codBizName BZ On  IsNull(PV.acvBizCode,'' ) = BZ.BizCode  And IsNull(PV.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf
        mySqlStr &= " Left Join codDepartName BD On  BD.dptCode  = IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo)   " & vbCrLf


        ' These conditions test P columns, so lines with no matching actPay row are excluded, even
        ' though P is left-joined. A null acvPrePayFlag counts as '0', so only lines explicitly
        ' flagged '1' remain.
        mySqlStr &= " Where P.acmYear=" & parAcmYear & vbCrLf
        mySqlStr &= " And P.acmNo=" & parAcmNoPrv & " And IsNull(acvPrePayFlag,'0') = '1' " & vbCrLf

        ' -1 skips this filter, and 0 restricts the result to rows whose acmNo1 is 0.
        If parAcmNo1 > -1 Then
            mySqlStr &= " And P.acmNo1=" & parAcmNo1 & vbCrLf
        End If

        If parAcpPayYear > 0 Then
            mySqlStr &= " And P.acpPayYear=" & parAcpPayYear & vbCrLf
        End If

        ' This filter applies for any value of 0 or more, so passing 0 restricts the result to pay
        ' number 0. Only a negative value removes the filter.
        If parAcpPayNo > -1 Then
            mySqlStr &= " And P.acpPayNo=" & parAcpPayNo & vbCrLf
        End If

        Return mySqlStr

    End Function

    ''' <summary>
    ''' Passes all fifteen arguments to GetGen06Sql in order and runs the resulting text through
    ''' GetDbTable.
    ''' </summary>
    Public Shared Function GetGen06DT(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNoPrv As Integer _
                                    , ByVal parAcpPayYear As Integer _
                                    , ByVal parAcpPayNo As Integer _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2") As DataTable
        Dim mySqlStr As String = GetGen06Sql(parAcmYear _
                                            , parAcmNoPrv _
                                            , parAcpPayYear _
                                            , parAcpPayNo _
                                         , parAcmNo1 _
                                         , parAcmKidNum _
                                         , parAcmWordNum _
                                         , parAcmPassFlag _
                                         , parMarkUnitNo _
                                         , parWorkUnitNo _
                                         , parBgtUnitNo _
                                         , parSelectTxt _
                                         , parWhereTxt _
                                         , parOrderTxt _
                                         , parVisaStageFlag)


        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function

    ''' <summary>
    ''' Lists the product detail of main records from GetAllActMainSql. Each DS row is left-joined
    ''' to its main-product and detail-product rows and labelled with outlay and plan names. There
    ''' is no grouping, so each matching detail row becomes its own output row, and a record with no
    ''' detail rows still appears once with null product columns.
    ''' </summary>
    Public Shared Function GetGen07Sql(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2" _
                                     , Optional parBaseAcmKidNum As String = Nothing) As String
        Dim mySelectSql As String = ""
        ' The budget unit falls back through M1 budget, M1 work, M budget and M work unit. The
        ' Case expressions take the product kinds from M1 whenever an M1 row exists, even when
        ' M1's value is null, unlike the IsNull columns. acmNo1 becomes 0 without M1, so the
        ' product joins below look for rows with acmNo1 0.
        Dim myInnerSelectSql As String = " SELECT Distinct Top 1 percent     " & vbCrLf & _
        "           IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo, M.acmKidNum " & vbCrLf & _
        "         , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay    " & vbCrLf & _
        "         , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo   " & vbCrLf & _
        "         , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo  " & vbCrLf & _
        "         , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf & _
         "         , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind  " & vbCrLf & _
         "         , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind  " & vbCrLf & _
         "         , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind  " & vbCrLf & _
         "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
         "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf & _
         "         ,  M.acmPassFlag , X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum  " & vbCrLf & _
         "         , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  X.acmMoney) as acmMoney  " & vbCrLf & _
         "         , IsNull(M1.acmMemo, M.acmMemo) As acmMemo, IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf & _
         "         , WD.dptName As DepName, IsNull(V1.acvMemo, V.acvMemo) As acvMemo " & vbCrLf

        ' The outer select reads DS.acmMarkDate, DepName, acmMemo, acvMemo, acvPlanCode and
        ' acvOutlayCode, so the inner list above must keep those aliases.
        Dim mySqlMain As String = " Select DS.acmWordNum, DS.acmMarkDate, DS.DepName, DS.acmMemo, DS.acvMemo " & vbCrLf & _
                "             , MP.acmProdFactory, MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf & _
            "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf & _
            "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1, DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf & _
            "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3, DP.acdMemo  " & vbCrLf & _
            "             , O.oulOutlayName, PN.plnPlanName, acvPlanCode, acvOutlayCode " & vbCrLf & _
            "     From ( " & vbCrLf
        ' This is the only builder here that passes an extra final argument, parBaseAcmKidNum,
        ' after the visa stage flag.
        mySqlMain &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, Nothing, -1, parAcmWordNum, "-1", Nothing, Nothing, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, Nothing, Nothing, -1, myInnerSelectSql, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum)
        mySqlMain &= " ) DS " & vbCrLf

        ' MP and DP are each keyed only on year, acmNo and acmNo1, with no key between them. A
        ' record with one MP row and three DP rows yields three rows, each repeating the MP
        ' factory columns.
        mySqlMain &= " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And MP.acmNo1=DS.acmNo1  " & vbCrLf
        mySqlMain &= " Left Join actDtlProd  DP On DP.acmYear =DS.acmYear And DP.acmNo=DS.acmNo And DP.acmNo1=DS.acmNo1  " & vbCrLf

        ' These joins go after the product joins, and nothing is appended after them, so the
        ' returned text ends here with no Group By or Order By.
        mySelectSql &= " Left Join codOutlayCode O On IsNull(DS.acvOutlayCode,'') = O.oulOutlayCode   And IsNull(DS.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        mySelectSql &= " Left Join codPlanCode PN On  IsNull(DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf

        mySqlMain &= mySelectSql

        Return mySqlMain

    End Function

    ''' <summary>
    ''' Passes all thirteen arguments, including parBaseAcmKidNum, to GetGen07Sql in order and runs
    ''' the text through GetDbTable.
    ''' </summary>
    Public Shared Function GetGen07DT(ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As Integer = -1 _
                                     , Optional ByVal parMarkUnitNo As String = Nothing _
                                     , Optional ByVal parWorkUnitNo As String = Nothing _
                                     , Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parAcmNo1 As Integer = -1 _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                                     , Optional parVisaStageFlag As String = "2" _
                                     , Optional parBaseAcmKidNum As String = Nothing) As DataTable
        Dim mySqlStr As String = GetGen07Sql(parAcmYear _
                                       , parAcmKidNum _
                                       , parAcmWordNum _
                                       , parAcmPassFlag _
                                       , parMarkUnitNo _
                                       , parWorkUnitNo _
                                       , parBgtUnitNo _
                                       , parAcmNo1 _
                                       , parSelectTxt _
                                       , parWhereTxt _
                                       , parOrderTxt _
                                       , parVisaStageFlag _
                                       , parBaseAcmKidNum)


        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Return ToolsFun.MsDbFun.GetDbTable(mySqlStr, Nothing, conn, trans)
    End Function
End Class
