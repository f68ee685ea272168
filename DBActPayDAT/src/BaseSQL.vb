Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
''' <summary>
''' Builds SQL Server query text for payment work over the contract tables (actMain and its 1 and 2
''' tiers), their visa lines (actVisa, actVisa1, actVisa2) and their payments (actPay, actPayVisa,
''' actPay1, actPayVisa1), and runs some of it through GetDBTable and GetDBVal. Every member is
''' Shared and the class keeps no state, so each call assembles a fresh string by concatenating its
''' integer and text arguments into the statement. Paired builders are composed by a wrapper that
''' puts one or both inside a derived table DS, picked by a text parTableFlag ("0" the first, "1"
''' the second, "2" both joined by Union), and then left-joins code tables for display names. The
''' Union only works because each pair emits the same columns in the same order. The ...DT and
''' ...Val members build the matching string and execute it on the optional connection or
''' transaction passed in, and two of them derive the next acpPayNoPrv or acpPayNo1 as the current
''' highest plus one.
''' </summary>
Public Class BaseSQL
    ''' <summary>
    ''' Returns one row per actVisa line of a contract whose actMain row has a pass or ready flag of
    ''' '1', taking each field from the deepest tier present: actVisa2 over actVisa1 over actVisa.
    ''' The contract is matched on acmNoPrv when it is set, else on acmNo. parAcmNo1 chooses the
    ''' actVisa1 tier; at its default of 0 only lines with no actVisa1 match, or an acmNo1 of 0,
    ''' pass the final Where. The optional Integers default to Nothing, which VB reads as 0. The 33
    ''' output columns line up one for one, in order, with GetActPayVisaReadyForPaySQL so
    ''' GetReadyForPaySQL can Union them.
    ''' </summary>
    Public Shared Function GetActVisaReadyForPaySql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                                    , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = Nothing _
                                                    , Optional ByVal parAcpPayNoPrv As Integer = Nothing) As String
        Return " Select " & vbCrLf _
            & "       IsNull(V1.acmYear, V.acmYear) As acmYear " & vbCrLf _
            & "       , IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo" & vbCrLf _
            & "       , IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0) As acmNo1" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1" & vbCrLf _
            & "       , IsNull(V2.acmNo2, 0) As acmNo2" & vbCrLf _
            & "       , IsNull(V2.acvNo2, 0) As acvNo2" & vbCrLf _
            & "       , IsNull(IsNull(IsNull(V2.acmNoPrv, V1.acmNoPrv), V.acmNoPrv), V.acmNo) As acmNoPrv " & vbCrLf _
            & "       , 0 As acpPayYear, 0 As acpPayNo, 0 As acvSubNo " & vbCrLf _
            & "       , IsNull(V1.acvBgtYear, V.acvBgtYear) As acvBgtYear " & vbCrLf _
            & "       , IsNull(V1.acvBgtMonth, V.acvBgtMonth) As acvBgtMonth " & vbCrLf _
            & "       , IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf _
            & "       , IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As acvAccKind" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As acvBizCode" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As acvPlanCode" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) As acvMemo" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvBgtDepCode, V1.acvBgtDepCode), V.acvBgtDepCode) As acvBgtDepCode" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag) As acvPrePayFlag" & vbCrLf _
            & "       , IsNull(IsNull(V2.inspect, V1.inspect), V.inspect) As inspect" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvPlanCateCode, V1.acvPlanCateCode), V.acvPlanCateCode) As acvPlanCateCode" & vbCrLf _
            & "       , (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0))" & vbCrLf _
            & "               From actPayVisa PVD " & vbCrLf _
            & "               Where PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf _
            & "                       And PVD.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)" & vbCrLf _
            & "                       And PVD.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf _
            & "                       And PVD.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)" & vbCrLf _
            & "                       And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf _
            & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0) " & vbCrLf _
            & "                       And PVD.acvNo2= IsNull(V2.acvNo2,0) " & vbCrLf _
            & "           ) " & vbCrLf _
            & "           As TotalPaid" & vbCrLf _
            & "       , IsNull(IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney),0)  " & vbCrLf _
            & "       - IsNull((Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0))" & vbCrLf _
            & "               From actPayVisa PVD " & vbCrLf _
            & "               Where PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf _
            & "                       And PVD.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)" & vbCrLf _
            & "                       And PVD.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf _
            & "                       And PVD.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)" & vbCrLf _
            & "                       And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf _
            & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0) " & vbCrLf _
            & "                       And PVD.acvNo2= IsNull(V2.acvNo2,0) " & vbCrLf _
            & "           ) ,0)" & vbCrLf _
            & "           As VisaMoneyLeft" & vbCrLf _
            & "      , IsNull(( Select sum(IsNull(acvMoney,0) + IsNull( acvAdjustMoney,0) ) From actPayVisa  PVD    " & vbCrLf _
            & "                Where PVD.acmYear= IsNull(V1.acmYear, V.acmYear)  And PVD.acmNo=IsNull(V1.acmNo, V.acmNo) " & _
            " " & vbCrLf _
            & "                    And PVD.acvNo=IsNull(V1.acvNo, V.acvNo) And PVD.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf _
            & "                    And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf _
            & "                ), 0) As TotalPayThisTime " & vbCrLf _
            & "       , IsNull(IsNull(V2.acvPlanCodePN, V1.acvPlanCodePN), V.acvPlanCodePN) As acvPlanCodePN" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvOutlayCodePN, V1.acvOutlayCodePN), V.acvOutlayCodePN) As acvOutlayCodePN" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvDesc, V1.acvDesc), V.acvDesc) As acvDesc" & vbCrLf _
            & "       , IsNull(IsNull(V2.acvPrePayKind, V1.acvPrePayKind), V.acvPrePayKind) As acvPrePayKind" & vbCrLf _
            & "       , ISNULL(V.acvGroupPay,'') AS acvGroupPay " & vbCrLf _
            & "       From actMain M " & vbCrLf _
            & "               Join actVisa V On M.acmYear=" & parAcmYear & " And IsNull(V.acmNoPrv, V.acmNo) =" & parAcmNo & vbCrLf _
            & "                             And M.acmYear=V.acmYear And M.acmNo =IsNull(V.acmNoPrv, V.acmNo)" & vbCrLf _
            & "                            And (IsNull(M.acmPassFlag, '0')='1' Or IsNull(M.acmReadyFlag,'0')='1' )" & vbCrLf _
            & "               Left Join " & vbCrLf _
            & "               (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear " & vbCrLf _
            & "                       And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo)" & vbCrLf _
            & "                       And M1.acmNo1=V1.acmNo1" & vbCrLf _
            & "               ) " & vbCrLf _
            & "               On V1.acmYear = V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " & vbCrLf _
            & "               Left Join " & vbCrLf _
            & "               (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear " & vbCrLf _
            & "                       And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo) " & vbCrLf _
            & "                       And M2.acmNo1=V2.acmNo1 " & vbCrLf _
            & "                       And M2.acmNo2= V2.acmNo2 " & vbCrLf _
            & "               )" & vbCrLf _
            & "               On V2.acmYear=IsNull(V1.acmYear, V.acmYear)" & vbCrLf _
            & "                   And V2.acmNo=IsNull(V1.acmNo, V.acmNo)" & vbCrLf _
            & "                   And V2.acvNo=IsNull(V1.acvNo, V.acvNo)" & vbCrLf _
            & "                   And V2.acmNo1=IsNull(V1.acmNo1, 0)" & vbCrLf _
            & "                   And V2.acvNo1=IsNull(V1.acvNo1, 0)" & vbCrLf _
            & "       Where 1=1 And V.acmYear=" & parAcmYear _
            & " And IsNull(IsNull(V2.acmNoPrv, V2.acmNo), IsNull(V.acmNoPrv, V.acmNo))=" & parAcmNo & vbCrLf _
            & "                 And IsNull(V1.acmNo1,0)=" & parAcmNo1
    End Function

    ''' <summary>
    ''' Returns the pre-paid lines (acvPrePayFlag '1') already written to actPayVisa under an actPay
    ''' row of the contract whose pass or ready flag is '1'. It emits the same 33 columns in the
    ''' same order as GetActVisaReadyForPaySql, but here the payment keys acpPayYear, acpPayNo and
    ''' acvSubNo hold real values. The contract is matched on actPay's acmNo, and parAcmNo1 must
    ''' equal IsNull(P.acmNo1,0), so the default 0 keeps only payments with no acmNo1 or an acmNo1
    ''' of 0.
    ''' </summary>
    Public Shared Function GetActPayVisaReadyForPaySQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                                        , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = Nothing _
                                                        , Optional ByVal parAcpPayNoPrv As Integer = Nothing) As String
        Dim v_Str As String
        ' acvBgtYear and acvBgtMonth come from the first matching actVisa row through Top 1,
        ' because actPayVisa carries no budget period. TotalPaid sums actPayVisa1 over the
        ' seven-part visa key alone. VisaMoneyLeft also requires the same acpPayYear, acpPayNo and
        ' acvSubNo, so it subtracts only what was paid against this payment line. For example,
        ' acvMoney 500 with 200 of actPayVisa1 under this line and 100 under another gives
        ' TotalPaid 300 and VisaMoneyLeft 300. TotalPayThisTime adds the acpPayNoPrv filter and
        ' has no outer IsNull, so it is Null when no row matches.
        v_Str = "  Select" & vbCrLf _
               & "      PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf _
               & "      , IsNull(PV.acmNoPrv, PV.acmNo) As acmNoPrv " & vbCrLf _
               & "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf _
               & "      , (Select Top 1 acvBgtYear From actVisa VD " & vbCrLf _
               & "              Where VD.acmYear=PV.acmYear And VD.acmNo=PV.acmNo And VD.acvNo=PV.acvNo" & vbCrLf _
               & "          ) " & vbCrLf _
               & "      As acvBgtYear " & vbCrLf _
               & "      , (Select Top 1 acvBgtMonth From actVisa VD " & vbCrLf _
               & "          Where VD.acmYear=PV.acmYear And VD.acmNo=PV.acmNo And VD.acvNo=PV.acvNo " & vbCrLf _
               & "          ) " & vbCrLf _
               & "        As acvBgtMonth " & vbCrLf _
               & "      , PV.acvBgtSourceCode, PV.acvAccKind, PV.acvBizCode" & vbCrLf _
               & "      , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode" & vbCrLf _
               & "      , PV.acvMoney, PV.acvMemo, PV.acvBgtDepCode" & vbCrLf _
               & "      , PV.acvPrePayFlag, PV.inspect, PV.acvPlanCateCode" & vbCrLf _
               & "      , (Select Sum(IsNull(PV1D.acvMoney,0) + IsNull(PV1D.acvAdjustMoney,0))" & vbCrLf _
               & "          From actPayVisa1 PV1D " & vbCrLf _
               & "              Where   PV1D.acmYear =PV.acmYear " & vbCrLf _
               & "                  And PV1D.acmNo=PV.acmNo" & vbCrLf _
               & "                  And PV1D.acvNo=PV.acvNo" & vbCrLf _
               & "                  And PV1D.acmNo1=PV.acmNo1" & vbCrLf _
               & "                  And PV1D.acvNo1=PV.acvNo1" & vbCrLf _
               & "                  And PV1D.acmNo2=PV.acmNo2" & vbCrLf _
               & "                  And PV1D.acvNo2=PV.acvNo2" & vbCrLf _
               & "         ) " & vbCrLf _
               & "          As TotalPaid" & vbCrLf _
               & "      , IsNull(PV.acvMoney,0)  " & vbCrLf _
               & "         - IsNull((Select Sum(IsNull(PV1D.acvMoney,0) + IsNull(PV1D.acvAdjustMoney,0))" & vbCrLf _
               & "          From actPayVisa1 PV1D " & vbCrLf _
               & "          Where PV1D.acmYear =PV.acmYear " & vbCrLf _
               & "          And PV1D.acmNo=PV.acmNo" & vbCrLf _
               & "          And PV1D.acvNo=PV.acvNo " & vbCrLf _
               & "          And PV1D.acmNo1=PV.acmNo1" & vbCrLf _
               & "          And PV1D.acvNo1=PV.acvNo1" & vbCrLf _
               & "          And PV1D.acmNo2=PV.acmNo2" & vbCrLf _
               & "          And PV1D.acvNo2=PV.acvNo2" & vbCrLf _
               & "           And PV1D.acpPayYear=PV.acpPayYear" & vbCrLf _
               & "           And PV1D.acpPayNo=PV.acpPayNo" & vbCrLf _
               & "           And PV1D.acvSubNo=PV.acvSubNo  " & vbCrLf _
               & "          )  ,0)" & vbCrLf _
               & "          As VisaMoneyLeft" & vbCrLf _
               & "       , ( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa1 PV1D Where PV1D.acmYear=PV.acmYear And PV1D.acmNo=PV.acmNo And " _
               & "PV1D.acvNo=PV.acvNo " _
               & "                 And PV1D.acmNo1=PV.acmNo1 And PV1D.acvNo1=PV.acvNo1  " & vbCrLf _
               & "                 And PV1D.acmNo2=PV.acmNo2 And PV1D.acvNo2=PV.acvNo2 " & vbCrLf _
               & "                 And PV1D.acpPayYear=PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo  " & vbCrLf _
               & "                 And PV1D.acvSubNo =PV.acvSubNo And PV1D.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf _
               & "                   ) As TotalPayThisTime " & vbCrLf _
               & "         , PV.acvPlanCodePN, PV.acvOutlayCodePN " & vbCrLf _
               & "			, PV.acvDesc, PV.acvPrePayKind " & vbCrLf _
               & "       , ISNULL((SELECT acvGroupPay FROM actVisa V WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo),'') AS acvGroupPay " & vbCrLf _
               & "      From actPayVisa PV " & vbCrLf _
               & "          Join actPay P On PV.acmYear=P.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf
        ' The text appended here goes on the end of the Join on actPay, so the pass-or-ready test
        ' is part of the join condition. The Where then keeps only pre-paid lines of the requested
        ' contract year, contract number and acmNo1.
        v_Str += "                         And (IsNull(acpPassFlag, '0') ='1' Or IsNull(acpReadyFlag,'0') ='1')" & vbCrLf _
               & "      Where 1=1 And IsNull(PV.acvPrePayFlag,'0')='1'" _
               & " And PV.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf _
               & "                And IsNull(P.acmNo1,0)=" & parAcmNo1

        Return v_Str
    End Function

    ''' <summary>
    ''' Returns the full ready-for-payment query: the row source picked by parTableFlag becomes DS,
    ''' and the outer query adds budget-period fallbacks and display names from the code tables,
    ''' filters to the requested contract, and orders the rows by the complete visa and payment key.
    ''' parAcvGroupPay only has an effect when parTableFlag is "2". Only the values "0", "1" and "2"
    ''' add a row source inside the parentheses.
    ''' </summary>
    Public Shared Function GetReadyForPaySQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                             , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = Nothing _
                                             , Optional ByVal parAcpPayNoPrv As Integer = Nothing, Optional parTableFlag As String = "0", Optional parAcvGroupPay As String = Nothing) As String
        ' A Null acvBgtYear or acvBgtMonth falls back to the contract's own acmYear and acmMonth
        ' from actMain. acmBgtUnitNo falls back to acmWorkUnitNo. The ...PN columns repeat the
        ' plan and outlay lookups against the separate PN code tables, and plnAliasNoPN also comes
        ' from that plan table.
        Dim v_Str As String = " Select " & vbCrLf _
            & "       DS.acmYear, DS.acmNo, DS.acvNo" & vbCrLf _
            & "       , DS.acmNo1, DS.acvNo1" & vbCrLf _
            & "       , DS.acmNo2, DS.acvNo2" & vbCrLf _
            & "       , DS.acmNoPrv " & vbCrLf _
            & "       , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo" & vbCrLf _
            & "       , IsNull(DS.acvBgtYear, M.acmYear) As acvBgtYear, IsNull(DS.acvBgtMonth , M.acmMonth) As acvBgtMonth" & vbCrLf _
            & "       , DS.acvBgtSourceCode, DS.acvAccKind, DS.acvBizCode" & vbCrLf _
            & "       , DS.acvOutlayYear, DS.acvPlanCode, DS.acvOutlayCode" & vbCrLf _
            & "       , DS.acvMoney, DS.acvMemo" & vbCrLf _
            & "       , DS.acvBgtDepCode" & vbCrLf _
            & "       , DS.acvPrePayFlag" & vbCrLf _
            & "       , DS.inspect" & vbCrLf _
            & "       , DS.acvPlanCateCode" & vbCrLf _
            & "       , DS.TotalPaid" & vbCrLf _
            & "       , DS.VisaMoneyLeft " & vbCrLf _
            & "       , K.AccKindName, orgName, BDV.dptName As acvBgtDepName " & vbCrLf _
            & "       , BizName, PN.plnPlanName As PlanName " & vbCrLf _
            & "       , O.oulOutlayName As OulName " & vbCrLf _
            & "       , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
            & "       , TotalPayThisTime " & vbCrLf _
            & "       , DS.acvPlanCodePN, DS.acvOutlayCodePN " & vbCrLf _
            & "       , PNN.plnPlanName As PlanNamePN, OPN.oulOutlayName As OulNamePN " & vbCrLf _
            & "       , PNN.plnAliasNo As plnAliasNoPN " & vbCrLf _
            & "		, DS.acvDesc, DS.acvPrePayKind " & vbCrLf _
            & "   From ( " & vbCrLf
        ' "0" reads only unpaid visa lines, "1" reads only pre-paid lines already in actPayVisa,
        ' and "2" reads both, so a caller can show what is left to pay next to what has been paid.
        If parTableFlag = "0" Then
            v_Str += GetActVisaReadyForPaySql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
        ElseIf parTableFlag = "1" Then
            v_Str += GetActPayVisaReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
        ElseIf parTableFlag = "2" Then
            v_Str += GetActVisaReadyForPaySql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
            ' Union, unlike Union All, also drops any row that is identical in all 33 columns
            ' across the two sources.
            v_Str += " Union " & vbCrLf
            v_Str += GetActPayVisaReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
        End If
        ' actMain is joined on acmNoPrv when it is set, else on acmNo, so lines carried over under
        ' a previous contract number still pick up that contract's month and units.
        v_Str += "   ) DS " & vbCrLf _
            & "      Left join actMain M ON M.acmYear=DS.acmYear And M.acmNo= isnull(DS.acmNoPrv, DS.acmNo) " & vbCrLf
        v_Str += " Left Join codAccKindName K On DS.acvAccKind = K.accKind    " & vbCrLf
        v_Str += " Left Join codBgtOrigin BO On DS.acvBgtSourceCode = BO.orgCode  " & vbCrLf
        ' Plan, business and PN plan names are versioned by codCodeVer, which must equal
        ' acvOutlayYear. A Null year is turned into '' and so matches only a code row whose
        ' version is empty.
        v_Str += " Left Join codPlanCode PN On DS.acvPlanCode = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        ' Here the two outlay joins compare acvOutlayYear directly, so a Null year finds no outlay
        ' name at all.
        v_Str += " Left Join codOutlayCode O On DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf
        v_Str += " Left Join codPlanCodePN PNN On DS.acvPlanCodePN = PNN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PNN.codCodeVer   " & vbCrLf
        v_Str += " Left Join codOutlayCodePN OPN On DS.acvOutlayCodePN = OPN.oulOutlayCode   And DS.acvOutlayYear = OPN.codCodeVer   " & vbCrLf
        v_Str += " Left Join codBizName BZ On DS.acvBizCode = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf
        ' BDV names the line's own budget department when acvBgtDepCode is set, else the
        ' contract's budget unit, else its mark unit. BD resolves the contract-level unit without
        ' the line override.
        v_Str += " Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo)   " & vbCrLf
        v_Str += " Left Join codDepartName BDV On  BDV.dptCode  =  IsNull(DS.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo))   " & vbCrLf
        ' This filters on DS.acmNoPrv, which both sources fill with acmNo whenever acmNoPrv is
        ' Null, so it matches the same contract number the inner queries were built for.
        v_Str += "   Where 1=1 And DS.acmYear=" & parAcmYear & " And DS.acmNoPrv=" & parAcmNo & vbCrLf
        ' A positive parAcmNo1 narrows to one acmNo1. Zero or less adds no filter at this level,
        ' and the inner queries have already applied their own acmNo1 test.
        If parAcmNo1 > 0 Then
            v_Str += " And DS.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        ' Comparing a Nothing string with String.Empty is True in VB, so an omitted group skips
        ' this filter. Both sources turn a Null acvGroupPay into '', so lines with no group always
        ' stay next to the lines of the requested group. Doubling single quotes keeps the value
        ' inside its SQL string literal.
        If parTableFlag = "2" AndAlso parAcvGroupPay <> String.Empty Then
            v_Str += " AND (DS.acvGroupPay='" & Replace(parAcvGroupPay, "'", "''") & "' OR DS.acvGroupPay='') " & vbCrLf
        End If

        ' The order follows the full key from contract year down to acvSubNo, so unpaid rows
        ' (payment keys 0) sort ahead of paid rows of the same visa line.
        v_Str += " Order By DS.acmYear, DS.acmNo, DS.acvNo, DS.acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo"

        Return v_Str
    End Function

    ''' <summary>
    ''' Builds the ready-for-payment query with GetReadyForPaySQL from the same arguments and
    ''' returns its rows through GetDBTable on parSqlCn. No transaction is passed, so the read runs
    ''' outside any transaction the caller holds.
    ''' </summary>
    Public Shared Function GetReadyForPayDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                            , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = Nothing _
                                            , Optional ByVal parAcpPayNoPrv As Integer = Nothing, Optional parTableFlag As String = "0", Optional ByVal parSqlCn As SqlConnection = Nothing, Optional parAcvGroupPay As String = Nothing) As DataTable
        Dim v_Str As String = GetReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parTableFlag, parAcvGroupPay)
        Return GetDBTable(v_Str, Nothing, parSqlCn)
    End Function

    ''' <summary>
    ''' Returns the query that lists every distinct positive acpPayNoPrv already used by the
    ''' contract in actPay or actPay1, largest first. parAcmNo1 is accepted but not part of the
    ''' text.
    ''' </summary>
    Public Shared Function GetAllActPayNoPrvSQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                        , Optional ByVal parAcmNo1 As Integer = 0) As String
        Dim v_Str As String
        ' Rows with a Null or zero acpPayNoPrv are left out by IsNull(acpPayNoPrv,0)>0, and the
        ' Union merges numbers that appear in both tables.
        v_Str = " Select " & vbCrLf _
            & "       acpPayNoPrv" & vbCrLf _
            & "   From actPay " & vbCrLf _
            & "   Where acmYear = " & parAcmYear & vbCrLf _
            & "       And acmNo=" & parAcmNo & vbCrLf _
            & "       And IsNull(acpPayNoPrv,0)>0 " & vbCrLf _
            & " Union " & vbCrLf _
            & " Select " & vbCrLf _
            & "       acpPayNoPrv" & vbCrLf _
            & "   From actPay1 " & vbCrLf _
            & "   Where acmYear = " & parAcmYear & vbCrLf _
            & "       And acmNo=" & parAcmNo & vbCrLf _
            & "       And IsNull(acpPayNoPrv,0)>0 " & vbCrLf
        ' The union is wrapped as DS so that Order By 1 Desc can sort on its single column. The
        ' first row therefore carries the highest number, which GetNewAcpPayNoPrv depends on.
        v_Str = " Select Distinct * " & vbCrLf _
            & "   From  (" & vbCrLf _
            & v_Str & vbCrLf _
            & "   ) DS " & vbCrLf _
            & "   Where 1=1 " & vbCrLf _
            & "   Order By 1 Desc "
        Return v_Str
    End Function
    ''' <summary>
    ''' Runs the list of used acpPayNoPrv values through GetDBTable, on the caller's transaction
    ''' when one is given.
    ''' </summary>
    Public Shared Function GetAllActPayNoPrvDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                                , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim v_Str As String
        v_Str = GetAllActPayNoPrvSQL(parAcmYear, parAcmNo, parAcmNo1)
        Return GetDBTable(v_Str, Nothing, parSqlCn, parSqlTrans)
    End Function
    ''' <summary>
    ''' Returns the next payment-batch number for a contract: the highest acpPayNoPrv in actPay or
    ''' actPay1, plus one.
    ''' </summary>
    Public Shared Function GetNewAcpPayNoPrv(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                                , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
        Dim v_Int As Integer
        ' The query puts the highest number in its first row. Appending "" turns a Nothing result
        ' into a string, and Val gives 0 for text that does not start with a number, so a contract
        ' with no batches yet gets 1. Passing parSqlTrans reads inside the caller's transaction.
        v_Int = Val(GetDBVal(GetAllActPayNoPrvSQL(parAcmYear, parAcmNo, parAcmNo1), Nothing, parSqlCn, parSqlTrans) & "")
        ' With existing numbers 1, 2 and 5, the first row holds 5 and the method returns 6; gaps
        ' below the maximum are not reused.
        Return v_Int + 1
    End Function

    ''' <summary>
    ''' Returns one summary row per payment batch, grouped by contract year, contract (as acmNoPrv),
    ''' acmNo1, payment year and acpPayNoPrv. Rows come from actPay joined to its actPayVisa lines
    ''' and from actPay1 left-joined to its actPayVisa1 lines. Optional filters are appended to each
    ''' branch separately. parAcvGroupPay restricts the result to one group, and parOrderTxt
    ''' replaces the default order. The parSelectTxt, parWhereTxt and parAcpAutoPrePayFlag arguments
    ''' do not appear in the text.
    ''' </summary>
    Public Shared Function GetActPayMixPayListSQL(ByVal parAcmYear As Integer _
                                                    , ByVal parAcmNo As Integer _
                                                    , Optional ByVal parAcpPayYear As Integer = Nothing _
                                                    , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
                                                    , Optional ByVal parAcmNo1 As Integer = 0 _
                                                    , Optional ByVal parAcpAutoPrePayFlag As String = "0" _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional parAcvGroupPay As String = Nothing) As String
        Dim v_Str As String
        ' acpMoney is a Sum over the rows left after the Union. Each branch selects header columns
        ' plus acmNoPrv and acvGroupPay, so a payment's lines that share those values collapse to
        ' one row. For example, three lines in one group add acpMoney once, while lines in two
        ' groups add it twice. acmMoney sums actMain.acmMoney over the contracts whose top, source
        ' or own word number equals this contract's acmWordNum. acmMoneyPersonal sums the
        ' contract's actVisa money for the group given by Max(acvGroupPay).
        v_Str = " Select " & vbCrLf _
                & "       DS.acmYear, DS.acmNoPrv As acmNo, DS.acmNoPrv " & vbCrLf _
                & "       , IsNull(DS.acmNo1, 0) As acmNo1, DS.acpPayYear, DS.acpPayNoPrv " & vbCrLf _
                & "       , Max(DS.acpPayYear) As acpPayYear, Max(DS.acpPayNo) As acpPayNo " & vbCrLf _
                & "       , Max(DS.acpMarkDate) As acpMarkDate, Sum(IsNull(DS.acpMoney,0)) As acpMoney" & vbCrLf _
                & "       , Max(DS.acpGroupNo) As acpGroupNo, Max(DS.acpPayName) As acpPayName " & vbCrLf _
                & "       , Max(DS.acpMemo) As acpMemo " & vbCrLf _
                & "       , Max(DS.acpSubMemo) As acpSubMemo " & vbCrLf _
                & "       , Max(DS.acpModifyUser) As acpModifyUser " & vbCrLf _
                & "       , Max(DS.acpModifyDTime) As acpModifyDTime " & vbCrLf _
                & "       , Max(DS.acpUnitPassFlag) As acpUnitPassFlag " & vbCrLf _
                & "       , Max(DS.acpUnitPassDate) As acpUnitPassDate " & vbCrLf _
                & "       , Max(DS.acpUnitPassUser) As acpUnitPassUser " & vbCrLf _
                & "       , Max(DS.acpPassFlag) As acpPassFlag " & vbCrLf _
                & "       , Max(DS.acpPassDate) As acpPassDate" & vbCrLf _
                & "       , Max(DS.acpPassUser) As acpPassUser" & vbCrLf _
                & "       , Max(M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                & "       , Max(WD.dptName) As acmWorkDepName " & vbCrLf _
                & "       , Max(DS.acpPayCnt) As acpPayCnt " & vbCrLf _
                & "       , Max(DS.acpProdVisaKind) As acpProdVisaKind" & vbCrLf _
                & "       , Max(DS.acpEtcPayment) As acpEtcPayment, Max(DS.acpEtcPayWordNum) As acpEtcPayWordNum  " & vbCrLf _
                & "       , Max(M.acmWordNum) As acmWordNum " & vbCrLf _
                & "       , (SELECT SUM(a.acmMoney) " & vbCrLf _
                & "            FROM actMain a " & vbCrLf _
                & "           WHERE MAX(M.acmYear)=a.acmYear " & vbCrLf _
                & "             AND MAX(M.acmWordNum)=ISNULL(ISNULL(a.acmTopWordNum, a.acmSourWordNum), a.acmWordNum) " & vbCrLf _
                & "        ) As acmMoney " & vbCrLf _
                & "       , (SELECT SUM(V.acvMoney) " & vbCrLf _
                & "            FROM actVisa V " & vbCrLf _
                & "          WHERE MAX(M.acmYear) = V.acmYear And MAX(M.acmNo) = ISNULL(V.acmNoPrv, V.acmNo) " & vbCrLf _
                & "            AND V.acvGroupPay=MAX(DS.acvGroupPay)) AS acmMoneyPersonal " & vbCrLf _
                & "       , Max(M.acmProdLevelKind) As acmProdLevelKind " & vbCrLf _
                & "       , Max(M.acmProdVisaKind) As acmProdVisaKind " & vbCrLf _
                & "       , Max(M.acmProdKind) As acmProdKind" & vbCrLf _
                & "       , Max(DS.acpPayMonth) As acpPayMonth " & vbCrLf _
                & "       , Max(DS.acpPayDay) As acpPayDay " & vbCrLf _
                & "       , Max(DS.acmDate) As acmDate " & vbCrLf _
                & "       , Max(DS.acvGroupPay) As acvGroupPay " & vbCrLf _
                & "   From (" & vbCrLf _
                & " Select " & vbCrLf _
                & "       P.acmYear, P.acmNo, P.acmNo1, IsNull(PV.acmNoPrv, PV.acmNo) As acmNoPrv " & vbCrLf _
                & "       , P.acpPayYear, P.acpPayNo  " & vbCrLf _
                & "       , 0 As acpPayNo1 " & vbCrLf _
                & "       , P.acpPayNoPrv " & vbCrLf _
                & "       , P.acpMarkDate " & vbCrLf _
                & "       , P.acpMoney " & vbCrLf _
                & "       , P.acpGroupNo " & vbCrLf _
                & "       , P.acpPayName " & vbCrLf _
                & "       , P.acpMemo " & vbCrLf _
                & "       , P.acpSubMemo " & vbCrLf _
                & "       , P.acpModifyUser " & vbCrLf _
                & "       , P.acpModifyDTime " & vbCrLf _
                & "       , P.acpUnitPassFlag " & vbCrLf _
                & "       , P.acpUnitPassDate " & vbCrLf _
                & "       , P.acpUnitPassUser " & vbCrLf _
                & "       , P.acpPassFlag " & vbCrLf _
                & "       , P.acpPassDate " & vbCrLf _
                & "	   , P.acpPassUser " & vbCrLf _
                & "       , P.acpPayCnt " & vbCrLf _
                & "       , P.acpProdVisaKind " & vbCrLf _
                & "       , P.acpEtcPayment, P.acpEtcPayWordNum " & vbCrLf _
                & "       , P.acpPayMonth, P.acpPayDay, P.acmDate " & vbCrLf _
                & "       , V.acvGroupPay " & vbCrLf _
                & "       From actPay P " & vbCrLf _
                & "               Join actPayVisa PV On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf _
                & "                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf _
                & "       LEFT JOIN actVisa V ON PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo " & vbCrLf _
                & "   Where IsNull(P.acpPayNoPrv,0) >0 And P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf
        ' Only a positive year filters. The Nothing default is 0, so omitting it keeps every
        ' payment year.
        If parAcpPayYear > 0 Then
            v_Str += " And P.acpPayYear = " & parAcpPayYear & vbCrLf
        End If
        ' The batch filter tests the line table's acpPayNoPrv, reading Null as 0, rather than the
        ' header's.
        If parAcpPayNoPrv > 0 Then
            v_Str += " And IsNull(PV.acpPayNoPrv,0) = " & parAcpPayNoPrv & vbCrLf
        End If
        ' This line ends without vbCrLf, but the next text starts with a space, so the two do not
        ' run together.
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(PV.acmNo1, 0)=" & parAcmNo1
        End If
        ' In the actPay1 branch acpPayNo is forced to 0 and the real sub-number goes in acpPayNo1.
        ' The payment year is acpPayYear1 when set, else acpPayYear. Columns that actPay1 lacks
        ' are Null so the shape matches the first branch. Because the join to actPayVisa1 is a
        ' Left Join, a header with no lines still gives one row, with Null acmNo1 and acmNoPrv.
        v_Str += " Union " & vbCrLf _
            & "      Select " & vbCrLf _
            & "       P1.acmYear, P1.acmNo, PV1.acmNo1, IsNull(PV1.acmNoPrv, PV1.acmNo) As acmNoPrv " & vbCrLf _
            & "       , ISNULL(P1.acpPayYear1, P1.acpPayYear) AS acpPayYear, 0 As acpPayNo " & vbCrLf _
            & "       , IsNull(P1.acpPayNo1,0) As acpPayNo1 " & vbCrLf _
            & "       , IsNull(P1.acpPayNoPrv, 0) As acpPayNoPrv " & vbCrLf _
            & "       , P1.acpMarkDate " & vbCrLf _
            & "       , P1.acpMoney " & vbCrLf _
            & "       , P1.acpGroupNo " & vbCrLf _
            & "       , P1.acpPayName " & vbCrLf _
            & "       , P1.acpMemo " & vbCrLf _
            & "       , P1.acpSubMemo " & vbCrLf _
            & "       , P1.acpModifyUser " & vbCrLf _
            & "       , P1.acpModifyDTime " & vbCrLf _
            & "       , P1.acpUnitPassFlag " & vbCrLf _
            & "       , P1.acpUnitPassDate " & vbCrLf _
            & "       , P1.acpUnitPassUser " & vbCrLf _
            & "       , P1.acpPassFlag " & vbCrLf _
            & "       , P1.acpPassDate " & vbCrLf _
            & "       , P1.acpPassUser " & vbCrLf _
            & "       , P1.acpPayCnt " & vbCrLf _
            & "       , Null As acpProdVisaKind" & vbCrLf _
            & "       , Null As acpEtcPayment, Null As acpEtcPayWordNum  " & vbCrLf _
            & "       , P1.acpPayMonth, P1.acpPayDay, P1.acmDate " & vbCrLf _
            & "       , V.acvGroupPay " & vbCrLf _
            & "       From actPay1 P1 " & vbCrLf _
            & "               Left Join actPayVisa1 PV1 " & vbCrLf _
            & "                   On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo)" & vbCrLf _
            & "                   And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo" & vbCrLf _
            & "                      And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf _
            & "       LEFT JOIN actVisa V ON PV1.acmYear=V.acmYear AND PV1.acmNo=V.acmNo AND PV1.acvNo=V.acvNo " & vbCrLf _
            & "   Where IsNull(P1.acpPayNoPrv,0) >0 And P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & vbCrLf
        ' The year filter uses the same acpPayYear1 fallback as the selected column, so grouping
        ' and filtering agree on the year.
        If parAcpPayYear > 0 Then
            v_Str += " And ISNULL(P1.acpPayYear1, P1.acpPayYear) = " & parAcpPayYear & vbCrLf
        End If
        ' As in the first branch, a header with no actPayVisa1 line has a Null PV1.acpPayNoPrv
        ' here and fails any positive batch filter.
        If parAcpPayNoPrv > 0 Then
            v_Str += " And IsNull(PV1.acpPayNoPrv,0) = " & parAcpPayNoPrv & vbCrLf
        End If
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(PV1.acmNo1, 0)=" & parAcmNo1
        End If
        ' actMain and the work-unit name are joined on DS.acmNo, the header's contract number, not
        ' on acmNoPrv.
        v_Str += " ) DS " & vbCrLf _
            & "               Left Join actMain M On M.acmYear=DS.acmYear And M.acmNo=DS.acmNo" & vbCrLf _
            & "               Left Join codDepartName WD On WD.dptCode=M.acmWorkUnitNo " & vbCrLf
        ' "WHERE 1=1" lets the optional group condition always start with AND.
        v_Str += "WHERE 1=1 " & vbCrLf
        ' Unlike GetReadyForPaySQL, this is an exact match with no '' fallback. A Nothing argument
        ' equals String.Empty in VB and skips the filter.
        If parAcvGroupPay <> String.Empty Then
            v_Str += " AND DS.acvGroupPay='" & Replace(parAcvGroupPay, "'", "''") & "'" & vbCrLf
        End If
        'Group是為了之後要抓取多比相同發包層級產品類別的資料，取acmMoneyPersonal
        v_Str += "  Group By DS.acmYear, DS.acmNoPrv, IsNull(DS.acmNo1, 0), DS.acpPayYear, DS.acpPayNoPrv "

        v_Str += " Order By "
        ' A string compared with Nothing by <> in VB is tested against "", so both Nothing and ""
        ' use the default order. The default sorts every key ascending except the last,
        ' acpPayNoPrv, which sorts descending.
        If parOrderTxt <> Nothing Then
            v_Str += parOrderTxt
        Else
            v_Str += " DS.acmYear, DS.acmNoPrv, IsNull(DS.acmNo1, 0), DS.acpPayYear, DS.acpPayNoPrv Desc "
        End If

        Return v_Str
    End Function

    ''' <summary>
    ''' Returns one row per actPay header of the contract that has a positive acpPayNoPrv, with each
    ''' payment field taken from the matching actPay1 row when one exists and from actPay otherwise,
    ''' plus the work unit and its name. Filters follow the same positive-value rules as
    ''' GetActPayMixPayListSQL, with no grouping or ordering.
    ''' </summary>
    Public Shared Function GetActPayMixPayListSQLV1(ByVal parAcmYear As Integer _
                                            , ByVal parAcmNo As Integer _
                                            , Optional ByVal parAcpPayYear As Integer = Nothing _
                                            , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
                                            , Optional ByVal parAcmNo1 As Integer = 0 _
                                            , Optional ByVal parAcpAutoPrePayFlag As String = "0") As String
        Dim v_Str As String
        ' actPay1 is matched on the four-part payment key only, so a header with several actPay1
        ' sub-numbers appears once per sub-number, each showing its own acpPayNo1.
        v_Str = " Select " & vbCrLf _
            & "       P.acmYear, P.acmNo, P.acmNo1 " & vbCrLf _
            & "       , P.acpPayYear, P.acpPayNo " & vbCrLf _
            & "       , IsNull(P1.acpPayNo1,0) As acpPayNo1 " & vbCrLf _
            & "       , IsNull(P1.acpPayNoPrv, P.acpPayNoPrv) As acpPayNoPrv " & vbCrLf _
            & "       , IsNull(P1.acpMarkDate, P.acpMarkDate) As acpMarkDate " & vbCrLf _
            & "       , IsNull(P1.acpMoney, P.acpMoney) As acpMoney " & vbCrLf _
            & "       , IsNull(P1.acpGroupNo, P.acpGroupNo) As acpGroupNo " & vbCrLf _
            & "       , IsNull(P1.acpPayName, P.acpPayName) As acpPayName " & vbCrLf _
            & "       , IsNull(P1.acpMemo, P.acpMemo) As acpMemo " & vbCrLf _
            & "       , IsNull(P1.acpSubMemo, P.acpSubMemo) As acpSubMemo " & vbCrLf _
            & "       , IsNull(P1.acpModifyUser, P.acpModifyUser) As acpModifyUser " & vbCrLf _
            & "       , IsNull(P1.acpModifyDTime, P.acpModifyDTime) As acpModifyDTime " & vbCrLf _
            & "       , IsNull(P1.acpUnitPassFlag, P.acpUnitPassFlag) As acpUnitPassFlag " & vbCrLf _
            & "       , IsNull(P1.acpUnitPassDate, P.acpUnitPassDate) As acpUnitPassDate " & vbCrLf _
            & "       , IsNull(P1.acpPassFlag, P.acpPassFlag) As acpPassFlag " & vbCrLf _
            & "       , IsNull(P1.acpPassDate, P.acpPassDate) As acpPassDate " & vbCrLf _
            & "       , M.acmWorkUnitNo, WD.dptName As acmWorkDepName " & vbCrLf _
            & "       From actPay P " & vbCrLf _
            & "               Left Join actPay1 P1 " & vbCrLf _
            & "                   On P1.acmYear=P.acmYear And P1.acmNo=P.acmNo" & vbCrLf _
            & "                   And P1.acpPayYear=P.acpPayYear And P1.acpPayNo=P.acpPayNo" & vbCrLf _
            & "               Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo" & vbCrLf _
            & "               Left Join codDepartName WD On WD.dptCode=M.acmWorkUnitNo " & vbCrLf _
            & "   Where IsNull(IsNull(P1.acpPayNoPrv, P.acpPayNoPrv),0) >0" _
            & " And P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf
        ' Each optional filter applies only when its argument is positive, and each uses the same
        ' actPay1-over-actPay fallback as the selected columns.
        If parAcpPayYear > 0 Then
            v_Str += " And P.acpPayYear = " & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNoPrv > 0 Then
            v_Str += " And IsNull(P1.acpPayNoPrv, P.acpPayNoPrv) = " & parAcpPayNoPrv & vbCrLf
        End If
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(P1.acmNo1, P.acmNo1)=" & parAcmNo1
        End If

        Return v_Str
    End Function

    ''' <summary>
    ''' Passes every argument through to GetActPayMixPayListSQL and returns the grouped batch list
    ''' through GetDBTable on parSqlCn, outside any transaction.
    ''' </summary>
    Public Shared Function GetActPayMixPayListDT(ByVal parAcmYear As Integer _
                                                , ByVal parAcmNo As Integer _
                                                , Optional ByVal parAcpPayYear As Integer = Nothing _
                                                , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
                                                , Optional ByVal parAcmNo1 As Integer = 0 _
                                                , Optional ByVal parAcpAutoPrePayFlag As String = "0" _
                                                    , Optional ByVal parSelectTxt As String = Nothing _
                                                    , Optional ByVal parWhereTxt As String = Nothing _
                                                    , Optional ByVal parOrderTxt As String = Nothing _
                                                    , Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parAcvGroupPay As String = Nothing) As DataTable
        Dim V_Str As String = GetActPayMixPayListSQL(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1, parAcpAutoPrePayFlag, parSelectTxt, parWhereTxt, parOrderTxt, parAcvGroupPay)
        Return GetDBTable(V_Str, Nothing, parSqlCn)
    End Function
    ''' <summary>
    ''' Returns the detail lines of one payment batch (acpPayYear plus acpPayNoPrv) from actPay
    ''' joined to actPayVisa, marked DataFlag 11. It emits 62 columns in the same order as
    ''' GetActPayVisa1Data. The columns that only actPay1/actPayVisa1 have are filled with 0 or Null
    ''' so the two can be joined by Union.
    ''' </summary>
    Public Shared Function GetActPayVisaData(ByVal parAcmYear As Integer _
                                                            , ByVal parAcmNo As Integer _
                                                            , ByVal parAcpPayYear As Integer _
                                                            , ByVal parAcpPayNoPrv As Integer _
                                                            , Optional ByVal parAcmNo1 As Integer = 0) As String
        Dim v_Str As String
        ' acpPayYear1 repeats acpPayYear, so an outer IsNull(acpPayYear1, acpPayYear) gives the
        ' same year for rows from either source. acmNo comes from the line table while the header
        ' is matched on IsNull(PV.acmNoPrv, PV.acmNo), so a carried-over line keeps its own
        ' contract number.
        v_Str = " Select " & vbCrLf _
            & "      P.acmYear, P.acmNo1 " & vbCrLf _
            & "      , P.acpPayYear, P.acpPayYear AS acpPayYear1, P.acpPayNo " & vbCrLf _
            & "      , 0 acpPayNo1, P.acpPayNoPrv " & vbCrLf _
            & "      , P.acpMarkDate, P.acpMoney " & vbCrLf _
            & "      , P.acpGroupNo, P.acpPayName" & vbCrLf _
            & "      , P.acpMemo, P.acpSubMemo" & vbCrLf _
            & "      , P.acpModifyUser, P.acpModifyDTime" & vbCrLf _
            & "      , P.acpUnitPassFlag, P.acpUnitPassDate " & vbCrLf _
            & "      , P.acpPassFlag, P.acpPassDate" & vbCrLf _
            & "      , P.acpPayCnt, P.acpEtcPayment, P.acpEtcPayWordNum " & vbCrLf _
            & "      , P.acpProdVisaKind " & vbCrLf _
            & "      , PV.acmNo, PV.acvNo, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acvSubNo, 0 As acvSubNo1 " & vbCrLf _
            & "      , PV.acvBgtDepCode, PV.acvBgtSourceCode, PV.acvAccKind" & vbCrLf _
            & "      , PV.acvOutlayYear, PV.acvOutlayCode, PV.acvPlanCode" & vbCrLf _
            & "      , PV.acvBizCode, PV.acvMoney, PV.acvAdjustMoney, PV.acvMemo  " & vbCrLf _
            & "      , PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime, PV.acvTranUser  " & vbCrLf _
            & "      , PV.acvExchNo, PV.inspect, PV.acvPrePayFlag " & vbCrLf _
            & "      , Null As acvTranID1, Null As acvExchNo1 " & vbCrLf _
            & "      , PV.acmNoPrv  " & vbCrLf _
            & "      , PV.acvFinalKind, PV.acvFinalDate" & vbCrLf _
            & "      , 11 As DataFlag " & vbCrLf _
            & "      , P.acpPayMonth, P.acpPayDay, P.acmDate " & vbCrLf _
            & "      , Null As acvRePayNo " & vbCrLf _
            & "        , PV.acvPlanCodePN, PV.acvOutlayCodePN " & vbCrLf _
            & "		, acvDesc , acvPrePayKind " & vbCrLf _
            & "       , PV.acvMixPayGrpNo " & vbCrLf _
            & "       From actPay P " & vbCrLf _
            & "         Join actPayVisa PV On P.acmYear= PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf _
            & "             And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf _
            & "   Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf _
            & "          And P.acpPayYear=" & parAcpPayYear & " And P.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf
        ' A positive parAcmNo1 adds a header-level acmNo1 filter, reading Null as 0.
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(P.acmNo1,0)=" & parAcmNo1
        End If
        Return v_Str
    End Function
    ''' <summary>
    ''' Returns the actPay1/actPayVisa1 detail lines of one batch, marked DataFlag 12, in the same
    ''' 62-column layout as GetActPayVisaData. Budget, accounting, outlay, plan and business codes
    ''' that are Null on the actPayVisa1 line are filled from the actPayVisa line with the same visa
    ''' and payment key. The batch year is matched on acpPayYear1 when it is set, else acpPayYear.
    ''' parAcmNo1 does not appear in the text.
    ''' </summary>
    Public Shared Function GetActPayVisa1Data(ByVal parAcmYear As Integer _
                                                   , ByVal parAcmNo As Integer _
                                                   , ByVal parAcpPayYear As Integer _
                                                   , ByVal parAcpPayNoPrv As Integer _
                                                   , Optional ByVal parAcmNo1 As Integer = 0) As String
        ' The Left Join to actPayVisa needs all ten key parts to match, so a line with no
        ' actPayVisa counterpart keeps its own values, Null where unset.
        Return " Select " & vbCrLf _
             & "      P1.acmYear, PV1.acmNo1 " & vbCrLf _
             & "      , P1.acpPayYear, P1.acpPayYear1, P1.acpPayNo " & vbCrLf _
             & "      , P1.acpPayNo1, P1.acpPayNoPrv " & vbCrLf _
             & "      , P1.acpMarkDate, P1.acpMoney " & vbCrLf _
             & "      , P1.acpGroupNo, P1.acpPayName" & vbCrLf _
             & "      , P1.acpMemo, P1.acpSubMemo" & vbCrLf _
             & "      , P1.acpModifyUser, P1.acpModifyDTime" & vbCrLf _
             & "      , P1.acpUnitPassFlag, P1.acpUnitPassDate " & vbCrLf _
             & "      , P1.acpPassFlag, P1.acpPassDate" & vbCrLf _
             & "      , Null As acpPayCnt, Null As acpEtcPayment, Null As acpEtcPayWordNum  " & vbCrLf _
             & "      , Null As acpProdVisaKind " & vbCrLf _
             & "      , PV1.acmNo, PV1.acvNo, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2, PV1.acvSubNo, PV1.acvSubNo1 " & vbCrLf _
             & "      , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode" & vbCrLf _
             & "      , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf _
             & "      , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind" & vbCrLf _
             & "      , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear" & vbCrLf _
             & "      , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode" & vbCrLf _
             & "      , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode" & vbCrLf _
             & "      , IsNull(PV1.acvBizCode, PV.acvBizCode) As acvBizCode" & vbCrLf _
             & "      , PV1.acvMoney, PV1.acvAdjustMoney, PV1.acvMemo  " & vbCrLf _
             & "      , PV1.acvTranID, PV1.acvTranBNo, PV1.acvTranDTime, PV1.acvTranUser  " & vbCrLf _
             & "      , PV1.acvExchNo, PV1.inspect, PV1.acvPrePayFlag " & vbCrLf _
             & "      , PV1.acvTranID1, PV1.acvExchNo1 " & vbCrLf _
             & "      , PV1.acmNoPrv  " & vbCrLf _
             & "      , PV1.acvFinalKind, PV1.acvFinalDate" & vbCrLf _
             & "      , 12 As DataFlag " & vbCrLf _
             & "      , P1.acpPayMonth, P1.acpPayDay, P1.acmDate " & vbCrLf _
             & "      , PV1.acvRePayNo " & vbCrLf _
             & "         , PV1.acvPlanCodePN, PV1.acvOutlayCodePN " & vbCrLf _
             & "		, PV1.acvDesc, PV1.acvPrePayKind " & vbCrLf _
             & "      , PV1.acvMixPayGrpNo " & vbCrLf _
             & "       From actPay1 P1" & vbCrLf _
             & "         Join actPayVisa1 PV1 On P1.acmYear= PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf _
             & "             And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo " & vbCrLf _
             & "             And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf _
             & "         Left Join actPayVisa PV  " & vbCrLf _
             & "                   On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo " & vbCrLf _
             & "                   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf _
             & "                   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf _
             & "                   And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf _
             & "   Where P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & vbCrLf _
             & "          And ISNULL(P1.acpPayYear1, P1.acpPayYear)=" & parAcpPayYear & " And P1.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf
    End Function

    ''' <summary>
    ''' Returns the detail lines of one payment batch with display names, drawn by parTableFlag from
    ''' GetActPayVisaData ("0"), GetActPayVisa1Data ("1") or both ("2"). Distinct drops repeated
    ''' rows. parAcpPayYear filters only when positive, parAcpPayNoPrv whenever it is 0 or more, and
    ''' parAcmNo1 only when positive.
    ''' </summary>
    Public Shared Function GetAllPayDataSql(ByVal parAcmYear As Integer _
                                                            , ByVal parAcmNo As Integer _
                                                            , ByVal parAcpPayYear As Integer _
                                                            , ByVal parAcpPayNoPrv As Integer _
                                                            , Optional ByVal parAcmNo1 As Integer = 0 _
                                                            , Optional parTableFlag As String = "0") As String
        Dim v_Str As String
        ' The select lists acmNoPrv twice, so the result carries two columns with that name.
        ' Unqualified names resolve to DS unless a joined table also has them. acmNo1 reads Null
        ' as 0.
        v_Str = " Select Distinct " & vbCrLf _
            & "       DS.acmYear, DS.acmNo, IsNull(acmNo1, 0) As acmNo1  " & vbCrLf _
            & "       , acpPayYear, acpPayYear1, DS.acpPayNo, acpPayNo1 " & vbCrLf _
            & "       , acvNo, acvNo1, acmNo2, acvNo2, acvSubNo, acvSubNo1 " & vbCrLf _
            & "       , acmNoPrv, acpPayNoPrv " & vbCrLf _
            & "       , acpMarkDate, acpMoney, acpGroupNo, acpPayName " & vbCrLf _
            & "       , acpMemo, acpSubMemo, acpModifyUser, acpModifyDTime " & vbCrLf _
            & "       , acpUnitPassFlag, acpUnitPassDate" & vbCrLf _
            & "       , acpPassFlag, acpPassDate" & vbCrLf _
            & "       , acpPayCnt, acpEtcPayment, acpEtcPayWordNum " & vbCrLf _
            & "       , acpProdVisaKind " & vbCrLf _
            & "       , acvBgtDepCode, BDV.dptName As acvBgtDepName " & vbCrLf _
            & "       , acvBgtSourceCode, BO.orgName " & vbCrLf _
            & "       , acvAccKind, K.accKindName " & vbCrLf _
            & "       , acvOutlayYear, acvOutlayCode, O.oulOutlayName As OulName " & vbCrLf _
            & "       , acvPlanCode, PN.plnPlanName As PlanName " & vbCrLf _
            & "       , acvBizCode, BZ.bizName" & vbCrLf _
            & "       , acvMoney, acvAdjustMoney, acvMemo  " & vbCrLf _
            & "       , acvTranID, acvTranBNo, acvTranDTime, acvTranUser  " & vbCrLf _
            & "       , acvExchNo, acvTranID1, acvExchNo1, acmNoPrv  " & vbCrLf _
            & "       , DataFlag, DS.inspect, DS.acvPrePayFlag " & vbCrLf _
            & "       , acvFinalKind, acvFinalDate" & vbCrLf _
            & "       , M.acmWorkUnitNo, WD.dptName As acmWorkDepName " & vbCrLf _
            & "       , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
            & "       , M.acmWordNum, M.acmMoney" & vbCrLf _
            & "       , DS.acpPayMonth, DS.acpPayDay, DS.acmDate " & vbCrLf _
            & "       , DS.acvRePayNo " & vbCrLf _
            & "       , DS.acvPlanCodePN, DS.acvOutlayCodePN " & vbCrLf _
            & "       , OPN.oulOutlayName As OulNamePN " & vbCrLf _
            & "       , PNN.plnPlanName As PlanNamePN " & vbCrLf _
            & "       , PNN.plnAliasNo As plnAliasNoPN " & vbCrLf _
            & "		, DS.acvDesc, DS.acvPrePayKind " & vbCrLf _
            & "       , DS.acvMixPayGrpNo " & vbCrLf _
            & "  From  " & vbCrLf _
            & "          ( " & vbCrLf
        ' Only "0", "1" and "2" add a row source. With "2", the Union merges the two 62-column
        ' result sets.
        If parTableFlag = "0" Then
            v_Str += GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parTableFlag = "1" Then
            v_Str += GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parTableFlag = "2" Then
            v_Str += GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
            v_Str += " Union "
            v_Str += GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        End If
        ' actMain is joined on acmNoPrv when set, else acmNo. Because the Where then tests
        ' M.acmYear and M.acmNo, rows with no matching actMain are dropped despite the Left Join.
        ' The versioned code joins compare acvOutlayYear as they do in GetReadyForPaySQL.
        v_Str += " ) DS " & vbCrLf _
            & "   Left Join actMain M   " & vbCrLf _
            & "   On M.acmYear= DS.acmYear And M.acmNo=IsNull(DS.acmNoPrv, DS.acmNo) " & vbCrLf _
            & "  Left Join codAccKindName K On IsNull(DS.acvAccKind, '') = K.accKind " & vbCrLf _
            & "  Left Join codBgtOrigin BO On   IsNull(DS.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf _
            & "  Left Join codPlanCode PN On   IsNull( DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf _
            & "  Left Join codOutlayCode O On  DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf _
            & "  Left Join codPlanCodePN PNN On   IsNull(DS.acvPlanCodePN,'') = PNN.plnPlanCode And DS.acvOutlayYear = PNN.codCodeVer   " & vbCrLf _
            & "  Left Join codOutlayCodePN OPN On  DS.acvOutlayCodePN = OPN.oulOutlayCode   And DS.acvOutlayYear = OPN.codCodeVer   " & vbCrLf _
            & "  Left Join codBizName BZ On  IsNull(DS.acvBizCode,'' ) = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer   " & vbCrLf _
            & "  Left Join codDepartName WD On  WD.dptCode  = IsNull(M.acmWorkUnitNo, '')  " & vbCrLf _
            & "  Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  " & vbCrLf _
            & "  Left Join codDepartName BDV On  BDV.dptCode  = IsNull(DS.acvBgtDepCode,'') " & vbCrLf _
            & "  Where 1=1 And M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' The year test repeats the acpPayYear1 fallback, so actPay1 rows are compared on the same
        ' year their inner query used.
        If parAcpPayYear > 0 Then
            v_Str += " And IsNull(ISNULL(DS.acpPayYear1, DS.acpPayYear), 0) = " & parAcpPayYear & vbCrLf
        End If

        ' The test is > -1, so 0 is a real filter value: it keeps rows whose acpPayNoPrv is Null
        ' or 0.
        If parAcpPayNoPrv > -1 Then
            v_Str += " And IsNull(DS.acpPayNoPrv, 0) = " & parAcpPayNoPrv & vbCrLf
        End If
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(DS.acmNo1, 0)=" & parAcmNo1
        End If


        Return v_Str
    End Function
    ''' <summary>
    ''' Builds the same row sources as GetAllPayDataSql but starts from actMain and left-joins DS on
    ''' DS.acmNo, without Distinct or the PN and payment-date columns. A contract with no lines
    ''' therefore still returns one row of contract columns, with the DS columns Null.
    ''' </summary>
    Public Shared Function GetAllPayDataSqlV2(ByVal parAcmYear As Integer _
                                                            , ByVal parAcmNo As Integer _
                                                            , ByVal parAcpPayYear As Integer _
                                                            , ByVal parAcpPayNoPrv As Integer _
                                                            , Optional ByVal parAcmNo1 As Integer = 0 _
                                                            , Optional parTableFlag As String = "0") As String
        Dim v_Str As String
        ' acmNoPrv is listed twice here as well, and DS columns that are not listed, such as
        ' acpPayYear1, are read by the year filter but not returned.
        v_Str = " Select " & vbCrLf _
            & "      DS.acmYear, DS.acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1 " & vbCrLf _
            & "      , acvNo, acvNo1, acmNo2, acvNo2, acvSubNo, acvSubNo1 " & vbCrLf _
            & "      , acmNoPrv, acpPayNoPrv " & vbCrLf _
            & "      , acpMarkDate, acpMoney, acpGroupNo, acpPayName " & vbCrLf _
            & "      , acpMemo, acpSubMemo, acpModifyUser, acpModifyDTime " & vbCrLf _
            & "      , acpUnitPassFlag, acpUnitPassDate" & vbCrLf _
            & "      , acpPassFlag, acpPassDate" & vbCrLf _
            & "      , acpPayCnt, acpEtcPayment, acpEtcPayWordNum " & vbCrLf _
            & "      , acpProdVisaKind " & vbCrLf _
            & "      , acvBgtDepCode, BDV.dptName As acvBgtDepName " & vbCrLf _
            & "      , acvBgtSourceCode, BO.orgName " & vbCrLf _
            & "      , acvAccKind, K.accKindName " & vbCrLf _
            & "      , acvOutlayYear, acvOutlayCode, O.oulOutlayName As OulName " & vbCrLf _
            & "      , acvPlanCode, PN.plnPlanName As PlanName " & vbCrLf _
            & "      , acvBizCode, BZ.bizName" & vbCrLf _
            & "      , acvMoney, acvAdjustMoney, acvMemo  " & vbCrLf _
            & "      , acvTranID, acvTranBNo, acvTranDTime, acvTranUser  " & vbCrLf _
            & "      , acvExchNo, acvTranID1, acvExchNo1, acmNoPrv  " & vbCrLf _
            & "      , DataFlag, DS.inspect, DS.acvPrePayFlag " & vbCrLf _
            & "      , acvFinalKind, acvFinalDate" & vbCrLf _
            & "      , M.acmWorkUnitNo, WD.dptName As acmWorkDepName " & vbCrLf _
            & "      , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
            & "      , M.acmWordNum, M.acmMoney" & vbCrLf _
            & "  From actMain M " & vbCrLf _
            & "      Left Join " & vbCrLf _
            & "          ( " & vbCrLf
        If parTableFlag = "0" Then
            v_Str += GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parTableFlag = "1" Then
            v_Str += GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parTableFlag = "2" Then
            v_Str += GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
            v_Str += " Union "
            v_Str += GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        End If
        ' The join uses DS.acmNo, not the acmNoPrv fallback, so lines carried over from another
        ' contract number stay Null for that contract.
        v_Str += " ) DS " & vbCrLf _
            & "   On M.acmYear= DS.acmYear And M.acmNo=DS.acmNo " & vbCrLf _
            & "  Left Join codAccKindName K On IsNull(DS.acvAccKind, '') = K.accKind " & vbCrLf _
            & "  Left Join codBgtOrigin BO On   IsNull(DS.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf _
            & "  Left Join codPlanCode PN On   IsNull( DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf _
            & "  Left Join codOutlayCode O On  DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf _
            & "  Left Join codBizName BZ On  IsNull(DS.acvBizCode,'' ) = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer   " & vbCrLf _
            & "  Left Join codDepartName WD On  WD.dptCode  = IsNull(M.acmWorkUnitNo, '')  " & vbCrLf _
            & "  Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  " & vbCrLf _
            & "  Left Join codDepartName BDV On  BDV.dptCode  = IsNull(DS.acvBgtDepCode,'') " & vbCrLf _
            & "  Where 1=1 And M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' The year test uses DS.acpPayYear without the acpPayYear1 fallback. When a contract has
        ' no lines, its single Null row passes only if parAcpPayYear is 0 or less and
        ' parAcpPayNoPrv is 0 or -1.
        If parAcpPayYear > 0 Then
            v_Str += " And IsNull(DS.acpPayYear, 0) = " & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNoPrv > -1 Then
            v_Str += " And IsNull(DS.acpPayNoPrv, 0) = " & parAcpPayNoPrv & vbCrLf
        End If
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(DS.acmNo1, 0)=" & parAcmNo1
        End If


        Return v_Str
    End Function
    ''' <summary>
    ''' Builds the same contract-plus-lines query as GetAllPayDataSqlV2, but writes both branches
    ''' inline and always joins them by Union, so parTableFlag has no effect. Each branch selects 52
    ''' columns in matching order, ending with DataFlag 11 or 12.
    ''' </summary>
    Public Shared Function GetAllPayDataSqlV1(ByVal parAcmYear As Integer _
                                            , ByVal parAcmNo As Integer _
                                            , ByVal parAcpPayYear As Integer _
                                            , ByVal parAcpPayNoPrv As Integer _
                                            , Optional ByVal parAcmNo1 As Integer = 0 _
                                            , Optional parTableFlag As String = "0") As String
        Dim v_Str As String
        ' v_Str starts as Nothing; VB concatenation treats Nothing as an empty string, so +=
        ' builds the text from the start.
        v_Str += " Select " & vbCrLf _
            & "      DS.acmYear, DS.acmNo, IsNull(DS.acmNo1,0) As acmNo1  " & vbCrLf _
            & "      , acpPayYear, acpPayNo, acpPayNo1 " & vbCrLf _
            & "      , acvNo, acvNo1, acmNo2, acvNo2, acvSubNo, acvSubNo1 " & vbCrLf _
            & "      , acmNoPrv, acpPayNoPrv " & vbCrLf _
            & "      , acpMarkDate, acpMoney, acpGroupNo, acpPayName " & vbCrLf _
            & "      , acpMemo, acpSubMemo, acpModifyUser, acpModifyDTime " & vbCrLf _
            & "      , acpUnitPassFlag, acpUnitPassDate" & vbCrLf _
            & "      , acpPassFlag, acpPassDate" & vbCrLf _
            & "      , acpPayCnt, acpEtcPayment, acpEtcPayWordNum " & vbCrLf _
            & "      , acpProdVisaKind " & vbCrLf _
            & "      , acvBgtDepCode, BDV.dptName As acvBgtDepName " & vbCrLf _
            & "      , acvBgtSourceCode, BO.orgName " & vbCrLf _
            & "      , acvAccKind, K.accKindName " & vbCrLf _
            & "      , acvOutlayYear, acvOutlayCode, O.oulOutlayName As OulName " & vbCrLf _
            & "      , acvPlanCode, PN.plnPlanName As PlanName " & vbCrLf _
            & "      , acvBizCode, BZ.bizName" & vbCrLf _
            & "      , acvMoney, acvAdjustMoney, acvMemo  " & vbCrLf _
            & "      , acvTranID, acvTranBNo, acvTranDTime, acvTranUser  " & vbCrLf _
            & "      , acvExchNo, acvTranID1, acvExchNo1, acmNoPrv  " & vbCrLf _
            & "      , DataFlag, DS.inspect, DS.acvPrePayFlag " & vbCrLf _
            & "      , acvFinalKind, acvFinalDate" & vbCrLf _
            & "      , M.acmWorkUnitNo, WD.dptName As acmWorkDepName " & vbCrLf _
            & "      , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
            & "      , M.acmWordNum, M.acmMoney" & vbCrLf _
            & "  From actMain M " & vbCrLf _
            & "      Left Join " & vbCrLf _
            & "          ( " & vbCrLf
        ' The actPay branch sets acpPayNo1 and acvSubNo1 to 0 and the Tran/Exch 1 columns to Null
        ' so its shape matches the actPay1 branch.
        v_Str += " Select " & vbCrLf _
            & "      P.acmYear, P.acmNo, P.acmNo1 " & vbCrLf _
            & "      , P.acpPayYear, P.acpPayNo " & vbCrLf _
            & "      , 0 acpPayNo1, P.acpPayNoPrv " & vbCrLf _
            & "      , P.acpMarkDate, P.acpMoney " & vbCrLf _
            & "      , P.acpGroupNo, P.acpPayName" & vbCrLf _
            & "      , P.acpMemo, P.acpSubMemo" & vbCrLf _
            & "      , P.acpModifyUser, P.acpModifyDTime" & vbCrLf _
            & "      , P.acpUnitPassFlag, P.acpUnitPassDate " & vbCrLf _
            & "      , P.acpPassFlag, P.acpPassDate" & vbCrLf _
            & "      , P.acpPayCnt, P.acpEtcPayment, P.acpEtcPayWordNum " & vbCrLf _
            & "      , P.acpProdVisaKind " & vbCrLf _
            & "      , PV.acvNo, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acvSubNo, 0 As acvSubNo1 " & vbCrLf _
            & "      , PV.acvBgtDepCode, PV.acvBgtSourceCode, PV.acvAccKind" & vbCrLf _
            & "      , PV.acvOutlayYear, PV.acvOutlayCode, PV.acvPlanCode" & vbCrLf _
            & "      , PV.acvBizCode, PV.acvMoney, PV.acvAdjustMoney, PV.acvMemo  " & vbCrLf _
            & "      , PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime, PV.acvTranUser  " & vbCrLf _
            & "      , PV.acvExchNo, PV.inspect, PV.acvPrePayFlag " & vbCrLf _
            & "      , Null As acvTranID1, Null As acvExchNo1 " & vbCrLf _
            & "      , PV.acmNoPrv  " & vbCrLf _
            & "      , PV.acvFinalKind, PV.acvFinalDate" & vbCrLf _
            & "      , 11 As DataFlag " & vbCrLf _
            & "       From actPay P " & vbCrLf _
            & "         Join actPayVisa PV On P.acmYear= PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf _
            & "             And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf _
            & "   Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf _
            & "          And P.acpPayYear=" & parAcpPayYear & " And P.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf
        ' Union removes rows that match in all columns across the two branches.
        v_Str += " Union "
        ' This branch takes acmNo1 from the line rather than the header, falls back to actPayVisa
        ' codes as GetActPayVisa1Data does, and matches the batch on raw P1.acpPayYear, not
        ' acpPayYear1.
        v_Str += " Select " & vbCrLf _
            & "      P1.acmYear, P1.acmNo, PV1.acmNo1 " & vbCrLf _
            & "      , P1.acpPayYear, P1.acpPayNo " & vbCrLf _
            & "      , P1.acpPayNo1, P1.acpPayNoPrv " & vbCrLf _
            & "      , P1.acpMarkDate, P1.acpMoney " & vbCrLf _
            & "      , P1.acpGroupNo, P1.acpPayName" & vbCrLf _
            & "      , P1.acpMemo, P1.acpSubMemo" & vbCrLf _
            & "      , P1.acpModifyUser, P1.acpModifyDTime" & vbCrLf _
            & "      , P1.acpUnitPassFlag, P1.acpUnitPassDate " & vbCrLf _
            & "      , P1.acpPassFlag, P1.acpPassDate" & vbCrLf _
            & "      , Null As acpPayCnt, Null As acpEtcPayment, Null As acpEtcPayWordNum  " & vbCrLf _
            & "      , Null As acpProdVisaKind " & vbCrLf _
            & "      , PV1.acvNo, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2, PV1.acvSubNo, PV1.acvSubNo1 " & vbCrLf _
            & "      , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode" & vbCrLf _
            & "      , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf _
            & "      , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind" & vbCrLf _
            & "      , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear" & vbCrLf _
            & "      , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode" & vbCrLf _
            & "      , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode" & vbCrLf _
            & "      , IsNull(PV1.acvBizCode, PV.acvBizCode) As acvBizCode" & vbCrLf _
            & "      , PV1.acvMoney, PV1.acvAdjustMoney, PV1.acvMemo  " & vbCrLf _
            & "      , PV1.acvTranID, PV1.acvTranBNo, PV1.acvTranDTime, PV1.acvTranUser  " & vbCrLf _
            & "      , PV1.acvExchNo, PV1.inspect, PV1.acvPrePayFlag " & vbCrLf _
            & "      , PV1.acvTranID1, PV1.acvExchNo1 " & vbCrLf _
            & "      , PV1.acmNoPrv  " & vbCrLf _
            & "      , PV1.acvFinalKind, PV1.acvFinalDate" & vbCrLf _
            & "      , 12 As DataFlag " & vbCrLf _
            & "       From actPay1 P1" & vbCrLf _
            & "         Join actPayVisa1 PV1 On P1.acmYear= PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf _
            & "             And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo " & vbCrLf _
            & "             And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf _
            & "         Left Join actPayVisa PV  " & vbCrLf _
            & "                   On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo " & vbCrLf _
            & "                   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf _
            & "                   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf _
            & "                   And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf _
            & "   Where P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & vbCrLf _
            & "          And P1.acpPayYear=" & parAcpPayYear & " And P1.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf
        ' As in GetAllPayDataSqlV2, DS is joined on DS.acmNo, and the code lookups and department
        ' names follow the same rules.
        v_Str += " ) DS " & vbCrLf _
            & "   On M.acmYear= DS.acmYear And M.acmNo=DS.acmNo " & vbCrLf _
            & "  Left Join codAccKindName K On IsNull(DS.acvAccKind, '') = K.accKind " & vbCrLf _
            & "  Left Join codBgtOrigin BO On   IsNull(DS.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf _
            & "  Left Join codPlanCode PN On   IsNull( DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf _
            & "  Left Join codOutlayCode O On  DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf _
            & "  Left Join codBizName BZ On  IsNull(DS.acvBizCode,'' ) = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer   " & vbCrLf _
            & "  Left Join codDepartName WD On  WD.dptCode  = IsNull(M.acmWorkUnitNo, '')  " & vbCrLf _
            & "  Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  " & vbCrLf _
            & "  Left Join codDepartName BDV On  BDV.dptCode  = IsNull(DS.acvBgtDepCode,'') " & vbCrLf _
            & "  Where 1=1 And M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' Filters mirror GetAllPayDataSqlV2: a positive year, a batch number of 0 or more, and a
        ' positive acmNo1.
        If parAcpPayYear > 0 Then
            v_Str += " And IsNull(DS.acpPayYear, 0) = " & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNoPrv > -1 Then
            v_Str += " And IsNull(DS.acpPayNoPrv, 0) = " & parAcpPayNoPrv & vbCrLf
        End If
        If parAcmNo1 > 0 Then
            v_Str += " And IsNull(DS.acmNo1, 0)=" & parAcmNo1
        End If


        Return v_Str
    End Function

    ''' <summary>
    ''' Builds the batch detail query with GetAllPayDataSql, not the V1 or V2 forms, and returns its
    ''' rows through GetDBTable on the given connection and transaction.
    ''' </summary>
    Public Shared Function GetAllPayDataDT(ByVal parAcmYear As Integer _
                                                , ByVal parAcmNo As Integer _
                                                , ByVal parAcpPayYear As Integer _
                                                , ByVal parAcpPayNoPrv As Integer _
                                                , Optional ByVal parAcmNo1 As Integer = 0 _
                                                , Optional parTableFlag As String = "0", Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
        Dim v_Str As String
        v_Str = GetAllPayDataSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1, parTableFlag)
        Return GetDBTable(v_Str, Nothing, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' Returns a one-row table for one actPay payment (year, contract, payment year, payment
    ''' number) with the next acpPayNo1 and a P1Counter. parSqlCm is accepted but not used in the
    ''' query. parTrans lets the read run inside the caller's transaction.
    ''' </summary>
    Public Shared Function GetNewAcpPayNo1DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                            , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                            , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                            , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        Dim v_Str As String
        ' An aggregate with no Group By always returns one row. With no actPay1 rows, MAX is Null,
        ' so both columns are 1. With existing acpPayNo1 values 1, 2 and 4, acpPayNo1 is 5 and
        ' P1Counter is 4, because Count skips Nulls and ignores gaps.
        v_Str = " Select (ISNULL(MAX(acpPayNo1),0)+1) As acpPayNo1  " & vbCrLf _
            & "       , (Count(acpPayNo1) +1) As P1Counter  FROM actPay1  " & vbCrLf _
            & "   WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear=" & parAcpPayYear & " And acpPayNo =" & parAcpPayNo
        Return GetDBTable(v_Str, Nothing, parCn, parTrans)
    End Function
    ''' <summary>
    ''' Returns only the next acpPayNo1 for one actPay payment as an Integer, on the caller's
    ''' connection and transaction when given.
    ''' </summary>
    Public Shared Function GetNewAcpPayNo1Val(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                        , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As Integer
        Dim v_Str As String
        ' Null sub-numbers are read as 0 before Max, and the outer IsNull covers the no-row case,
        ' so the first sub-number of a payment is 1 and later ones are the current highest plus
        ' one.
        v_Str = " Select IsNull(Max(IsNull(acpPayNo1,0)),0)+1 As acpPayNo1  " & vbCrLf _
            & "       From actPay1 " & vbCrLf _
            & "   Where   acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & vbCrLf _
            & "       And acpPayYear=" & parAcpPayYear & " And acpPayNo =" & parAcpPayNo

        Return GetDBVal(v_Str, Nothing, parCn, parTrans)
    End Function


End Class
