' Builds the select statements for pay-visa lists. Two builders return parameterized SqlCommand
' objects and one returns plain text with the numbers written in. Each starts from a fixed select
' that left-joins code tables for display names. It then appends an And clause for each key whose
' argument differs from its unset marker: 0 for years and main numbers, -1 for sub-numbers and, in
' the actPayVisa builders, the pay number. In the command builders the same test guards both a
' clause and its parameter, so the two must change together.
Imports Microsoft.VisualBasic 

Public Class BasePaySql '请款资料表 

#Region "Select"

    ''' <summary>
    ''' Returns a command for actPayVisaGBA rows with outlay, plan, budget-origin and account-kind
    ''' names. parAcmNo is matched against PVG.acmNoPrv, not PVG.acmNo. Years, parAcmNo, parAcvNo
    ''' and the pay numbers count as unset at 0. The four sub-numbers count as unset at -1, so 0 is
    ''' a real filter for them.
    ''' </summary>
    Public Shared Function GetPayVisaGBASql(Optional ByVal parField As String = Nothing, _
                                            Optional ByVal parAcmYear As Integer = 0, _
                                            Optional ByVal parAcmNo As Integer = 0, _
                                            Optional ByVal parAcvNo As Integer = 0, _
                                            Optional ByVal parAcmNo1 As Integer = -1, _
                                            Optional ByVal parAcvNo1 As Integer = -1, _
                                            Optional ByVal parAcmNo2 As Integer = -1, _
                                            Optional ByVal parAcvNo2 As Integer = -1, _
                                            Optional ByVal parAcpPayYear As Integer = 0, _
                                            Optional ByVal parAcpPayNo As Integer = 0) As SqlClient.SqlCommand
        Dim SqlCmd As New SqlClient.SqlCommand

        With SqlCmd
            .CommandText = " Select O.oulOutlayName as OulName, P.plnPlanName as PlanName , BO.orgName  , K.accKindName ,   PVG.* From actPayVisaGBA PVG "
            ' Left joins keep every PVG row. A null code is compared as '' and a null outlay year
            ' as '0' against codCodeVer, and rows with no match get null names.
            .CommandText += " Left Join codOutlayCode O On  IsNull(PVG.acvOutlayCode ,'') = O.oulOutlayCode  And IsNull(PVG.acvOutlayYear, '0') = O.codCodeVer "
            .CommandText += " Left Join codPlanCode P On  IsNull(PVG.acvPlanCode,'') = P.plnPlanCode  And IsNull(PVG.acvOutlayYear,'0') = P.codCodeVer "
            .CommandText += " Left Join codBgtOrigin BO On  IsNull(PVG.acvBgtSourceCode,'') = BO.orgCode "
            .CommandText += " Left Join codAccKindName K On  IsNull(PVG.acvAccKind,'') = K.accKind  "
            ' Where 1=1 lets each optional condition start with And, whatever subset of them is
            ' present.
            .CommandText += "  Where  1=1 "

            If parAcmYear > 0 Then .CommandText += " And  PVG.acmYear=@parAcmYear "
            If parAcmNo > 0 Then .CommandText += " And PVG.acmNoPrv=@parAcmNo "
            If parAcvNo > 0 Then .CommandText += " And PVG.acvNo =@parAcvNo "
            If parAcmNo1 > -1 Then .CommandText += " And PVG.acmNo1 =@parAcmNo1 "
            If parAcvNo1 > -1 Then .CommandText += " And PVG.acvNo1 =@parAcvNo1 "
            If parAcmNo2 > -1 Then .CommandText += " And PVG.acmNo2 =@parAcmNo2  "
            If parAcvNo2 > -1 Then .CommandText += " And PVG.acvNo2 =@parAcvNo2 "
            If parAcpPayYear > 0 Then .CommandText += " And PVG.acpPayYear =@parAcpPayYear "
            If parAcpPayNo > 0 Then .CommandText += " And PVG.acpPayNo =@parAcpPayNo "

            ' Parameters are added under exactly the tests used for the text above. A placeholder
            ' left without its parameter makes execution fail, so keep both lists in step.
            With .Parameters
                If parAcmYear > 0 Then .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                If parAcmNo > 0 Then .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                If parAcvNo > 0 Then .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))

                If parAcmNo1 > -1 Then .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                If parAcvNo1 > -1 Then .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                If parAcmNo2 > -1 Then .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                If parAcvNo2 > -1 Then .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))

                If parAcpPayYear > 0 Then .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                If parAcpPayNo > 0 Then .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
            End With
        End With

        Return SqlCmd
    End Function

    ''' <summary>
    ''' Parameterized counterpart of GetAllPayVisaSql over actPayVisa and its actPay header. The
    ''' WHERE clause uses the year, parAcmNoPrv and, when set, parAcmNo, parAcmNo1, parAcpPayYear
    ''' and parAcpPayNo. Its actPay join also matches acmNo1 and uses PV.acmNo directly. It selects
    ''' fewer columns than the text version and has no actVisa join.
    ''' </summary>
    Public Shared Function GetAllPayVisaSqlCm(ByVal parAcmYear As Integer,
                                               Optional ByVal parAcmNoPrv As Integer = 0,
                                               Optional ByVal parAcmNo As Integer = 0,
                                               Optional ByVal parAcmNo1 As Integer = -1,
                                               Optional ByVal parAcmNo2 As Integer = -1,
                                               Optional ByVal parAcpPayYear As Integer = 0,
                                               Optional ByVal parAcpPayNo As Integer = -1,
                                               Optional ByVal parAcvNo1 As Integer = 0,
                                               Optional ByVal parAcvNo2 As Integer = 0,
                                               Optional ByVal parAcvSubNo As Integer = 0,
                                               Optional ByVal parAcvBgtYear As Integer = 0,
                                               Optional ByVal parAcvBgtMonth As Integer = 0,
                                               Optional ByVal parAcmWordNum As String = Nothing,
                                               Optional ByVal parAcmPassFlag As Integer = -1,
                                               Optional ByVal parSAcvMonth As Integer = 0,
                                               Optional ByVal parEAcvMonth As Integer = 0,
                                               Optional ByVal parMarkUnitNo As String = Nothing,
                                               Optional ByVal parWorkUnitNo As String = Nothing,
                                               Optional ByVal parBgtUnitNo As String = Nothing,
                                               Optional ByVal parAcmKidNum As String = Nothing,
                                               Optional ByVal parSelectTxt As String = Nothing,
                                               Optional ByVal parWhereTxt As String = Nothing,
                                               Optional ByVal parOrderTxt As String = Nothing,
                                               Optional ByVal parVisaStageFlag As String = "1") As SqlClient.SqlCommand


        Dim tmpSql As String = ""

        ' EditFlag is '1' only when both acvTranBNo and acvExchNo are non-empty. For example, a
        ' row with acvTranBNo 'X' and a null acvExchNo gets '0'. Distinct folds identical rows
        ' that several matching code rows could otherwise repeat.
        tmpSql = " Select Distinct  " & vbCrLf & _
                 "                 PV.acmYear, PV.acmNo, PV.acpPayYear, PV.acpPayNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2 " & vbCrLf & _
                 "               , PV.acvNo2, PV.acvSubNo, PV.acmNoPrv, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
                 "               , PV.acvBgtSourceCode, PV.acvAccKind, PV.acvBizCode, PV.acvPrePayFlag, PV.acvVisaMoney  " & vbCrLf & _
                 "               , PV.acvMoney, PV.acvDateMemo, PV.acvMemo, PV.acvFinalKind, PV.acvFinalDate, PV.acvAdjustMoney " & vbCrLf & _
                 "               , PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime, PV.acvTranUser, PV.acvExchNo  " & vbCrLf & _
                 "               , PV.acvPassMoney, PV.acvPassAdjustMoney, PV.inspect  " & vbCrLf & _
                 "               , P.acpBgtUnitNo, P.acpMarkDate, P.acpMoney, P.acpMemo, P.acpProdVisaKind, P.acpGroupNo    " & vbCrLf & _
                 "               , P.acpPassFlag, P.acpPassDate, P.acpPassMoney, P.acpPassBat, P.acpPassMemo,  P.acpPassUser " & vbCrLf & _
                 "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName , BZ.bizName   " & vbCrLf & _
                 "               , BD.dptName As BgtDepName " & vbCrLf & _
                 "               , ( Case When IsNull(acvTranBNo,'')='' Or IsNull( acvExchNo,'')='' Then '0' Else '1' End ) As EditFlag  " & vbCrLf & _
                 "       FROM actPayVisa  PV  " & vbCrLf & _
                 "               Left Join actPay P On P.acmYear = PV.acmYear And P.acmNo=PV.acmNo and P.acmNo1=PV.acmNo1 and P.acpPayYear =PV.acpPayYear and P.acpPayNo=PV.acpPayNo " & vbCrLf

        ' The account-kind and budget-origin joins compare IsNull(code,'') with the code. The plan
        ' and business joins also match the outlay year against codCodeVer.
        tmpSql += " Left Join codAccKindName K On   IsNull(PV.acvAccKind, '') = K.accKind    "
        tmpSql += vbCrLf
        tmpSql += " Left Join codBgtOrigin BO On   IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  "
        tmpSql += vbCrLf
        tmpSql += " Left Join codPlanCode PN On   IsNull( PV.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV.acvOutlayYear,'') = PN.codCodeVer   "
        tmpSql += vbCrLf
        tmpSql += " Left Join codOutlayCode O On  PV.acvOutlayCode = O.oulOutlayCode   And PV.acvOutlayYear = O.codCodeVer   "
        tmpSql += vbCrLf
        tmpSql += " Left Join codBizName BZ On  IsNull(PV.acvBizCode,'' ) = BZ.BizCode  And IsNull(PV.acvOutlayYear, '') = BZ.codCodeVer    "
        tmpSql += vbCrLf
        ' The department name uses the budget unit and falls back to the mark unit when
        ' acpBgtUnitNo is null.
        tmpSql += " Left Join codDepartName BD On  BD.dptCode  = IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo)   "
        tmpSql += vbCrLf
        ' The year and acmNoPrv are always filtered, so the default parAcmNoPrv of 0 matches only
        ' headers with acmNo 0. These tests read columns of the left-joined actPay, so visa rows
        ' with no header row are dropped.
        tmpSql += " Where P.acmYear=@parAcmYear  "
        tmpSql += vbCrLf
        tmpSql += " And P.acmNo= @parAcmNoPrv "
        tmpSql += vbCrLf
        If (parAcmNo > 0) Then
            tmpSql += " And PV.acmNo= @parAcmNo "
            tmpSql += vbCrLf
        End If
        If (parAcmNo1 > -1) Then
            tmpSql += " And P.acmNo1= @parAcmNo1 "
            tmpSql += vbCrLf
        End If
        If (parAcpPayYear > 0) Then
            tmpSql += " And P.acpPayYear= @parAcpPayYear "
            tmpSql += vbCrLf
        End If
        ' parAcpPayNo counts as unset only at -1, its default here, so 0 is a real filter.
        If (parAcpPayNo > -1) Then
            tmpSql += " And P.acpPayNo= @parAcpPayNo "
            tmpSql += vbCrLf
        End If

        Dim SqlCmd As New SqlClient.SqlCommand
        With SqlCmd
            .CommandType = CommandType.Text
            .CommandText = tmpSql

            With .Parameters
                ' Each parameter is added with an explicit type and then given its value by name:
                ' years as SmallInt, numbers as Int. The conditions mirror the text tests above.
                .Add(New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                SqlCmd.Parameters("@parAcmYear").Value = parAcmYear
                .Add(New SqlClient.SqlParameter("@parAcmNoPrv", SqlDbType.Int))
                SqlCmd.Parameters("@parAcmNoPrv").Value = parAcmNoPrv
                If (parAcmNo > 0) Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int))
                    SqlCmd.Parameters("@parAcmNo").Value = parAcmNo
                End If
                If (parAcmNo1 > -1) Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.Int))
                    SqlCmd.Parameters("@parAcmNo1").Value = parAcmNo1
                End If
                If (parAcpPayYear > 0) Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt))
                    SqlCmd.Parameters("@parAcpPayYear").Value = parAcpPayYear
                End If
                If (parAcpPayNo > -1) Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.Int))
                    SqlCmd.Parameters("@parAcpPayNo").Value = parAcpPayNo
                End If
            End With
        End With

        Return SqlCmd
    End Function

    ''' <summary>
    ''' Text-returning version used by BasePayDT.GetAllPayVisaDT. The numbers are joined into the
    ''' statement, so the result runs with no parameters. Compared with GetAllPayVisaSqlCm it adds
    ''' actVisa budget year and month, the visa line's budget department, plan category, cost kind,
    ''' inspect name, acpPayName and acvShouldPayFlag.
    ''' </summary>
    Public Shared Function GetAllPayVisaSql(ByVal parAcmYear As Integer,
                                           Optional ByVal parAcmNoPrv As Integer = 0,
                                           Optional ByVal parAcmNo As Integer = 0,
                                           Optional ByVal parAcmNo1 As Integer = -1,
                                           Optional ByVal parAcmNo2 As Integer = -1,
                                           Optional ByVal parAcpPayYear As Integer = 0,
                                           Optional ByVal parAcpPayNo As Integer = -1,
                                           Optional ByVal parAcvNo1 As Integer = 0,
                                           Optional ByVal parAcvNo2 As Integer = 0,
                                           Optional ByVal parAcvSubNo As Integer = 0,
                                           Optional ByVal parAcvBgtYear As Integer = 0,
                                           Optional ByVal parAcvBgtMonth As Integer = 0,
                                           Optional ByVal parAcmWordNum As String = Nothing,
                                           Optional ByVal parAcmPassFlag As Integer = -1,
                                           Optional ByVal parSAcvMonth As Integer = 0,
                                           Optional ByVal parEAcvMonth As Integer = 0,
                                           Optional ByVal parMarkUnitNo As String = Nothing,
                                           Optional ByVal parWorkUnitNo As String = Nothing,
                                           Optional ByVal parBgtUnitNo As String = Nothing,
                                           Optional ByVal parAcmKidNum As String = Nothing,
                                           Optional ByVal parSelectTxt As String = Nothing,
                                           Optional ByVal parWhereTxt As String = Nothing,
                                           Optional ByVal parOrderTxt As String = Nothing,
                                           Optional ByVal parVisaStageFlag As String = "1") As String


        Dim tmpSql As String = ""

        ' The header link uses IsNull(PV.acmNoPrv, PV.acmNo), so a visa row with a prior request
        ' number joins under that number, otherwise under its own acmNo. actVisa joins on year,
        ' acmNo and acvNo to supply acvBgtYear and acvBgtMonth. plnAliasNo falls back to
        ' acvPlanCode when the plan has no alias or no match.
        tmpSql = " Select Distinct  " & vbCrLf & _
                 "                 PV.acmYear, PV.acmNo, PV.acpPayYear, PV.acpPayNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2 " & vbCrLf & _
                 "               , PV.acvNo2, PV.acvSubNo, PV.acmNoPrv, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
                 "               , PV.acvBgtSourceCode, PV.acvAccKind, PV.acvBizCode, PV.acvPrePayFlag, PV.acvVisaMoney  " & vbCrLf & _
                 "               , PV.acvMoney, PV.acvDateMemo, PV.acvMemo, PV.acvFinalKind, PV.acvFinalDate, PV.acvAdjustMoney " & vbCrLf & _
                 "               , PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime, PV.acvTranUser, PV.acvExchNo  " & vbCrLf & _
                 "               , PV.acvPassMoney, PV.acvPassAdjustMoney, PV.inspect  " & vbCrLf & _
                 "               , P.acpBgtUnitNo, P.acpMarkDate, P.acpMoney, P.acpMemo, P.acpProdVisaKind, P.acpGroupNo , P.acpMarkUnitNo   " & vbCrLf & _
                 "               , P.acpPassFlag, P.acpPassDate, P.acpPassMoney, P.acpPassBat, P.acpPassMemo,  P.acpPassUser " & vbCrLf & _
                 "               , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName , BZ.bizName   " & vbCrLf & _
                 "               , BD.dptName As acpBgtDepName, BDV.dptName As acvBgtDepName, P.acpPayName " & vbCrLf & _
                 "               , ( Case When IsNull(acvTranBNo,'')='' Or IsNull( acvExchNo,'')='' Then '0' Else '1' End ) As EditFlag  " & vbCrLf & _
                 "               , PV.acvBgtDepCode, PV.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, PV.acvPlanCode) As plnAliasNo " & vbCrLf & _
                 "               , PV.acvCostKind, CK.cskName As CostKindName  " & vbCrLf & _
                 "               , V.acvBgtYear, V.acvBgtMonth " & vbCrLf & _
                 "               , PV.FK_VisaNo, PV.FK_DetailNo" & vbCrLf & _
                 "               , AN.laName As inspectName, acvShouldPayFlag" & vbCrLf & _
                 "       FROM actPayVisa  PV  " & vbCrLf & _
                 "               Left Join actPay P On P.acmYear = PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear =PV.acpPayYear and P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                 "               Left Join actVisa V On PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo " & vbCrLf

        tmpSql += " Left Join codAccKindName K On   IsNull(PV.acvAccKind, '') = K.accKind    "
        tmpSql += vbCrLf
        tmpSql += " Left Join codBgtOrigin BO On   IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  "
        tmpSql += vbCrLf
        tmpSql += " Left Join codPlanCode PN On   IsNull( PV.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV.acvOutlayYear,'') = PN.codCodeVer   "
        tmpSql += vbCrLf
        ' This join compares the raw columns, so a null outlay code or outlay year never matches
        ' and OulName stays null.
        tmpSql += " Left Join codOutlayCode O On  PV.acvOutlayCode = O.oulOutlayCode   And PV.acvOutlayYear = O.codCodeVer   "
        tmpSql += vbCrLf
        tmpSql += " Left Join codBizName BZ On  IsNull(PV.acvBizCode,'' ) = BZ.BizCode  And IsNull(PV.acvOutlayYear, '') = BZ.codCodeVer    "
        tmpSql += vbCrLf
        tmpSql += " Left Join codDepartName BD On  BD.dptCode  = IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo)  "
        tmpSql += vbCrLf
        ' The visa line's own budget department is joined separately as acvBgtDepName, beside the
        ' header's acpBgtDepName.
        tmpSql += " Left Join codDepartName BDV On  BDV.dptCode  = IsNull(PV.acvBgtDepCode,'')  "
        tmpSql += vbCrLf
        tmpSql += " Left Join codPlanCategory PC On PC.plnCateCode=PV.acvPlanCateCode "
        tmpSql += vbCrLf
        tmpSql += " Left Join codCostKind CK On CK.cskCode= PV.acvCostKind " & vbCrLf
        tmpSql += "  Left Join codLocalAuditName AN On AN.laCode=PV.inspect" & vbCrLf
        ' Integer arguments print as plain digits. For example, year 112 and acmNoPrv 35 give
        ' "Where P.acmYear=112" and "And P.acmNo=35". The acmNo condition is always present.
        tmpSql += " Where P.acmYear=" & parAcmYear & vbCrLf

        tmpSql += " And P.acmNo=" & parAcmNoPrv & vbCrLf
        If (parAcmNo > 0) Then
            tmpSql += " And PV.acmNo=" & parAcmNo & vbCrLf
        End If
        If (parAcmNo1 > -1) Then
            ' IsNull maps a null acmNo1 to 0, so parAcmNo1 = 0 also matches headers whose acmNo1
            ' is null. The command version compares P.acmNo1 directly.
            tmpSql += " And IsNull(P.acmNo1,0)=" & parAcmNo1 & vbCrLf
        End If
        If (parAcpPayYear > 0) Then
            tmpSql += " And P.acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        ' -1 leaves the pay number unfiltered, and any value from 0 up is matched exactly.
        If (parAcpPayNo > -1) Then
            tmpSql += " And P.acpPayNo=" & parAcpPayNo & vbCrLf
        End If

        Return tmpSql

    End Function

#End Region

End Class
