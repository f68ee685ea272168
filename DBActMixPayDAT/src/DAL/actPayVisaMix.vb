' Builds T-SQL query text for visa lines that are ready to be paid and for payment lines already
' recorded against a main record, and runs two of those queries into DataTables. GetReadyForPaySQL
' and GetAllPayDataSql each wrap one or two inner selects as a derived table DS, choose those
' selects by an enum value, then left join actMain and the code tables to add names and apply the
' outer filters. Inner selects that are combined with Union All list the same columns in the same
' order, because Union All pairs columns by position. No state is kept between calls: each
' function returns a new string, and the two DT functions pass that string to GetDBTable together
' with the caller's connection and, in one case, transaction. Numeric arguments are Integers
' concatenated as digits, and the one text argument has its single quotes doubled.
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Namespace DAL
''' <summary>
''' Has only Shared functions and no fields, so callers use it as actPayVisaMix.GetX without
''' creating an instance, and no call depends on an earlier one.
''' </summary>
Public Class actPayVisaMix

    ''' <summary>
    ''' Returns one row per actVisa line of a main record whose actMain row has acmPassFlag or
    ''' acmReadyFlag set to '1'. Most fields take the actVisa2 value when one is joined, then the
    ''' actVisa1 value, then the actVisa value. acpPayYear, acpPayNo and acvSubNo are the constant 0
    ''' here, so these rows line up with GetActPayVisaReadyForPaySQL under Union All. parAcpPayYear
    ''' and parAcpPayNoPrv are used only in TotalPayThisTime.
    ''' </summary>
    Public Shared Function GetActVisaReadyForPaySql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parAcpPayYear As Integer = 0, Optional parAcpPayNoPrv As Integer = 0) As String
        ' The From clause joins actMain on IsNull(V.acmNoPrv, V.acmNo), so a visa line filed under
        ' a previous main number links to that earlier number. A null pass or ready flag is read
        ' as '0'. V1 is left joined on year, acmNo and acvNo. V2 is left joined on V1's keys, or
        ' on V's keys with acmNo1 and acvNo1 taken as 0 when there is no V1 row. This lets a line
        ' exist at one, two or three levels.
        Dim mySql As String
        ' TotalPaid sums acvMoney plus acvAdjustMoney over actPayVisa rows with the same
        ' seven-part key, using 0 for missing No1 and No2 parts. When no row matches, Sum returns
        ' Null, so TotalPaid is Null, while VisaMoneyLeft wraps the sum in IsNull. Example:
        ' acvMoney 1000 with paid rows 300+0 and 0+(-50) gives TotalPaid 250 and VisaMoneyLeft
        ' 750. With no paid rows it gives Null and 1000. TotalPayThisTime matches only year,
        ' acmNo, acvNo and acvNo1 plus the two parameters, so with the defaults it sums rows whose
        ' acpPayYear and acpPayNoPrv are 0.
        mySql = " Select " & vbCrLf _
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
           & "       , IsNull(IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney),0)  " _
           & vbCrLf & "       - IsNull((Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0))" & vbCrLf _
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
           & "                Where PVD.acmYear= IsNull(V1.acmYear, V.acmYear)  And PVD.acmNo=IsNull(V1.acmNo, V.acmNo)  " & vbCrLf _
           & "                    And PVD.acvNo=IsNull(V1.acvNo, V.acvNo) And PVD.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf _
           & "                    And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf _
           & "                ), 0) As TotalPayThisTime " & vbCrLf _
           & "       , IsNull(IsNull(V2.acvPlanCodePN, V1.acvPlanCodePN), V.acvPlanCodePN) As acvPlanCodePN" & vbCrLf _
           & "       , IsNull(IsNull(V2.acvOutlayCodePN, V1.acvOutlayCodePN), V.acvOutlayCodePN) As acvOutlayCodePN" & vbCrLf _
           & "       , IsNull(IsNull(V2.acvDesc, V1.acvDesc), V.acvDesc) As acvDesc" & vbCrLf _
           & "       , IsNull(IsNull(V2.acvPrePayKind, V1.acvPrePayKind), V.acvPrePayKind) As acvPrePayKind" & vbCrLf _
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
           & "       Where 1=1 And V.acmYear=" & parAcmYear & " And IsNull(IsNull(V2.acmNoPrv, V2.acmNo), IsNull(V.acmNoPrv, V.acmNo))=" & parAcmNo & vbCrLf _
           & "                 And (IsNull(V1.acmNo1,0)=" & parAcmNo1 & vbCrLf _
           & "                        Or " & vbCrLf _
           & "                      IsNull(V1.acmNo1,0) " & vbCrLf _
           & "                            IN (SELECT MG.acmNo1 FROM actMain1Group MG" & vbCrLf _
           & "                                        WHERE (MG.acmYear = V.acmYear) " & vbCrLf _
           & vbTab & vbTab & vbTab & vbTab & "                    AND MG.acmNo=IsNull(IsNull(V2.acmNoPrv, V2.acmNo), IsNull(V.acmNoPrv, V.acmNo))" & vbCrLf _
           & vbTab & vbTab & vbTab & vbTab & "                    AND ISNULL(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1)=" & parAcmNo1 & vbCrLf _
           & vbTab & vbTab & "                        )" & vbCrLf _
           & vbTab & "                )" & vbCrLf
        ' The Where keeps a row when V1.acmNo1 (0 with no V1) equals parAcmNo1, or when that
        ' acmNo1 appears in actMain1Group for the same main number under a group whose acmTopNo1,
        ' else acmSourNo1, else acmNo1 equals parAcmNo1. With the default 0, only lines without a
        ' V1 row or with acmNo1 0 pass the first test. The text ends after that condition with no
        ' Order By, so a caller can wrap it in a derived table or follow it with Union All.
        Return mySql
    End Function

    ''' <summary>
    ''' Returns actPayVisa rows flagged as prepaid (acvPrePayFlag '1', with null read as '0') whose
    ''' actPay header has acpPassFlag or acpReadyFlag set to '1', for main record parAcmYear and
    ''' parAcmNo. It applies the same acmNo1 group test as GetActVisaReadyForPaySql, but on the
    ''' header's acmNo1. Its 32 output columns match that function's columns position by position,
    ''' which the Union All in GetReadyForPaySQL depends on.
    ''' </summary>
    Public Shared Function GetActPayVisaReadyForPaySQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parAcpPayYear As Integer = 0, Optional parAcpPayNoPrv As Integer = 0 _
                                           , Optional parWorkUserName As String = Nothing) As String
        ' Budget year and month have no column on actPayVisa, so Top 1 subqueries read them from
        ' an actVisa row with the same year, acmNo and acvNo. When no such row exists they come
        ' back Null, and GetReadyForPaySQL then falls back to the main record's year and month.
        Dim mySql As String
        ' TotalPaid and VisaMoneyLeft use different scopes. TotalPaid sums actPayVisa1 over the
        ' whole seven-part visa key, while VisaMoneyLeft subtracts only the actPayVisa1 rows that
        ' also share this row's acpPayYear, acpPayNo and acvSubNo. Example: acvMoney 500, with 120
        ' offset under this payment and 80 under another, gives TotalPaid 200 and VisaMoneyLeft
        ' 380. TotalPayThisTime narrows further to acpPayNoPrv equal to parAcpPayNoPrv and has no
        ' IsNull, so it is Null when nothing matches.
        mySql = "  Select" & vbCrLf _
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
           & "      , IsNull(PV.acvMoney,0)  " _
           & vbCrLf & "         - IsNull((Select Sum(IsNull(PV1D.acvMoney,0) + IsNull(PV1D.acvAdjustMoney,0))" & vbCrLf _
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
           & "       , ( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa1 PV1D Where PV1D.acmYear=PV.acmYear And PV1D.acmNo=PV.acmNo And PV1D.acvNo=PV.acvNo " _
           & "                 And PV1D.acmNo1=PV.acmNo1 And PV1D.acvNo1=PV.acvNo1  " & vbCrLf _
           & "                 And PV1D.acmNo2=PV.acmNo2 And PV1D.acvNo2=PV.acvNo2 " & vbCrLf _
           & "                 And PV1D.acpPayYear=PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo  " & vbCrLf _
           & "                 And PV1D.acvSubNo =PV.acvSubNo And PV1D.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf _
           & "                   ) As TotalPayThisTime " & vbCrLf _
           & "         , PV.acvPlanCodePN, PV.acvOutlayCodePN " & vbCrLf _
           & vbTab & vbTab & vbTab & ", PV.acvDesc, PV.acvPrePayKind " & vbCrLf _
           & "      From actPayVisa PV " & vbCrLf _
           & "          Join actPay P On PV.acmYear=P.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf _
           & "                         And (IsNull(acpPassFlag, '0') ='1' Or IsNull(acpReadyFlag,'0') ='1')" & vbCrLf _
           & "      Where 1=1 And IsNull(PV.acvPrePayFlag,'0')='1' And PV.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf _
           & "                 And (IsNull(P.acmNo1,0)=" & parAcmNo1 & vbCrLf _
           & "                        Or " & vbCrLf _
           & "                      IsNull(P.acmNo1,0) " & vbCrLf _
           & "                            IN (SELECT MG.acmNo1 FROM actMain1Group MG" & vbCrLf _
           & "                                        WHERE (MG.acmYear = P.acmYear) " & vbCrLf _
           & vbTab & vbTab & vbTab & vbTab & "                    AND MG.acmNo=P.acmNo " & vbCrLf _
           & vbTab & vbTab & vbTab & vbTab & "                    AND ISNULL(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1)=" & parAcmNo1 & vbCrLf _
           & vbTab & vbTab & "                        )" & vbCrLf _
           & vbTab & "                )" & vbCrLf
        ' VB compares a string with Nothing as if Nothing were "", so both Nothing and an empty
        ' name skip this filter. The text is appended after the closing parenthesis of the acmNo1
        ' condition, so it joins the Where as one more And.
        If parWorkUserName <> Nothing Then
            ' Doubling single quotes keeps the name inside the literal, for example a'b becomes
            ' a''b. A header with a null acpMarkUserNo is compared as '', so it never matches a
            ' non-empty name.
            mySql = mySql & " And IsNull(P.acpMarkUserNo,'') = '" & parWorkUserName.Replace("'", "''") & "'"
        End If

        Return mySql
    End Function

    ''' <summary>
    ''' Wraps the rows chosen by parReadyForPayType in a derived table DS and adds names from
    ''' actMain and the code tables. actVisaMoneyLeftOnly uses only the visa query, OffSetPayOnly
    ''' uses only the prepaid payment query, and ActVisaAndTempPay uses both. parWorkUserName
    ''' reaches only the payment query.
    ''' </summary>
    Public Shared Function GetReadyForPaySQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parAcpPayYear As Integer = 0, Optional parAcpPayNoPrv As Integer = 0 _
                                           , Optional parReadyForPayType As EnumFun.ReadyForPaySqlType = EnumFun.ReadyForPaySqlType.actVisaMoneyLeftOnly _
                                           , Optional parWorkUserName As String = Nothing) As String
        ' acvBgtYear and acvBgtMonth fall back to the main record's acmYear and acmMonth when DS
        ' has null values. acmBgtUnitNo falls back to acmWorkUnitNo. The unqualified orgName and
        ' BizName come from the BO and BZ joins added below.
        Dim mySql As String = " Select " & vbCrLf _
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
           & vbTab & vbTab & ", DS.acvDesc, DS.acvPrePayKind " & vbCrLf _
           & "   From ( " & vbCrLf
        If parReadyForPayType = EnumFun.ReadyForPaySqlType.actVisaMoneyLeftOnly Then
            mySql = mySql _
                & GetActVisaReadyForPaySql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
        ElseIf parReadyForPayType = EnumFun.ReadyForPaySqlType.OffSetPayOnly Then
            mySql = mySql _
                & GetActPayVisaReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parWorkUserName)
        ElseIf parReadyForPayType = EnumFun.ReadyForPaySqlType.ActVisaAndTempPay Then
            ' Union All keeps every row from both parts without removing duplicates. The visa part
            ' supplies 0 for the three payment columns, while the prepaid part supplies the real
            ' payment numbers.
            mySql = mySql & GetActVisaReadyForPaySql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv)
            mySql = mySql & " Union All " & vbCrLf
            mySql = mySql & GetActPayVisaReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parWorkUserName)
        End If

        ' M is matched on IsNull(DS.acmNoPrv, DS.acmNo). Because this is a left join, a DS row
        ' with no main record stays in the result, and its budget-year, month and unit fallbacks
        ' come back Null.
        mySql = mySql & "   ) DS " & vbCrLf _
       & "      Left join actMain M ON M.acmYear=DS.acmYear And M.acmNo= isnull(DS.acmNoPrv, DS.acmNo) " & vbCrLf
        ' BDV names the line's own budget department, else the main record's budget unit, else its
        ' mark unit. The outer Where tests DS.acmNoPrv, which both inner parts already fill from
        ' acmNo when it is null. Example: a visa line with acmNoPrv 7 and acmNo 12 is kept when
        ' parAcmNo is 7.
        mySql = mySql _
           & " Left Join codAccKindName K On DS.acvAccKind = K.accKind    " & vbCrLf _
           & " Left Join codBgtOrigin BO On DS.acvBgtSourceCode = BO.orgCode  " & vbCrLf _
           & " Left Join codPlanCode PN On DS.acvPlanCode = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf _
           & " Left Join codOutlayCode O On DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf _
           & " Left Join codPlanCodePN PNN On DS.acvPlanCodePN = PNN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PNN.codCodeVer   " & vbCrLf _
           & " Left Join codOutlayCodePN OPN On DS.acvOutlayCodePN = OPN.oulOutlayCode   And DS.acvOutlayYear = OPN.codCodeVer   " & vbCrLf _
           & " Left Join codBizName BZ On DS.acvBizCode = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf _
           & " Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo)   " & vbCrLf _
           & " Left Join codDepartName BDV On  BDV.dptCode  =  IsNull(DS.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo))   " & vbCrLf _
           & "   Where 1=1 And DS.acmYear=" & parAcmYear & " And DS.acmNoPrv=" & parAcmNo & vbCrLf

        ' Sorts by the full visa key and then the payment key, so rows for one visa line are
        ' adjacent whichever inner query produced them.
        mySql = mySql _
           & " Order By DS.acmYear, DS.acmNo, DS.acvNo, DS.acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo"
        Return mySql
    End Function

    ''' <summary>
    ''' Runs GetReadyForPaySQL with the same arguments and returns the result of GetDBTable.
    ''' parSqlCn is passed through as given, including when it is Nothing.
    ''' </summary>
    Public Shared Function GetReadyForPayDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parAcpPayYear As Integer = 0, Optional parAcpPayNoPrv As Integer = 0 _
                                           , Optional parReadyForPayType As EnumFun.ReadyForPaySqlType = EnumFun.ReadyForPaySqlType.actVisaMoneyLeftOnly _
                                           , Optional parWorkUserName As String = Nothing _
                                           , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                           ) As DataTable
        Dim mySql As String = GetReadyForPaySQL(parAcmYear, parAcmNo, parAcmNo1 _
                                           , parAcpPayYear, parAcpPayNoPrv _
                                           , parReadyForPayType, parWorkUserName)
        ' The second argument to GetDBTable is always Nothing here.
        Return GetDBTable(mySql, Nothing, parSqlCn)
    End Function

    ''' <summary>
    ''' Returns one row per actPayVisa line under the actPay headers of one main record that match
    ''' parAcpPayYear and parAcpPayNoPrv. The column list is shaped to match GetActPayVisa1Data.
    ''' </summary>
    Public Shared Function GetActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                               , ByVal parAcpPayYear As Integer _
                                               , ByVal parAcpPayNoPrv As Integer _
                                              , Optional parAcmNo1 As Integer = 0 _
                                              ) As String
        ' acmTopNo1 is the header's acmNo1, and acpPayYear1 repeats acpPayYear. acpPayNo1 and
        ' acvSubNo1 are 0, and the transfer, exchange and repay fields that only the offset table
        ' has are Null. The header is matched on IsNull(PV.acmNoPrv, PV.acmNo). DataFlag 11 marks
        ' rows from this query so the caller can tell them apart from the DataFlag 12 offset rows.
        Dim mySql As String = " Select " & vbCrLf _
           & "      P.acmYear, P.acmNo1 As acmTopNo1 " & vbCrLf _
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
           & "      , PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acvSubNo, 0 As acvSubNo1 " & vbCrLf _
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
           & vbTab & vbTab & ", acvDesc , acvPrePayKind " & vbCrLf _
           & "       , PV.acvMixPayGrpNo " & vbCrLf _
           & "       From actPay P " & vbCrLf _
           & "         Join actPayVisa PV On P.acmYear= PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf _
           & "             And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf _
           & "   Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf _
           & "          And P.acpPayYear=" & parAcpPayYear & " And P.acpPayNoPrv=" & parAcpPayNoPrv & vbCrLf
        ' The acmNo1 filter is added only for a positive value. With 0 or a negative value, every
        ' acmNo1 under the payment is returned, and a null header acmNo1 compares as 0.
        If parAcmNo1 > 0 Then
            mySql = mySql _
                    & " And IsNull(P.acmNo1,0)=" & parAcmNo1
        End If
        Return mySql
    End Function

    ''' <summary>
    ''' Returns actPayVisa1 rows under their actPay1 headers for one main record, matched on the
    ''' payment key including acpPayNo1. Each row is also left joined to the actPayVisa row with the
    ''' same visa and payment key. The column list matches GetActPayVisaData position by position.
    ''' </summary>
    Public Shared Function GetActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                               , ByVal parAcpPayYear As Integer _
                                               , ByVal parAcpPayNoPrv As Integer _
                                              , Optional parAcmNo1 As Integer = 0 _
                                              ) As String
        ' The budget department, source, account kind, outlay year and code, plan and business
        ' code take the actPayVisa1 value, else the matching actPayVisa value, else Null when no
        ' actPayVisa row exists. The pay-year filter reads acpPayYear1 first. Example: a header
        ' with acpPayYear 112 and acpPayYear1 113 is selected by parAcpPayYear 113 but not by 112.
        ' DataFlag is 12 for these rows.
        Dim mySql As String = " Select " & vbCrLf _
           & "      P1.acmYear, P1.acmNo1 As acmTopNo1 " & vbCrLf _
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
           & "      , PV1.acmNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2, PV1.acvSubNo, PV1.acvSubNo1 " & vbCrLf _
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
           & vbTab & vbTab & ", PV1.acvDesc, PV1.acvPrePayKind " & vbCrLf _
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
           & "          And ISNULL(P1.acpPayYear1, P1.acpPayYear)=" & parAcpPayYear & " And P1.acpPayNoPrv=" & parAcpPayNoPrv _
           & vbCrLf
        Return mySql
    End Function

    ''' <summary>
    ''' Returns every recorded payment line for main record parAcmYear and parAcmNo with code names
    ''' attached. parActMixPayType chooses the actPayVisa rows, the actPayVisa1 rows, or both joined
    ''' by Union All.
    ''' </summary>
    Public Shared Function GetAllPayDataSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parActMixPayType As EnumFun.ActMixPayType = EnumFun.ActMixPayType.RealPayOnly _
                                           ) As String
        ' Distinct collapses fully identical rows. Because DataFlag is 11 in one source and 12 in
        ' the other, a row from actPayVisa never merges with a row from actPayVisa1.
        Dim mySql = " Select Distinct " & vbCrLf _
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
           & vbTab & vbTab & ", DS.acvDesc, DS.acvPrePayKind " & vbCrLf _
           & "       , DS.acvMixPayGrpNo " & vbCrLf _
           & "  From  " & vbCrLf _
           & "          ( " & vbCrLf
        ' parActMixPayType chooses which inner select or selects form DS.
        If parActMixPayType = EnumFun.ActMixPayType.RealPayOnly Then
            mySql = mySql _
           & GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parActMixPayType = EnumFun.ActMixPayType.OffSetPayOnly Then
            mySql = mySql _
           & GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        ElseIf parActMixPayType = EnumFun.ActMixPayType.ActVisaAndTempPay Then
            ' Both selects receive the same arguments, so the pay-year and acpPayNoPrv values
            ' apply to each part.
            mySql = mySql _
           & GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
            ' Union All pairs columns by position, so GetActPayVisaData and GetActPayVisa1Data
            ' must list the same columns in the same order.
            mySql = mySql _
           & " Union All " _
           & GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parAcmNo1)
        End If
        ' The Where on M turns this left join into a required match. A row whose main record is
        ' missing is dropped; a null acmNoPrv falls back to acmNo. The plan, PN plan and business lookups
        ' match a null acvOutlayYear to a code version of ''. The outlay and PN outlay
        ' joins compare acvOutlayYear as it is, so a null there finds no name.
        mySql = mySql _
           & " ) DS " & vbCrLf _
           & "   Left Join actMain M   " & vbCrLf _
           & "   On M.acmYear= DS.acmYear And M.acmNo=IsNull(DS.acmNoPrv, DS.acmNo) " & vbCrLf _
           & "  Left Join codAccKindName K On IsNull(DS.acvAccKind, '') = K.accKind " & vbCrLf _
           & "  Left Join codBgtOrigin BO On   IsNull(DS.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf _
           & "  Left Join codPlanCode PN On   IsNull( DS.acvPlanCode,'') = PN.plnPlanCode   And IsNull(DS.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf _
           & "  Left Join codOutlayCode O On  DS.acvOutlayCode = O.oulOutlayCode   And DS.acvOutlayYear = O.codCodeVer   " & vbCrLf _
           & "  Left Join codPlanCodePN PNN On   IsNull(DS.acvPlanCodePN,'') = PNN.plnPlanCode And IsNull(DS.acvOutlayYear,'') = PNN.codCodeVer   " & vbCrLf _
           & "  Left Join codOutlayCodePN OPN On  DS.acvOutlayCodePN = OPN.oulOutlayCode   And DS.acvOutlayYear = OPN.codCodeVer   " & vbCrLf _
           & "  Left Join codBizName BZ On  IsNull(DS.acvBizCode,'' ) = BZ.BizCode  And IsNull(DS.acvOutlayYear, '') = BZ.codCodeVer   " & vbCrLf _
           & "  Left Join codDepartName WD On  WD.dptCode  = IsNull(M.acmWorkUnitNo, '')  " & vbCrLf _
           & "  Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  " & vbCrLf _
           & "  Left Join codDepartName BDV On  BDV.dptCode  = IsNull(DS.acvBgtDepCode,'') " & vbCrLf _
           & "  Where 1=1 And M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo _
           & vbCrLf
        ' 0 or a negative value leaves the outer pay-year test off. The inner selects still
        ' compare the pay year to the same value on their own.
        If parAcpPayYear > 0 Then
            mySql = mySql & " And IsNull(ISNULL(DS.acpPayYear1, DS.acpPayYear), 0) = " & parAcpPayYear & vbCrLf
        End If
        ' -1 or lower turns off this outer test, while 0 is a real value and a null acpPayNoPrv is
        ' read as 0. Both inner selects already compare acpPayNoPrv to this same argument without
        ' any condition.
        If parAcpPayNoPrv > -1 Then
            mySql = mySql & " And IsNull(DS.acpPayNoPrv, 0) = " & parAcpPayNoPrv & vbCrLf
        End If
        ' acmTopNo1 carries the header's acmNo1 from both sources, so this filter applies to
        ' offset rows as well. A null is read as 0, which no positive argument matches.
        If parAcmNo1 > 0 Then
            mySql = mySql & " And IsNull(DS.acmTopNo1, 0)=" & parAcmNo1
        End If
        Return mySql
    End Function

    ''' <summary>
    ''' Same as GetReadyForPayDT, but for GetAllPayDataSql, and it also passes parSqlTrans through
    ''' to GetDBTable.
    ''' </summary>
    Public Shared Function GetAllPayDataDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer _
                                           , Optional parAcmNo1 As Integer = 0 _
                                           , Optional parActMixPayType As EnumFun.ActMixPayType = EnumFun.ActMixPayType.RealPayOnly _
                                           , Optional parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                           , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                           ) As DataTable
        Dim mySql As String = GetAllPayDataSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv _
                                                           , parAcmNo1, parActMixPayType)
        ' The connection and transaction are passed through as given, and the second argument is
        ' always Nothing.
        Return GetDBTable(mySql, Nothing, parSqlCn, parSqlTrans)
    End Function


End Class
End Namespace
