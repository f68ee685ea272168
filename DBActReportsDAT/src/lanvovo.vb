Option Strict Off
Imports ToolsFun.MsDbFun
Imports System.Data.SqlClient

''' <summary>
''' Builds SQL text for accounting reports and runs it through GetDbTable to return DataTables. Each
''' report has a Sql function that concatenates a query from its optional filter arguments, and a DT
''' function that calls it and passes the text to GetDbTable. lanvovo sums payment visa amounts per
''' year, outlay code and plan code. ReportProd wraps a base document query as the derived table DS,
''' then joins product header and detail rows and outlay and plan code names onto it. Every function
''' is Shared and keeps no state between calls, so each query depends only on its arguments and the
''' database.
''' </summary>
Public Class lanvovo

    ''' <summary>
    ''' 取得前端傳入的 ParTxt 資料值 
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    Shared Function GetGen01Sql(ByVal parAcmYear As Int32,
                           Optional parAcmKidNum As String = Nothing,
                           Optional parAcmWordNum As String = Nothing,
                           Optional parAcmPassFlag As Integer = -1,
                           Optional parMarkUnitNo As String = Nothing,
                           Optional parWorkUnitNo As String = Nothing,
                           Optional parBgtUnitNo As String = Nothing,
                           Optional parAcmNo1 As Integer = -1,
                           Optional parSelectTxt As String = Nothing,
                           Optional parWhereTxt As String = Nothing,
                           Optional parOrderTxt As String = Nothing,
                           Optional parVisaStageFlag As String = "2"
                           ) As String

        ' The query is assembled in fixed order: select list, From and joins, Where 1=1, optional
        ' filters, then Group By. A new filter must be appended after the Where and before the
        ' Group By.
        Dim strSQL = ""

        ' Every column outside the Group By keys is wrapped in an aggregate. A new plain column
        ' must be added to the Group By list as well. The memo falls back to the pay memo when no
        ' visa memo exists. The kind column shows the literal label only when the largest
        ' acpProdVisaKind is '1', with null read as '0'. OulName1 picks a level-1 outlay name
        ' whose code is a prefix of the row's outlay code for the same code version. For example,
        ' a row code 0301 matches a level-1 code 03 through Like '03%'.
        strSQL = " Select Max(M.acmWordNum) As acmWordNum, PV.acvOutlayYear, PV.acvOutlayCode, PV.acvPlanCode     " & vbCrLf &
                  "             , PV.acmYear, Max(PN.plnPlanName) As PlanName, Max(O.oulOutlayName) As OulName   " & vbCrLf &
                  "             , Sum(acvMoney) As acvMoney, IsNull(Max(acvMemo), Max(acpMemo)) As acvMemo, Max(acmMonth) As acmMonth  " & vbCrLf &
                  "             , (Case When IsNull(Max(acpProdVisaKind),'0')='1' Then '零用金支付' Else '' End)  AS acpProdVisaKind " & vbCrLf &
                  "             , (Select Top 1  oulOutlayName From codOutlayCode Where codCodeVer= PV.acvOutlayYear And PV.acvOutlayCode Like  oulOutlayCode + '%' and oulLevel =1  ) As OulName1 "

        ' The year is applied in the inner join's On clause to both tables, which filters rows the
        ' same way a Where condition would. A visa row links to its pay record through acmNoPrv
        ' when that is set, and otherwise through its own acmNo. actMain is left-joined, so pay
        ' rows without a main record still count, but the M.* filters below compare against null
        ' for them and drop them.
        strSQL &= " From actPayVisa PV Join  " & vbCrLf &
                  "               actPay P On PV.acmYear=" & parAcmYear & " And P.acmYear =" & parAcmYear & " And PV.acmYear = P.acmYear And ISNULL(PV.acmNoPrv, PV.acmNo) = P.acmNo  " & vbCrLf &
                  "               And PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo  " & vbCrLf &
                  "           Left Join actMain M ON P.acmYear = M.acmYear And P.acmNo = M.acmNo  " & vbCrLf

        ' Null outlay and plan codes are turned into '' and year 0 before matching. A visa line
        ' with no code therefore still appears, with null names, unless a code row is keyed that
        ' way.
        strSQL &= " Left Join codOutlayCode O On IsNull(PV.acvOutlayCode,'') = O.oulOutlayCode  " & " And IsNull(PV.acvOutlayYear,0) = O.codCodeVer  "
        strSQL &= " Left Join codPlanCode PN On  IsNull(PV.acvPlanCode,'') = PN.plnPlanCode  " & " And IsNull(PV.acvOutlayYear,0) = PN.codCodeVer "
        ' Where 1=1 lets each optional filter start with " And " whatever filters come before it.
        strSQL &= " Where 1=1 "

        ' -1 is the "no filter" value. Null and empty pass flags are both read as '0', so
        ' parAcmPassFlag 0 matches rows whose acpPassFlag is null, '' or '0'.
        If parAcmPassFlag > -1 Then
            strSQL &= "   And (ISNULL(NULLIF (P.acpPassFlag, ''),'0') = '" & parAcmPassFlag & "') " & vbCrLf
        End If

        ' In VB a string compared with Nothing is treated as empty, so both Nothing and "" skip
        ' this filter. Single quotes are doubled so the value stays within the SQL string literal.
        If parAcmKidNum <> Nothing Then
            strSQL &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            strSQL &= "  And M.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf
        End If

        If parMarkUnitNo <> Nothing Then
            strSQL &= " And M.acmMarkUnitNo = '" & Replace(parMarkUnitNo, "'", "''") & "'" & vbCrLf
        End If

        If parWorkUnitNo <> Nothing Then
            strSQL &= " And M.acmWorkUnitNo = '" & Replace(parWorkUnitNo, "'", "''") & "'" & vbCrLf
        End If

        ' The budget unit falls back to the work unit when it is null, matching how the unit is
        ' shown elsewhere in these reports.
        If parBgtUnitNo <> Nothing Then
            strSQL &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) = '" & Replace(parBgtUnitNo, "'", "''") & "'" & vbCrLf
        End If

        ' A null acmNo1 counts as 0, so parAcmNo1 = 0 selects visa rows with no acmNo1 as well as
        ' rows where it is 0.
        If parAcmNo1 > -1 Then
            strSQL &= " And  IsNull(PV.acmNo1, 0)= " & parAcmNo1 & vbCrLf
        End If

        ' Each output row is one year, outlay year, plan code and outlay code combination.
        ' acmWordNum and the names are Max values across the rows in that group.
        strSQL &= " Group By " & vbCrLf &
                  "           PV.acmYear, PV.acvOutlayYear " & vbCrLf &
                  "         , PV.acvPlanCode, PV.acvOutlayCode  " & vbCrLf

        Return strSQL

    End Function

    ''' <summary>
    ''' 取得資料
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <returns></returns>
    Public Shared Function GetGen01DT(ByVal parAcmYear As Int32,
                       Optional parAcmKidNum As String = Nothing,
                       Optional parAcmWordNum As String = Nothing,
                       Optional parAcmPassFlag As Integer = -1,
                       Optional parMarkUnitNo As String = Nothing,
                       Optional parWorkUnitNo As String = Nothing,
                       Optional parBgtUnitNo As String = Nothing,
                       Optional parAcmNo1 As Integer = -1,
                       Optional parSelectTxt As String = Nothing,
                       Optional parWhereTxt As String = Nothing,
                       Optional parOrderTxt As String = Nothing,
                       Optional parVisaStageFlag As String = "2"
                       ) As DataTable

        ' The query text is built from the same filters, then run with a connection and
        ' transaction that both start as Nothing.
        Dim strSQL = GetGen01Sql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt)
        Dim cn As SqlConnection = Nothing, tran As SqlTransaction = Nothing

        ' This loader takes no connection argument, so GetDbTable always receives Nothing for both
        ' the connection and the transaction here.
        Return GetDbTable(strSQL, , cn, tran)

    End Function


End Class

''' <summary>
''' Product-purchase report queries. Each Sql function selects from a document query wrapped as DS
''' and left-joins actMainProd and actDtlProd on year, number and acmNo1, plus code tables for
''' names. The DT functions forward their arguments and an optional caller-supplied connection to
''' GetDbTable.
''' </summary>
Public Class ReportProd

    ''' <summary>
    ''' 取得前端傳入的 ParTxt 資料值 
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    Public Shared Function GetProd01Sql(ByVal parAcmYear As Int32,
                           Optional parAcmKidNum As String = Nothing,
                           Optional parAcmWordNum As String = Nothing,
                           Optional parAcmPassFlag As Integer = -1,
                           Optional parMarkUnitNo As String = Nothing,
                           Optional parWorkUnitNo As String = Nothing,
                           Optional parBgtUnitNo As String = Nothing,
                           Optional parAcmNo1 As Integer = -1,
                           Optional parSelectTxt As String = Nothing,
                           Optional parWhereTxt As String = Nothing,
                           Optional parOrderTxt As String = Nothing,
                           Optional parVisaStageFlag As String = "2",
                           Optional parBaseAcmKidNum As String = Nothing
                           ) As String

        ' strWhere collects the trailing joins, the Where clause and the Order By, and is appended
        ' after the DS joins as one piece.
        Dim strWhere = ""
        ' This is the column list handed to GetAllActMainSql. For most columns it prefers the M1
        ' and V1 values and falls back to M and V through IsNull. For the three product kind
        ' columns, the source is chosen by whether M1.acmNo1 is null. acmNo1 becomes 0 when there
        ' is no M1 row, and that 0 is what the MP and DP joins below match on. The aliases M, M1,
        ' V, V1, X and WD are not declared here, so the query this text goes into must define
        ' them.
        Dim strselect = " SELECT Distinct Top 100 percent     " & vbCrLf &
                  "           IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo, M.acmKidNum " & vbCrLf &
                  "         , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay    " & vbCrLf &
                  "         , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo   " & vbCrLf &
                  "         , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo  " & vbCrLf &
                  "         , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf &
                  "         , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind  " & vbCrLf &
                  "         , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind  " & vbCrLf &
                  "         , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind  " & vbCrLf &
                  "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf &
                  "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf &
                  "         ,  M.acmPassFlag , X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum  " & vbCrLf &
                  "         , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  X.acmMoney) as acmMoney  " & vbCrLf &
                  "         , IsNull(M1.acmMemo, M.acmMemo) As acmMemo, IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf &
                  "         , WD.dptName As DepName, IsNull(V1.acvMemo, V.acvMemo) As acvMemo " & vbCrLf

        ' The outer select reads from DS and the joined product tables. Each DS row repeats once
        ' per matching detail row in actDtlProd.
        Dim strSQL = " Select DS.acmWordNum, DS.acmMarkDate, DS.DepName, DS.acmMemo, DS.acvMemo " & vbCrLf &
                  "             , MP.acmProdFactory, MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf &
                  "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf &
                  "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf &
                  "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1, DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf &
                  "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3, DP.acdMemo  " & vbCrLf &
                  "             , O.oulOutlayName, PN.plnPlanName, acvPlanCode, acvOutlayCode " & vbCrLf &
                  "     From ( " & vbCrLf

        ' The document query built by GetAllActMainSql is placed inside the parentheses opened
        ' above and becomes DS, so it must be a complete SELECT with no trailing clauses that
        ' break a derived table. strselect, parVisaStageFlag and parBaseAcmKidNum are passed
        ' through to it.
        strSQL &= DB.BaseSql.DAT.BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, 0, -1, parAcmWordNum, "-1", 0,
                                                0, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, 0,
                                                0,
                                                -1, strselect, Nothing, Nothing, parVisaStageFlag, parBaseAcmKidNum, Nothing, "")

        strSQL &= " ) DS " & vbCrLf
        ' These are left joins, so documents without product header or detail rows still appear,
        ' with null product columns. The match includes acmNo1, so header and detail rows must
        ' carry the same acmNo1 that DS reports.
        strSQL &= " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And MP.acmNo1=DS.acmNo1  " & vbCrLf
        strSQL &= " Left Join actDtlProd  DP On DP.acmYear =DS.acmYear And DP.acmNo=DS.acmNo And DP.acmNo1=DS.acmNo1  " & vbCrLf

        ' Null codes are compared as '' and year 0, the same way as in GetGen01Sql. These joins
        ' must stay ahead of the Where text in strWhere.
        strWhere &= " Left Join codOutlayCode O On IsNull(DS.acvOutlayCode,'') = O.oulOutlayCode  " & " And IsNull(DS.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        strWhere &= " Left Join codPlanCode PN On  IsNull(DS.acvPlanCode,'') = PN.plnPlanCode  " & " And IsNull(DS.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf


        ' parWhereTxt is appended directly after Where 1=1, so it must start with a connector such
        ' as " And ". It can use the DS, MP, DP, O and PN aliases.
        strWhere &= " Where 1=1 "
        If parWhereTxt <> Nothing Then
            strWhere &= parWhereTxt
        End If


        ' An Order By is always emitted. Without parOrderTxt it orders by column position 1, which
        ' is DS.acmWordNum.
        strWhere &= " Order By  "
        If parOrderTxt <> Nothing Then
            strWhere &= parOrderTxt
        Else
            strWhere &= " 1 "
        End If

        strSQL &= strWhere

        Return strSQL

    End Function

    ''' <summary>
    ''' 取得資料
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <returns></returns>
    Public Shared Function GetProd01DT(ByVal parAcmYear As Int32,
                       Optional parAcmKidNum As String = Nothing,
                       Optional parAcmWordNum As String = Nothing,
                       Optional parAcmPassFlag As Integer = -1,
                       Optional parMarkUnitNo As String = Nothing,
                       Optional parWorkUnitNo As String = Nothing,
                       Optional parBgtUnitNo As String = Nothing,
                       Optional parAcmNo1 As Integer = -1,
                       Optional parSelectTxt As String = Nothing,
                       Optional parWhereTxt As String = Nothing,
                       Optional parOrderTxt As String = Nothing,
                       Optional parVisaStageFlag As String = "2",
                       Optional parBaseAcmKidNum As String = Nothing,
                       Optional parCn As SqlConnection = Nothing
                       ) As DataTable

        ' All filters, including parVisaStageFlag and parBaseAcmKidNum, are forwarded. The
        ' caller's connection, which may be Nothing, goes to GetDbTable with no transaction.
        Dim strSQL = GetProd01Sql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum)
        Dim tran As SqlTransaction = Nothing

        Return GetDbTable(strSQL, , parCn, tran)

    End Function

    ''' <summary>
    ''' 取得前端傳入的 ParTxt 資料值:業務費用明細表
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    Public Shared Function GetProdDataSql(ByVal parAcmYear As Int32,
                           Optional parAcmKidNum As String = Nothing,
                           Optional parAcmWordNum As String = Nothing,
                           Optional parAcmPassFlag As Integer = -1,
                           Optional parMarkUnitNo As String = Nothing,
                           Optional parWorkUnitNo As String = Nothing,
                           Optional parBgtUnitNo As String = Nothing,
                           Optional parAcmNo1 As Integer = -1,
                           Optional parSelectTxt As String = Nothing,
                           Optional parWhereTxt As String = Nothing,
                           Optional parOrderTxt As String = Nothing,
                           Optional parVisaStageFlag As String = "2",
                           Optional parBaseAcmKidNum As String = Nothing
                           ) As Object

        ' strWhere stays empty in this function, so appending it after the Order By adds nothing.
        Dim strWhere = ""
        ' Distinct removes the duplicate rows caused by the base query's join to actVisa, which
        ' yields one row per visa line for the same document. acdProdUnit and acdProdPrice appear
        ' twice in the column list.
        Dim strSQL = " Select Distinct DS.acmWordNum, DS.acmMarkDate, DS.WorkDepName, DS.BgtDepName, DS.acmMemo " & vbCrLf &
                  "             , MP.acmProdFactory, MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf &
                  "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf &
                  "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf &
                  "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1 " & vbCrLf &
                  "             , DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf &
                  "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3 " & vbCrLf &
                  "             , DP.acdMemo, DP.acdProdUnit, DP.acdProdPrice, DP.acdNo, DS.acmProdDepCode, DS.baiName   " & vbCrLf &
                  "     From ( " & vbCrLf


        ' DS is built by GetProdBaseSql, not GetAllActMainSql. Its acmNo1 is always 0, so only
        ' product rows stored with acmNo1 = 0 join below.
        strSQL &= GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo)

        strSQL &= " ) DS " & vbCrLf

        strSQL &= " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And MP.acmNo1=DS.acmNo1  " & vbCrLf
        strSQL &= " Left Join actDtlProd  DP On DP.acmYear =DS.acmYear And DP.acmNo=DS.acmNo And DP.acmNo1=DS.acmNo1  " & vbCrLf

        ' Detail rows come out in acdNo order across the whole result, not grouped by document.
        strSQL &= " Order By DP.acdNo "

        strSQL &= strWhere

        Return strSQL

    End Function

    ''' <summary>
    ''' 取得前端傳入的 ParTxt 資料值:業務費用摘要表
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    Public Shared Function GetProdSubjectDataSql(ByVal parAcmYear As Int32,
                           Optional parAcmKidNum As String = Nothing,
                           Optional parAcmWordNum As String = Nothing,
                           Optional parAcmPassFlag As Integer = -1,
                           Optional parMarkUnitNo As String = Nothing,
                           Optional parWorkUnitNo As String = Nothing,
                           Optional parBgtUnitNo As String = Nothing,
                           Optional parAcmNo1 As Integer = -1,
                           Optional parSelectTxt As String = Nothing,
                           Optional parWhereTxt As String = Nothing,
                           Optional parOrderTxt As String = Nothing,
                           Optional parVisaStageFlag As String = "2",
                           Optional parBaseAcmKidNum As String = Nothing
                           ) As Object

        Dim strWhere = ""
        Dim strselect = ""
        ' Lines starting with "--" are T-SQL line comments that end at each vbCrLf, so only those
        ' lines are ignored and the real column list begins at Distinct. Removing a vbCrLf would
        ' comment out the text after it. Tel takes the first payee row whose payCode equals the
        ' document's acmEmpNo and whose payKind is '1', using payTel2 when payTel1 is null.
        ' L1PlanName is blank for plan codes starting with 321. Otherwise it is the lowest-sorting
        ' plan code that prefixes the row's code: for plan 1102, candidates 1, 11 and 1102 sort
        ' with 1 first.
        Dim strSQL = " Select " & vbCrLf &
                  "--         DS.acmWordNum, DS.acmMarkDate, DS.DepName, DS.acmMemo, DS.acvMemo  " & vbCrLf &
                  " --            , MP.acmProdFactory, MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf &
                  " --            , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf &
                  " --            , DP.acdProdPrice, DP.acdMoney " & vbCrLf &
                  " --            , DP.acdProdPriceFac1, DP.acdProdMoneyFac1, DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf &
                  " --            , DP.acdProdPriceFac3, DP.acdProdMoneyFac3, DP.acdMemo  " & vbCrLf &
                  "     Distinct acvPlanCode, PN.plnPlanName, O.oulOutlayCode, O.oulOutlayName, O.oulLevel, plnAliasNo " & vbCrLf &
                  "                 , K.accKindName, acvOutlayYear, acvPrePayFlag, DS.acmMoney " & vbCrLf &
                  "                 , (Select  Top 1 IsNull(payTel1, payTel2) As Tel From basPayName Where payCode=DS.acmEmpNo And payKind='1') As Tel " & vbCrLf &
                  "                 , (case when ds.acvPlancode like '321%' then '' else (Select Top 1 plnPlanName From codPlanCode PN Where PN.codcodever=ds.acvoutlayyear and ds.acvPlancode like  pn.plnplancode +'%' order by plnplancode) end ) as L1PlanName " & vbCrLf &
                  "     From ( " & vbCrLf


        strSQL &= GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo)

        strSQL &= " ) DS " & vbCrLf

        ' These joins are disabled by the leading "--". The vbCrLf at the end of each line keeps
        ' the comment from swallowing the joins that follow.
        strSQL &= "-- Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And MP.acmNo1=DS.acmNo1  " & vbCrLf
        strSQL &= "-- Left Join actDtlProd  DP On DP.acmYear =DS.acmYear And DP.acmNo=DS.acmNo And DP.acmNo1=DS.acmNo1  " & vbCrLf

        ' The outlay join matches by prefix, so one DS row joins its own outlay code and every
        ' ancestor code. For example, 0301 matches both 03 and 0301. The Where clause then limits
        ' these rows by level, and Distinct collapses the repeats.
        strWhere &= "  Left Join codOutlayCode O On IsNull(DS.acvOutlayCode,'') Like O.oulOutlayCode  +'%'" & " And IsNull(DS.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf

        strWhere &= " Left Join codPlanCode PN On  IsNull(DS.acvPlanCode,'') = PN.plnPlanCode  " & " And IsNull(DS.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf

        ' This join goes straight into strSQL, so in the final text it comes before the O and PN
        ' joins held in strWhere. All three are left joins, so that order does not change the
        ' rows.
        strSQL &= " Left Join codAccKindName  K On K.accKind =DS.acvAccKind   " & vbCrLf

        ' When the outlay code is not empty, a row is kept only if its matched outlay level is 1
        ' or 2. An unmatched row has a null level, fails the comparison and is dropped. When the
        ' code is empty, a null level is treated as 2, so the row survives with null outlay
        ' columns.
        strWhere &= " Where 1=1 And (Case When IsNull(DS.acvOutlayCode,'') <>'' Then OulLevel Else IsNull(OulLevel,2) End)<=2 "
        If parWhereTxt <> Nothing Then
            strWhere &= parWhereTxt
        End If
        ' The default order groups rows by plan code and then lists outlay codes under it,
        ' ancestors before their children because the codes are prefixes.
        strWhere &= " Order By  "
        If parOrderTxt <> Nothing Then
            strWhere &= parOrderTxt
        Else
            strWhere &= " acvPlanCode, oulOutlayCode "
        End If

        strSQL &= strWhere

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the document-level query used as DS by both product reports. actMain is inner-joined
    ''' to actVisa, giving one row per visa line. Department names are taken for the work unit and
    ''' for the budget unit, with the budget unit falling back to the work unit. acmNo1 is the
    ''' constant 0.
    ''' </summary>
    Private Shared Function GetProdBaseSql(ByVal parAcmYear As Int32,
                           Optional parAcmKidNum As String = Nothing,
                           Optional parAcmWordNum As String = Nothing,
                           Optional parAcmPassFlag As Integer = -1,
                           Optional parMarkUnitNo As String = Nothing,
                           Optional parWorkUnitNo As String = Nothing,
                           Optional parBgtUnitNo As String = Nothing,
                           Optional parAcmNo1 As Integer = -1,
                           Optional parSelectTxt As String = Nothing,
                           Optional parWhereTxt As String = Nothing,
                           Optional parOrderTxt As String = Nothing
                           ) As String

        ' Top 100 Percent with Distinct returns every distinct row. The column names here are the
        ' ones the outer selects read through DS, so renaming one breaks those callers.
        Dim strSQL = " SELECT Distinct Top 100 Percent     " & vbCrLf &
                     "           M.acmYear, M.acmNo, V.acvOutlayYear, V.acvOutlayCode " & vbCrLf &
                     "           , V.acvPlanCode, V.acvAccKind , V.acvPrePayFlag  " & vbCrLf &
                     "           , M.acmWordNum, M.acmMarkDate " & vbCrLf &
                     "           , M.acmEmpNo, M.acmMemo, 0 As acmNo1 " & vbCrLf &
                     "           , WD.dptName As WorkDepName, BD.dptName As BgtDepName , V.acvMemo " & vbCrLf &
                     "           , M.acmProdDepCode, baiName, M.acmMoney  " & vbCrLf

        strSQL &= "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        strSQL &= " LEFT OUTER JOIN codDepartName WD On M.acmWorkUnitNo = WD.dptCode " & vbCrLf
        strSQL &= " LEFT OUTER JOIN codDepartName BD ON IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) = BD.dptCode " & vbCrLf
        ' The base item name matches only when both the product department code and the base items
        ' kind code match. Otherwise baiName is null.
        strSQL &= " Left Join codBaseItems BI On  M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode "

        ' The year filter is always applied. The optional filters below each start with " And ".
        strSQL &= " Where 1=1 " & " And   M.acmYear =" & parAcmYear

        ' Here a null pass flag becomes '', which equals no numeric value. So parAcmPassFlag 0
        ' excludes null-flag documents, unlike GetGen01Sql, where null and empty count as '0'.
        If parAcmPassFlag > -1 Then
            strSQL &= "   And (ISNULL(M.acmPassFlag,'') = '" & parAcmPassFlag & "') " & vbCrLf
        End If

        If parAcmKidNum <> Nothing Then
            strSQL &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf
        End If
        If parWorkUnitNo <> Nothing Then
            strSQL &= " And  M.acmWorkUnitNo  = '" & Replace(parWorkUnitNo, "'", "''") & "'" & vbCrLf
        End If

        If parBgtUnitNo <> Nothing Then
            strSQL &= " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & Replace(parBgtUnitNo, "'", "''") & "'" & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            strSQL &= "  And M.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf
        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' 取得資料:業務費用明細表
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <returns></returns>
    Public Shared Function GetProdDataDT(ByVal parAcmYear As Int32,
                       Optional parAcmKidNum As String = Nothing,
                       Optional parAcmWordNum As String = Nothing,
                       Optional parAcmPassFlag As Integer = -1,
                       Optional parMarkUnitNo As String = Nothing,
                       Optional parWorkUnitNo As String = Nothing,
                       Optional parBgtUnitNo As String = Nothing,
                       Optional parAcmNo1 As Integer = -1,
                       Optional parSelectTxt As String = Nothing,
                       Optional parWhereTxt As String = Nothing,
                       Optional parOrderTxt As String = Nothing,
                       Optional parVisaStageFlag As String = "2",
                       Optional parBaseAcmKidNum As String = Nothing,
                       Optional parCn As SqlConnection = Nothing
                       ) As DataTable

        ' The empty argument position leaves parVisaStageFlag at its default. The Object result is
        ' assigned to a String before it is passed to GetDbTable.
        Dim strSQL As String = GetProdDataSql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, , parBaseAcmKidNum)
        Dim tran As SqlTransaction = Nothing

        Return GetDbTable(strSQL, , parCn, tran)

    End Function

    ''' <summary>
    ''' 取得資料:業務費用摘要表
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <returns></returns>
    Public Shared Function GetProdSubjectDataDT(ByVal parAcmYear As Int32,
                       Optional parAcmKidNum As String = Nothing,
                       Optional parAcmWordNum As String = Nothing,
                       Optional parAcmPassFlag As Integer = -1,
                       Optional parMarkUnitNo As String = Nothing,
                       Optional parWorkUnitNo As String = Nothing,
                       Optional parBgtUnitNo As String = Nothing,
                       Optional parAcmNo1 As Integer = -1,
                       Optional parSelectTxt As String = Nothing,
                       Optional parWhereTxt As String = Nothing,
                       Optional parOrderTxt As String = Nothing,
                       Optional parVisaStageFlag As String = "2",
                       Optional parBaseAcmKidNum As String = Nothing,
                       Optional parCn As SqlConnection = Nothing
                       ) As DataTable

        ' Same forwarding as GetProdDataDT. parWhereTxt and parOrderTxt reach
        ' GetProdSubjectDataSql, where they are added after the level filter and replace the
        ' default order.
        Dim strSQL As String = GetProdSubjectDataSql(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt, , parBaseAcmKidNum)
        Dim tran As SqlTransaction = Nothing

        Return GetDbTable(strSQL, , parCn, tran)

    End Function

End Class
