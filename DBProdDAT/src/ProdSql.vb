Imports DB.Base.DAT
Imports DB.Param.DAT
Imports DB.Acc.DAT
Imports System.Data.SqlClient

''' <summary>
''' Shared functions that only assemble SQL Server SELECT text by string concatenation and return
''' it; nothing here opens a connection or runs a query, so the caller executes the result. Integer
''' arguments are written into the text as bare numbers, and string arguments that become literals
''' have each single quote doubled. Every builder starts its WHERE with fixed key filters and then
''' adds optional ones, so any caller text appended later must begin with " And ".
''' </summary>
Public Class ProdSql


#Region "Prod"
    ''' <summary>
    ''' Returns "Select * FROM actMainProd" filtered by year and number, plus acmNo1 when it is
    ''' given. Example: GetActMainProdSql(5, 12) yields "... Where acmYear =5 And acmNo=12 Order By
    ''' 1 ", which sorts by the first column.
    ''' </summary>
    Public Shared Function GetActMainProdSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strSQL As String = "Select * "

        strSQL &= "  FROM actMainProd  "
        ' Both keys are Integer, so they go into the text unquoted; every call filters on both.
        strSQL &= "  Where acmYear =" & parAcmYear & " And acmNo=" & parAcmNo

        ' -1 is the "no filter" sentinel, so 0 is a real acmNo1 value: passing 0 adds "And
        ' acmNo1=0".
        If parAcmNo1 > -1 Then
            strSQL &= " And acmNo1=" & parAcmNo1
        End If


        ' In VB a string compared to Nothing treats Nothing and "" as equal, so an empty string
        ' also skips this step. The text is appended directly after the key filter with no
        ' separator, so it must start with a space and "And".
        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        ' ORDER BY is always written, so parOrderTxt must hold only the column list without the
        ' keyword. Without it, " 1 " sorts by the first selected column.
        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= " 1 "
        End If
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns detail lines from actDtlProd (alias DP) for one year and number, each carrying
    ''' header columns from actMainProd (MP) and a cause name from codProdCause (PC). Because the
    ''' joins are LEFT joins, a detail line with no header or no known cause still appears, with
    ''' those columns NULL. Filtering and ordering follow the same rules as GetActMainProdSql.
    ''' </summary>
    Public Shared Function GetActDtlProdSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcdNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, _
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing) As String
        ' DISTINCT collapses duplicate rows that the joins could produce. The header is matched on
        ' the full three-part key (year, number, acmNo1), so a detail line only picks up the
        ' header with its own acmNo1.
        Dim strSQL As String = " Select  Distinct 
                    DP.acmYear, DP.acmNo, DP.acmNo1, DP.acdNo, DP.acdProdCode  
                  , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdUnit 
                  , DP.acdProdQry, DP.acdMemo, DP.acdProdPrice, DP.acdMoney  
                  , DP.acdProdPriceFac1, DP.acdProdMoneyFac1, DP.acdProdPriceFac2   
                  , DP.acdProdMoneyFac2, DP.acdProdPriceFac3, DP.acdProdMoneyFac3   
                  , MP.acmProdFactory 
                  , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3  
                  , MP.acmProdMoney 
                  , MP.acmProdMoney1, MP.acmProdMoney2, MP.acmProdMoney3  
                  , MP.acmProdChkDate     
               , DP.acdProdCause,  PC.prcName As acdProdCauseName 
          From  actDtlProd DP    
                          Left Join actMainProd MP ON DP.acmYear = MP.acmYear AND DP.acmNo = MP.acmNo AND DP.acmNo1 = MP.acmNo1  
"
        ' The cause name is exposed as acdProdCauseName. It is NULL when acdProdCause is NULL or
        ' has no row in codProdCause.
        strSQL &= " Left Join codProdCause PC On PC.prcCode=DP.acdProdCause " & vbCrLf
        ' "1=1" is kept so that the optional filters and parWhereTxt can each start with And.
        strSQL &= " Where 1=1 And DP.acmYear =" & parAcmYear & " And DP.acmNo =" & parAcmNo
        ' The -1 sentinel works as in GetActMainProdSql: 0 or more filters on DP.acmNo1.
        If parAcmNo1 > -1 Then
            strSQL &= " And DP.acmNo1=" & parAcmNo1
        End If

        ' Appended verbatim after the key filters, before ORDER BY. An empty string is skipped
        ' because of VB's Nothing/"" equality.
        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        ' With no parOrderTxt, the rows are sorted by the first column, DP.acmYear.
        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= " 1 "
        End If
        Return strSQL
    End Function

#End Region


    ''' <summary>
    ''' Builds one row per stage-1 visa line (actVisa V with actMain M). The matching stage-2 line
    ''' (actVisa1 V1 with actMain1 M1) and stage-3 line (actVisa2 V2 with actMain2 M2) are attached
    ''' by LEFT joins. Most output columns take the latest stage that has a value. parVisaStageFlag
    ''' ("1", "2" or anything else) picks which stage's columns the lookup joins, the filters and
    ''' the default order use. The lookup joins are appended only when their alias text is already
    ''' present in the statement.
    ''' </summary>
    Public Shared Function GetAllActVisaSqlV1(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = -1, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1,
                                      Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0,
                                      Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0,
                                      Optional ByVal parAcvBgtYear As Integer = 0, Optional ByVal parAcvBgtMonth As Integer = 0,
                                      Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parSAcvMonth As Integer = 0, Optional ByVal parEAcvMonth As Integer = 0, Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing,
                                       Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing,
                                      Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "1", Optional ByVal parBaseAcmKidNum As String = Nothing, Optional ByVal parAcmReadyFlag As String = Nothing) As String

        ' Each nested IsNull picks V2 first, then V1, then V. Example: no stage-3 row,
        ' V1.acvMoney=300, V.acvMoney=500 gives acvMoney 300. acmNo1/acvNo1/acmNo2/acvNo2 fall
        ' back to 0 rather than to V. Budget year/month fall back last to M.acmYear/M.acmMonth.
        ' acmNoPrv falls back to V.acmNo. acvBgtDepCode uses only V1 then V.
        Dim strSQL As String = " Select Distinct                                   " & _
                             "IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) As AcmYear,  " & _
                             " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo  " & vbCrLf &
               "                              ,  IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0) As acmNo1, IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1  " & vbCrLf & _
               "                              ,  IsNull(V2.acmNo2, 0)  As acmNo2,  IsNull(V2.acvNo2, 0)  As acvNo2  " & vbCrLf & _
               "                              ,  IsNull(IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear), M.acmYear) As acvBgtYear   " & vbCrLf & _
               "                              ,  IsNull(IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth), M.acmMonth) As acvBgtMonth   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As acvPlanCode   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear    " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As acvAccKind   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As acvBizCode   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag) As acvPrePayFlag   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) As acvMemo   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acmNoPrv, V1.acmNoPrv), V.acmNo) As acmNoPrv   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.inspect, V1.inspect), V.inspect) As inspect   " & vbCrLf & _
               "                              ,  IsNull(IsNull(V2.acvPassAdjustMoney, V1.acvPassAdjustMoney), V.acvPassAdjustMoney) As acvPassAdjustMoney   " & vbCrLf & _
               "                              ,  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo   " & vbCrLf & _
               "                              , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName" &
              ", IsNull(PN.plnAliasNo, PN.plnPlanCode) As plnAliasNo " &
              "                              , BZ.bizName, BD.dptName As BgtDepName, WD.dptName As WorkDepName " & vbCrLf &
               "                              , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
                       "                                IsNull((Select  Sum(IsNull(PVD.acvMoney, 0) + IsNull(PVD.acvAdjustMoney,0)) From actPayVisa PVD  " & vbCrLf & _
                     "                                                                      Where PVD.acmYear= " & _
                                                                           " IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                     "                                                                                  And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)    " & vbCrLf & _
                     "                                                                                  And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)     " & vbCrLf & _
                     "                                                                                  And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)    " & vbCrLf & _
                     "                                                                                  And PVD.acvNo1= " & _
                                                                                " IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)    " & vbCrLf & _
                     "                                                                                  And PVD.acmNo2= " & _
                                                                                " IsNull(V2.acmNo2, 0)    " & vbCrLf & _
                                                                       "                                                                                  And PVD.acvNo2= IsNull(V2.acvNo2, 0)    " & vbCrLf & _
                                                                                                   "                                 ),0) As VisaMoneyLeft " & vbCrLf & _
                                                 "                              , IsNull(( Select sum(IsNull(PVD.acvMoney,0) + IsNull(PVD.acvAdjustMoney,0) ) From actPayVisa  PVD    " & vbCrLf & _
                     "                                                                      Where PVD.acmYear= " & _
                                                                           " IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                     "                                                                                  And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)    " & vbCrLf & _
                     "                                                                                  And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)     " & vbCrLf & _
                     "                                                                                  And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)    " & vbCrLf & _
                     "                                                                                  And PVD.acvNo1= " & _
                                                                                " IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)    " & vbCrLf & _
                     "                                                                                  And PVD.acmNo2= " & _
                                                                                " IsNull(V2.acmNo2, 0)    " & vbCrLf & _
                                                                       "                                                                                  And PVD.acvNo2= IsNull(V2.acvNo2, 0)    " & vbCrLf & _
                                                                                                   "                                                                  And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo=" & parAcpPayNo & vbCrLf & _
                              "                                  ), 0) As TotalPayThisTime " & vbCrLf & _
               "                               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode " & vbCrLf & _
               "                               , (Select dptName From codDepartName Where dptCode=IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) ) As acvBgtDepName " & vbCrLf &
               "                               , V.acvCostKind, CK.cskName As CostKindName, V.acvBgtSourCnt  " & vbCrLf


        ' The INNER join keeps only visa lines that have an actMain header with the same year and
        ' number. M is also the alias the stage-1 filters and the default order refer to.
        strSQL &= "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf

        ' Derived table X groups actMain rows by an effective word number. acmTopWordNum is used
        ' if it is non-empty, else acmSourWordNum if non-empty, else acmWordNum; NULLIF turns ''
        ' into NULL so empty values fall through. Example: top '', sour 'A7', word 'B1' gives
        ' 'A7'. The filters appended next run inside X, before its GROUP BY.
        strSQL &= " Join (  " & vbCrLf &
                  "                 SELECT  " & vbCrLf &
                  "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf &
                  "                                   , Z.acmYear, Sum(Z.acmMoney) as acmMoney    " & vbCrLf &
                  "                         FROM actMain Z    " & vbCrLf &
  "                         Where  Z.acmYear = " & parAcmYear & vbCrLf
        ' The pass and ready flags are ORed inside one pair of parentheses, so a header qualifies
        ' if either matches. strCndVisa starts empty, so " Or " is only inserted before the second
        ' condition. Example: flag 1 and ready "Y" give "( IsNull(acmPassFlag,'0') ='1' Or
        ' IsNull(acmReadyFlag,'0') ='Y' )".
        If parAcmPassFlag > -1 OrElse parAcmReadyFlag <> Nothing Then
            strSQL &= " And ( " & vbCrLf
            Dim strCndVisa As String = ""
            If parAcmPassFlag > -1 Then
                If strCndVisa <> Nothing Then strCndVisa &= " Or "
                ' Inside X a NULL flag counts as '0', so parAcmPassFlag=0 also matches headers
                ' whose flag was never set. The integer is compared as a quoted string.
                strCndVisa &= " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
            End If
            If parAcmReadyFlag <> Nothing Then
                If strCndVisa <> Nothing Then strCndVisa &= " Or "
                ' Doubling single quotes keeps the caller's value inside the SQL literal.
                strCndVisa &= " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag.Replace("'", "''") & "'" & vbCrLf
            End If
            strSQL &= strCndVisa & "  ) " & vbCrLf
        End If
        ' -1 means no filter here, so parAcmNoPrv=0 does filter on Z.acmNo=0.
        If parAcmNoPrv > -1 Then
            strSQL &= " And  Z.acmNo= " & parAcmNoPrv
        End If
        ' IsNot Nothing tells Nothing apart from "". When parBaseAcmKidNum is not Nothing, it
        ' alone decides the kid filter inside X: "" means no kid filter, and parAcmKidNum is then
        ' ignored here. Only when it is Nothing does parAcmKidNum filter X.
        If parBaseAcmKidNum IsNot Nothing Then
            If parBaseAcmKidNum <> "" Then
                strSQL &= " And Z.acmKidNum ='" & parBaseAcmKidNum.Replace("'", "''") & "'" & vbCrLf
            End If
        Else
            If parAcmKidNum <> Nothing Then
                strSQL &= " And Z.acmKidNum ='" & parAcmKidNum.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        ' GROUP BY repeats the effective word-number expression. X is then joined to M on that
        ' same expression and on year, so an M row survives only if its effective word number has
        ' a group that passed the filters above.
        strSQL &= "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf &
  "          ) X On    " & vbCrLf &
                 "                      X.acmWordNum = IsNull(IsNull(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum)  " & vbCrLf &
       "            AND X.acmyear = M.acmYear      "

        ' The parentheses make M1 join V1 first, matching M1.acmNo to V1.acmNoPrv when that is
        ' set, else to V1.acmNo. Only then is the pair LEFT joined to V on year, acmNo and acvNo,
        ' so V rows with no stage-2 line keep NULL V1/M1 columns.
        strSQL &= " Left Join  " & vbCrLf &
     "         " & vbTab & "(actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf &
          "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo "

        ' Stage 3 is matched to V1's keys when a V1 row exists, else to V's. acmNo1/acvNo1 fall
        ' back to 0. Trace: with no V1 row, a V2 row is attached only if its acmNo1 and acvNo1 are
        ' both 0.
        strSQL &= " Left Join    " & vbCrLf &
       "           ( actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo ) And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 ) " & vbCrLf &
           "               On V2.acmYear=IsNull(V1.acmYear,V.acmYear) And V2.acmNo=IsNull(V1.acmNo,V.acmNo) And V2.acvNo=IsNull(V1.acvNo,V.acvNo ) " & vbCrLf &
           "                                                          And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0 )   " & vbCrLf

        ' The MA join is added for stage "1" when a work-unit filter is given, or when "MA."
        ' already occurs in the text. It must come before the WD block, which looks for "MA." to
        ' pick its join condition, and before the stage-1 WHERE filter that reads
        ' MA.assWorkUnitNo.
        If (strSQL.IndexOf("MA.") > 0 OrElse parWorkUnitNo <> Nothing) AndAlso parVisaStageFlag = "1" Then
            strSQL &= "Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo"
        End If

        ' The alias checks are plain substring tests: "O." is also matched by "BO.", and "K." by
        ' "CK.". Because the fixed select list names WD., BD., O., PN., BO., K., BZ. and CK., each
        ' of these lookup joins is appended on every call. Removing a column from the select list
        ' can drop the join it needs.
        If strSQL.IndexOf("WD.") > 0 Then
            strSQL &= " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            ' Val turns the flag string into a number, so "1", "" and non-numeric text all take
            ' the first branch. In that branch the work unit comes from MA when that join exists,
            ' else from M. A flag such as "2" uses M1's work unit, falling back to M's.
            If Val(parVisaStageFlag) <= 1 OrElse parVisaStageFlag = 30 Then
                If strSQL.IndexOf("MA.") > 0 Then
                    strSQL &= " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
                Else
                    strSQL &= " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
                End If
            Else
                strSQL &= " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If

        ' For stage "1" the budget department is M's budget unit, falling back to M's work unit.
        ' Any other stage prefers M1's budget unit, then M1's work unit, then M's pair. This
        ' mirrors the acmBgtUnitNo output column.
        If strSQL.IndexOf("BD.") > 0 Then
            strSQL &= " LEFT OUTER JOIN codDepartName BD ON   " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode  " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode  " & vbCrLf
            End If
        End If

        ' The outlay name is matched on code and code version (codCodeVer) taken from the stage
        ' the flag selects. Stage "1" reads V only, turning a NULL code into '' and a NULL year
        ' into 0. Stage "2" prefers V1 over V. Any other value prefers V2, then V1, then V.
        If strSQL.IndexOf("O.") > 0 Then '經費來源科目
            strSQL &= " Left Join codOutlayCode O On "
            If parVisaStageFlag = "1" Then
                strSQL &= " IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode  " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = O.codCodeVer   " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode  " & vbCrLf & " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer   " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode)  = O.oulOutlayCode  " & vbCrLf & " And  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)  = O.codCodeVer  " & vbCrLf
            End If
        End If


        ' Plan names follow the same three-way stage choice as the outlay join, again keyed by
        ' code plus outlay year as code version.
        If strSQL.IndexOf("PN.") > 0 Then '計畫代號
            strSQL &= " Left Join codPlanCode PN On  " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= " IsNull(V.acvPlanCode,'') = PN.plnPlanCode  " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer  " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode  " & vbCrLf & " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer   " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode)= PN.plnPlanCode  " & vbCrLf & " And  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) = PN.codCodeVer   " & vbCrLf
            End If
        End If

        ' Budget-source names are keyed by code only, with no version column. The stage selects V,
        ' V1-over-V, or V2-over-V1-over-V.
        If strSQL.IndexOf("BO.") > 0 Then '預算來源科目
            strSQL &= " Left Join codBgtOrigin BO On  " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= " IsNull( V.acvBgtSourceCode,'') = BO.orgCode  " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode  " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) = BO.orgCode  " & vbCrLf
            End If
        End If


        ' Account-kind names are keyed by code only and follow the same stage choice.
        If strSQL.IndexOf("K.") > 0 Then '會計科目
            strSQL &= " Left Join codAccKindName K On " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            Else
                strSQL &= "IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If
        ' Business names need both code and outlay-year version to match, chosen by the same stage
        ' rule.
        If strSQL.IndexOf("BZ.") > 0 Then '業務計畫
            strSQL &= " Left Join codBizName BZ On " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer  " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) = BZ.BizCode " & vbCrLf & " And  IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear)  = BZ.codCodeVer " & vbCrLf
            End If
        End If

        ' Cost-kind names use V.acvCostKind directly for stage "1", with no IsNull, so a NULL cost
        ' kind just leaves CostKindName NULL.
        If strSQL.IndexOf("CK.") > 0 Then '成本
            strSQL &= " Left Join codCostKind CK On  " & vbCrLf
            If parVisaStageFlag = "1" Then
                strSQL &= " CK.cskCode= V.acvCostKind " & vbCrLf
            ElseIf parVisaStageFlag = "2" Then
                strSQL &= " IsNull(V1.acvCostKind, V.acvCostKind) =  CK.cskCode " & vbCrLf
            Else
                strSQL &= " IsNull(IsNull(V2.acvCostKind, V1.acvCostKind), V.acvCostKind) = CK.cskCode " & vbCrLf
            End If
        End If

        ' MG is always LEFT joined on V1's keys, using V1.acmNoPrv when that is set. When there is
        ' no stage-2 row its columns are NULL. The stage-3 acmNo1 filter below reads it.
        strSQL &= " Left Join actMain1Group MG On MG.acmYear=V1.acmYear And MG.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And MG.acmNo1=V1.acmNo1 "

        ' Every following condition starts with And, so "1 = 1" keeps the WHERE valid when none
        ' are added.
        strSQL &= "   WHERE 1 = 1  "

        ' Stage "1" filters on the stage-1 header M. Here NULL flags compare as '' rather than
        ' '0', so parAcmPassFlag=0 does not match unset flags at this level, even though it did
        ' inside X.
        If parVisaStageFlag = "1" Then

            If parAcmPassFlag > -1 OrElse parAcmReadyFlag <> Nothing Then
                strSQL &= " And ( " & vbCrLf
                Dim strCndAcmVisa As String = ""
                If parAcmPassFlag > -1 Then
                    If strCndAcmVisa <> Nothing Then strCndAcmVisa &= " Or "
                    strCndAcmVisa &= " IsNull(M.acmPassFlag,'') ='" & parAcmPassFlag & "'" & vbCrLf
                End If
                If parAcmReadyFlag <> Nothing Then
                    If strCndAcmVisa <> Nothing Then strCndAcmVisa &= " Or "
                    strCndAcmVisa &= " IsNull(M.acmReadyFlag,'') ='" & parAcmReadyFlag.Replace("'", "''") & "'" & vbCrLf
                End If
                strSQL &= strCndAcmVisa & "  ) " & vbCrLf
            End If


            ' The kid number is tested again on M itself, in addition to any kid filter inside X.
            ' The word number is compared with M.acmWordNum, not with the effective word number.
            strSQL &= " And   M.acmYear =" & parAcmYear
            If parAcmKidNum <> Nothing Then
                strSQL &= " And M.acmKidNum='" & parAcmKidNum.Replace("'", "''") & "'"
            End If

            If parAcmWordNum <> Nothing Then
                strSQL &= "  And M.acmWordNum='" & parAcmWordNum.Replace("'", "''") & "'"
            End If

            ' The work-unit filter reads MA.assWorkUnitNo first. That alias exists because the MA
            ' join was added above under the same stage "1" and parWorkUnitNo conditions.
            If parVisaStageFlag = "1" Then
                If parWorkUnitNo <> Nothing Then
                    strSQL &= " And  IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  = '" & parWorkUnitNo.Replace("'", "''") & "'" & vbCrLf
                End If
            Else
                If parWorkUnitNo <> Nothing Then
                    strSQL &= " And  M.acmWorkUnitNo  = '" & parWorkUnitNo.Replace("'", "''") & "'" & vbCrLf
                End If
            End If

            ' The budget unit falls back to the work unit, so a header with no budget unit is
            ' filtered by its work unit.
            If parBgtUnitNo <> Nothing Then
                strSQL &= " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & parBgtUnitNo.Replace("'", "''") & "'"
            End If
        ElseIf parVisaStageFlag = "2" Then
            ' Stage "2" flags prefer M1. The pass flag takes M1's value unless it is NULL or
            ' empty, then M's. The ready flag takes M1, then M, then ''. Both are ORed as in stage
            ' 1.
            If parAcmPassFlag > -1 OrElse parAcmReadyFlag <> Nothing Then
                strSQL &= " And ( " & vbCrLf
                Dim strCndAcm1Visa1 As String = ""
                If parAcmPassFlag > -1 Then
                    If strCndAcm1Visa1 <> Nothing Then strCndAcm1Visa1 &= " Or "
                    strCndAcm1Visa1 &= " IsNull(NullIF(M1.acmPassFlag, ''), M.acmPassFlag) ='" & parAcmPassFlag & "'" & vbCrLf
                End If
                If parAcmReadyFlag <> Nothing Then
                    If strCndAcm1Visa1 <> Nothing Then strCndAcm1Visa1 &= " Or "
                    strCndAcm1Visa1 &= " IsNull(IsNull(M1.acmReadyFlag, M.acmReadyFlag),'') ='" & parAcmReadyFlag.Replace("'", "''") & "'" & vbCrLf
                End If
                strSQL &= strCndAcm1Visa1 & "  ) " & vbCrLf
            End If


            ' The year is checked on M1 when a stage-2 header exists, else on M.
            strSQL &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear
            If parAcmKidNum <> Nothing Then
                strSQL &= " And M.acmKidNum='" & parAcmKidNum.Replace("'", "''") & "'"
            End If


            ' Unlike stage 1, the word number is matched against X's effective word number, so a
            ' top or source word number can be searched for directly.
            If parAcmWordNum <> Nothing Then
                strSQL &= "  And X.acmWordNum='" & parAcmWordNum.Replace("'", "''") & "'"
            End If

            ' Work and budget units prefer the stage-2 header. The budget unit falls back through
            ' M1's work unit before trying M.
            If parWorkUnitNo <> Nothing Then
                strSQL &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo.Replace("'", "''") & "'"
            End If

            If parBgtUnitNo <> Nothing Then
                strSQL &= " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & parBgtUnitNo.Replace("'", "''") & "'"
            End If

            ' A missing stage-2 row counts as acmNo1 0, so parAcmNo1=0 selects visa lines without
            ' a stage-2 line.
            If parAcmNo1 > -1 Then
                strSQL &= " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1
            End If
        Else


            ' Every remaining flag value filters on the resolved year. The number filters below
            ' use 0 rather than -1 as "no filter", so 0 can never be searched for.
            strSQL &= " And   IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) =" & parAcmYear
            If parAcmNo1 > 0 Then
                ' acmNo1 is taken from MG: acmTopNo1, else acmSourNo1, else acmNo1, and only then
                ' from the resolved V2/V1 value or 0. Example: top NULL and source 3 give 3, even
                ' if V1.acmNo1 is 5.
                strSQL &= " And  IsNull(IsNull(ISNULL(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1), IsNull(IsNull(V2.AcmNo1, V1.AcmNo1), 0)) = " & parAcmNo1
            End If
            If parAcmNo2 > 0 Then
                strSQL &= " And  IsNull(V2.AcmNo2, 0) = " & parAcmNo2
            End If
            If parAcvNo > 0 Then
                strSQL &= " And  IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  = " & parAcvNo
            End If
            If parAcvNo1 > 0 Then
                strSQL &= " And  IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  = " & parAcvNo1
            End If
            If parAcvNo2 > 0 Then
                strSQL &= " And  IsNull(V2.acvNo2, 0)  = " & parAcvNo2
            End If
        End If

        ' The caller's clause follows all built filters and must start with And. It can use any
        ' alias joined above.
        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        ' As in the other builders, ORDER BY is always written and parOrderTxt supplies only the
        ' columns.
        strSQL &= " Order by "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            ' Flag "1" sorts by year, then word number and number descending. Any other value,
            ' including "2", reaches the last branch and sorts by resolved year, acmNo, acvNo and
            ' acmNo1.
            If parVisaStageFlag = "1" Then
                strSQL &= " M.acmYear, M.acmWordNum Desc, M.acmNo Desc "
            ElseIf parVisaStageFlag = "1" Then
                strSQL &= " M.acmYear, X.acmWordNum Desc, M.acmNo, M1.acmNo1 Desc "
            Else
                strSQL &= " IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear), " _
                        & " IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo), " _
                        & " IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) ," _
                        & "IsNull(IsNull(V2.AcmNo1, V1.AcmNo1), 0) "
            End If
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the stage-1 visa lines of one actMain record (year and number) with account-kind,
    ''' budget-source, plan, outlay, business and budget-department names, all by unconditional LEFT
    ''' joins. Plan, outlay and business filters accept either a bare code or a "year:code" value,
    ''' and the year sets acvOutlayYear.
    ''' </summary>
    Public Shared Function GetAllActVisaSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing,
                                         Optional ByVal parOulCode As String = Nothing,
                                         Optional ByVal parBgtSourceCode As String = Nothing,
                                         Optional ByVal parAcvBizCode As String = Nothing,
                                         Optional ByVal parAccKindCode As String = Nothing,
                                         Optional ByVal parAcvMemo As String = Nothing,
                                         Optional ByVal parAcvMoney As Double = Nothing,
                                         Optional ByVal parAcvPrePayFlag As String = Nothing,
                                         Optional ByVal parAcmWordNum As String = Nothing,
                                         Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String
        ' The budget department here falls back from acmBgtUnitNo to acmMarkUnitNo, while
        ' GetAllActVisaSqlV1 falls back to acmWorkUnitNo.
        Dim strSQL As String = " SELECT 
                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode 
                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind 
                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  
                  , V.inspect, V.acvPassAdjustMoney  
                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName  " & _
              "                 , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf & _
               "                  , M.acmBgtUnitNo " & vbCrLf & _
               "          FROM  actVisa V                         Join actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo  " & vbCrLf

        strSQL &= " Left Join codAccKindName K On  " & _
                                                  " IsNull(V.acvAccKind, '') = K.accKind    " & vbCrLf
        strSQL &= " Left Join codBgtOrigin BO On  " & _
                                                  " IsNull(V.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        strSQL &= " Left Join codPlanCode PN On  " & _
                                                  " IsNull( V.acvPlanCode,'') = PN.plnPlanCode  " & _
                                                  " And IsNull(V.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        ' Without IsNull, a visa line with a NULL outlay code or year matches no outlay row; the
        ' LEFT join keeps the line with OulName NULL.
        strSQL &= " Left Join codOutlayCode O On " & _
                                                  " V.acvOutlayCode = O.oulOutlayCode  " & _
                                                  " And V.acvOutlayYear = O.codCodeVer   " & vbCrLf
        strSQL &= " Left Join codBizName BZ On " & _
                                                  " IsNull(V.acvBizCode,'' ) = BZ.BizCode " & _
                                                  " And IsNull(V.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf
        ' Unlike the other lookups this join condition reads the header M, not the visa line.
        strSQL &= " Left Join codDepartName BD On " & _
                                                  " BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo)   " & vbCrLf

        ' Year and number are always required; the optional code filters that follow each start
        ' with And.
        strSQL &= " Where 1=1 And V.acmYear = " & parAcmYear & " And V.acmNo=" & parAcmNo
        ' intOulYear is shared by the plan, outlay and business blocks. Each block assigns it on
        ' both of its branches before use, so one block's year does not carry into the next.
        Dim intOulYear As Integer = 0
        Dim strPlanCode As String
        Dim strOulCode As String
        Dim strBizCode As String
        ' IndexOf(":") > 0 needs a colon that is not the first character. CInt then converts the
        ' part before it, and a non-numeric prefix raises an exception. Example: "5:A01" filters
        ' outlay year 5 and code 'A01'; with more colons only the second segment is used. A bare
        ' "A01" uses parOulYear when it is above 0, else parAcmYear.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                intOulYear = CInt(parPlanCode.Split(":")(0))
                strPlanCode = parPlanCode.Split(":")(1)
            Else
                If parOulYear > 0 Then
                    intOulYear = parOulYear
                Else
                    intOulYear = parAcmYear
                End If
                strPlanCode = parPlanCode
            End If
            ' Both conditions are added together, so a plan filter always pins the outlay year as
            ' well.
            strSQL &= " And acvOutlayYear =" & intOulYear & " And acvPlanCode = '" & strPlanCode.Replace("'", "''") & "'"

        End If


        ' Same "year:code" rule as the plan filter. If both plan and outlay are given, each adds
        ' its own year condition, and both must hold.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                intOulYear = CInt(parOulCode.Split(":")(0))
                strOulCode = parOulCode.Split(":")(1)
            Else
                If parOulYear > 0 Then
                    intOulYear = parOulYear
                Else
                    intOulYear = parAcmYear
                End If
                strOulCode = parOulCode
            End If
            strSQL &= " And acvOutlayYear=" & intOulYear & " And acvOutlayCode ='" & strOulCode.Replace("'", "''") & "'"
        End If

        ' The budget source is matched as a plain code, with no year part.
        If parBgtSourceCode <> Nothing Then
            strSQL &= " And  acvBgtSourceCode='" & parBgtSourceCode.Replace("'", "''") & "'"
        End If

        ' The business code follows the same "year:code" parsing and fallback years as the plan
        ' code.
        If parAcvBizCode <> Nothing Then
            If parAcvBizCode.IndexOf(":") > 0 Then
                intOulYear = CInt(parAcvBizCode.Split(":")(0))
                strBizCode = parAcvBizCode.Split(":")(1)
            Else
                If parOulYear > 0 Then
                    intOulYear = parOulYear
                Else
                    intOulYear = parAcmYear
                End If
                strBizCode = parAcvBizCode
            End If
            strSQL &= " And acvOutlayYear=" & intOulYear & " And acvBizCode ='" & strBizCode.Replace("'", "''") & "'"
        End If

        ' The account kind is a plain code, with no year part.
        If parAccKindCode <> Nothing Then
            strSQL &= " And acvAccKind='" & parAccKindCode.Replace("'", "''") & "'"
        End If

        ' The text ends after the filters, with no ORDER BY clause.
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns payment visa lines from actPayVisa (PV) with their payment header actPay (P) and the
    ''' same lookup names as the other visa builders. The filters apply to P's columns.
    ''' </summary>
    Public Shared Function GetAllPayVisaSql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parAcvBgtYear As Integer = 0, Optional ByVal parAcvBgtMonth As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parSAcvMonth As Integer = 0, Optional ByVal parEAcvMonth As Integer = 0, Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "1") As String
        ' P is matched on PV.acmNoPrv when that is set, else PV.acmNo. A NULL P.acmNo1 counts as
        ' 0, and the pay year and pay number must also match.
        Dim strSQL As String = " Select Distinct  
                   PV.acmYear, PV.acmNo, PV.acpPayYear, PV.acpPayNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2 
               , PV.acvNo2, PV.acvSubNo, PV.acmNoPrv, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode 
               , PV.acvBgtSourceCode, PV.acvAccKind, PV.acvBizCode, PV.acvPrePayFlag, PV.acvVisaMoney  
               , PV.acvMoney, PV.acvDateMemo, PV.acvMemo, PV.acvFinalKind, PV.acvFinalDate, PV.acvAdjustMoney 
               , PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime, PV.acvTranUser, PV.acvExchNo  
               , PV.acvPassMoney, PV.acvPassAdjustMoney, PV.inspect  
               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName " &
              ", BZ.bizName, BD.dptName As BgtDepName 
       FROM actPayVisa  PV  
               Left Join actPay P On P.acmYear = PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) and IsNull(P.acmNo1,0)=PV.acmNo1 and P.acpPayYear =PV.acpPayYear and P.acpPayNo=PV.acpPayNo " & vbCrLf

        strSQL &= " Left Join codAccKindName K On  " &
                                                  " IsNull(PV.acvAccKind, '') = K.accKind    " & vbCrLf
        strSQL &= " Left Join codBgtOrigin BO On  " & _
                                                  " IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        strSQL &= " Left Join codPlanCode PN On  " & _
                                                  " IsNull( PV.acvPlanCode,'') = PN.plnPlanCode  " & _
                                                  " And IsNull(PV.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        strSQL &= " Left Join codOutlayCode O On " & _
                                                  " PV.acvOutlayCode = O.oulOutlayCode  " & _
                                                  " And PV.acvOutlayYear = O.codCodeVer   " & vbCrLf
        strSQL &= " Left Join codBizName BZ On " & _
                                                  " IsNull(PV.acvBizCode,'' ) = BZ.BizCode " & _
                                                  " And IsNull(PV.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf
        ' The budget department comes from the payment header's budget unit, falling back to its
        ' mark unit.
        strSQL &= " Left Join codDepartName BD On " & _
                                                  " BD.dptCode  = IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo)   " & vbCrLf

        ' Testing P columns in WHERE drops PV rows that found no actPay header, because NULL fails
        ' the comparison.
        strSQL &= " Where P.acmYear=" & parAcmYear & vbCrLf
        ' parAcmNoPrv defaults to 0, which passes the > -1 test, so a call that omits it adds "And
        ' P.acmNo=0".
        If parAcmNoPrv > -1 Then
            strSQL &= " And P.acmNo=" & parAcmNoPrv & vbCrLf
        End If

        If parAcmNo1 > -1 Then
            strSQL &= " And IsNull(P.acmNo1,0)=" & parAcmNo1 & vbCrLf
        End If
        ' Pay year uses 0 as "no filter", while pay number uses -1. So pay number 0 is a real
        ' filter, but pay year 0 is not.
        If parAcpPayYear > 0 Then
            strSQL &= " And P.acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNo > -1 Then
            strSQL &= " And P.acpPayNo=" & parAcpPayNo & vbCrLf
        End If

        Return strSQL
    End Function


    ''' <summary>
    ''' Starts from the planned product lines in actDtlProd (AD) and LEFT joins their payment lines
    ''' in actPayDtlProd (PD). Each column prefers the payment value and falls back to the plan, so
    ''' unpaid lines show planned values with pay keys 0. PD is joined without pay keys, so a
    ''' planned line paid in several payments yields one row per payment until the status filter
    ''' narrows them.
    ''' </summary>
    Public Shared Function GetActPayDtlProdFrmVisaSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
    ByVal parAcpPayNo As Integer, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcdNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, _
                                         Optional ByVal parStatus As String = Nothing) As String
        Dim strSQL As String = " Select  Distinct 
               IsNull(PD.acmYear, AD.acmYear) As acmYear, IsNull(PD.acmNo, AD.acmNo) As acmNo 
           , IsNull(PD.acmNo1, AD.acmNo1) As acmNo1, IsNull(PD.acdNo, AD.acdNo) As acdNo 
           , IsNull(PD.acpPayYear, 0) As acpPayYear, IsNull( PD.acpPayNo,0) As acpPayNo, IsNull(PD.acpPayNo1,0) As acpPayNo1 
           , IsNull(PD.acdProdCode, AD.acdProdCode) As acdProdCode  
           , IsNull(PD.acdProdName, AD.acdProdName) As acdProdName 
           , IsNull(PD.acdProdRule, AD.acdProdRule) As acdProdRule 
           , IsNull(PD.acdProdSup, AD.acdProdSup) As acdProdSup 
           , IsNull(PD.acdProdUnit, AD.acdProdUnit) As acdProdUnit 
           , IsNull(PD.acdProdQry, AD.acdProdQry) As acdProdQry 
           , IsNull(PD.acdMemo, AD.acdMemo) As acdMemo 
           , IsNull(PD.acdProdPrice, AD.acdProdPrice) As acdProdPrice 
           , IsNull(PD.acdMoney, AD.acdMoney) As acdMoney 
           , IsNull(PD.acdProdPriceFac1, AD.acdProdPriceFac1) As acdProdPriceFac1 
           , IsNull(PD.acdProdMoneyFac1, AD.acdProdMoneyFac1) As acdProdMoneyFac1 
           , IsNull(PD.acdProdPriceFac2, AD.acdProdPriceFac2) As acdProdPriceFac2 
           , IsNull(PD.acdProdMoneyFac2, AD.acdProdMoneyFac2) As acdProdMoneyFac2 
           , IsNull(PD.acdProdPriceFac3, AD.acdProdPriceFac3) As acdProdPriceFac3 
           , IsNull(PD.acdProdMoneyFac3, AD.acdProdMoneyFac3) As acdProdMoneyFac3 
           , IsNull(PD.acdProdCause, AD.acdProdCause) As acdProdCause 
           , PC.prcName As acdProdCauseName 
           , IsNull(PP.acmProdFactory, MP.acmProdFactory) As acmProdFactory 
           , IsNull(PP.acmProdMoney, MP.acmProdMoney) As acmProdMoney 
           , PP.acmProdFactory1, PP.acmProdFactory2, PP.acmProdFactory3 
       From  actDtlProd AD 
               Left Join actPayDtlProd PD On AD.acmYear = PD.acmYear And AD.acmNo = PD.acmNo 
                                         And AD.acmNo1 = PD.acmNo1 And AD.acdNo = PD.acdNo  
               Left Join codProdCause PC On PC.prcCode=IsNull(PD.acdProdCause, AD.acdProdCause) 
               Left Join actMainProd MP On MP.acmYear=AD.acmYear And MP.acmNo=AD.acmNo And MP.acmNo1=AD.acmNo1 And MP.acmNo2=AD.acmNo2 
               Left Join actPayProd PP On PP.acmYear=PD.acmYear And PP.acmNo=PD.acmNo And PP.acpPayYear =PD.acpPayYear And PP.acpPayNo=PD.acpPayNo And PP.acpPayNo1=PD.acpPayNo1 
       Where 1 = 1 And IsNull(PD.acmYear, AD.acmYear)=" & parAcmYear & vbCrLf &
                                        "                   And IsNull(PD.acmNo, AD.acmNo)=" & parAcmNo & vbCrLf
        ' -1 means any acmNo1; the filter uses the payment value when one exists, else the planned
        ' one.
        If parAcmNo1 > -1 Then
            strSQL &= " And IsNull(PD.acmNo1, AD.acmNo1)=" & parAcmNo1 & vbCrLf
        End If

        ' With "edit", a row is kept if its payment number and sub-number match the arguments, or
        ' if it has no payment line at all. Example: an unpaid line is kept when editing payment
        ' 3. Any other non-empty status adds no payment filter.
        If parStatus <> Nothing Then
            If parStatus = "edit" Then
                strSQL &= " And ((IsNull( PD.acpPayNo,0)=" & parAcpPayNo & " And IsNull( PD.acpPayNo1,0)=" & parAcpPayNo1 & ") Or (PD.acpPayNo Is Null And PD.acpPayNo1 Is Null) ) " & vbCrLf
            End If
        Else
            ' With no status, pay year, number and sub-number must all match, missing values
            ' counting as 0. Example: an unpaid line is excluded for payment 3 but included when
            ' all three arguments are 0.
            strSQL &= " And IsNull( PD.acpPayNo,0)=" & parAcpPayNo & " And IsNull(PD.acpPayYear, 0)=" & parAcpPayYear & " And IsNull(PD.acpPayNo1, 0)=" & parAcpPayNo1 & vbCrLf
        End If

        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= " 1 "
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Same output shape and status rules as GetActPayDtlProdFrmVisaSql, but it reads only
    ''' actPayDtlProd, so planned lines that have no payment row never appear.
    ''' </summary>
    Public Shared Function GetActPayDtlProdSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
    ByVal parAcpPayNo As Integer, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcdNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, _
                                         Optional ByVal parStatus As String = Nothing) As String
        Dim strSQL As String = " Select  Distinct 
               PD.acmYear, PD.acmNo 
           , PD.acmNo1, PD.acdNo 
           , IsNull(PD.acpPayYear, 0) As acpPayYear, IsNull( PD.acpPayNo,0) As acpPayNo, IsNull(PD.acpPayNo1,0) As acpPayNo1 
           , PD.acdProdCode  
           , PD.acdProdName 
           , PD.acdProdRule 
           , PD.acdProdSup 
           , PD.acdProdUnit 
           , PD.acdProdQry 
           , PD.acdMemo 
           , PD.acdProdPrice 
           , PD.acdMoney 
           , PD.acdProdPriceFac1 
           , PD.acdProdMoneyFac1 
           , PD.acdProdPriceFac2 
           , PD.acdProdMoneyFac2 
           , PD.acdProdPriceFac3 
           , PD.acdProdMoneyFac3 
           , PD.acdProdCause
           , PC.prcName As acdProdCauseName 
           , PP.acmProdFactory 
           , PP.acmProdMoney 
           , PP.acmProdFactory1, PP.acmProdFactory2, PP.acmProdFactory3 
       From  actPayDtlProd PD 
               Left Join codProdCause PC On PC.prcCode=IsNull(PD.acdProdCause, '') 
               Left Join actPayProd PP On PP.acmYear=PD.acmYear And PP.acmNo=PD.acmNo And PP.acpPayYear =PD.acpPayYear And PP.acpPayNo=PD.acpPayNo And PP.acpPayNo1=PD.acpPayNo1 
       Where 1 = 1 And PD.acmYear=" & parAcmYear & vbCrLf &
                                        "                   And PD.acmNo=" & parAcmNo & vbCrLf
        If parAcmNo1 > -1 Then
            strSQL &= " And PD.acmNo1=" & parAcmNo1 & vbCrLf
        End If

        If parStatus <> Nothing Then
            If parStatus = "edit" Then
                ' PD is the FROM table here, so the "Is Null" branch only keeps stored rows whose
                ' pay number and sub-number are both NULL.
                strSQL &= " And ((IsNull( PD.acpPayNo,0)=" & parAcpPayNo & " And IsNull( PD.acpPayNo1,0)=" & parAcpPayNo1 & ") Or (PD.acpPayNo Is Null And PD.acpPayNo1 Is Null) ) " & vbCrLf
            End If
        Else
            strSQL &= " And IsNull( PD.acpPayNo,0)=" & parAcpPayNo & " And IsNull(PD.acpPayYear, 0)=" & parAcpPayYear & " And IsNull(PD.acpPayNo1, 0)=" & parAcpPayNo1 & vbCrLf
        End If

        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= " 1 "
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns actPayProd rows for one record and one payment. Unlike the other builders,
    ''' parSelectTxt, when given, replaces the whole select clause and must include the SELECT
    ''' keyword and columns. The FROM clause is appended right after it.
    ''' </summary>
    Public Shared Function GetActPayProdSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
    ByVal parAcpPayNo As Integer, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSQL As String
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            strSQL = "Select 
       * 
"
        End If

        strSQL &= "  FROM actPayProd  
  Where acmYear =" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf &
"      And acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo

        ' acmNo1 and acmNo2 use -1 as "no filter", so 0 filters. acpPayNo1 filters only when above
        ' 0, so its default 0 matches every sub-number.
        If parAcmNo1 > -1 Then
            strSQL &= " And acmNo1=" & parAcmNo1
        End If

        If parAcmNo2 > -1 Then
            strSQL &= " And acmNo2=" & parAcmNo2
        End If

        If parAcpPayNo1 > 0 Then
            strSQL &= " And acpPayNo1=" & parAcpPayNo1
        End If

        ' Appended after the built filters and before ORDER BY, so it must begin with And.
        If parWhereTxt <> Nothing Then
            strSQL &= parWhereTxt
        End If

        ' With no parOrderTxt the rows are ordered by the first column of whatever select clause
        ' was used.
        strSQL &= " Order By "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= " 1 "
        End If
        Return strSQL
    End Function

End Class
