Imports System
Imports System.Data.SqlClient
Imports ToolsFun


''' <summary>
''' 處理報表相關SQL
''' </summary>
Public Class RptBaseSql
    ''' <summary>
    ''' 電子零用金單編號
    ''' </summary>
    ''' <param name="parAcmYear"></param> 年度
    ''' <param name="parAcmNo"></param>  流水號
    ''' <param name="parAcmWordNum"></param> 電子零用金單編號
    ''' <param name="parAcpPayYear"></param> 付款單年度
    ''' <param name="parAcpPayNo"></param> 付款單編號
    ''' <param name="parSelectTxt"></param> 選取欄位
    ''' <param name="parWhereTxt"></param> 其他條件
    ''' <param name="parOrderTxt"></param> 分類排序
    ''' <returns></returns>
    ''' <remarks>電子零用金單編號</remarks>
    Public Shared Function GetGen06BaseSql( _
                                       ByVal parAcmYear As Integer _
                                     , Optional ByVal parAcmNo As Integer = 0 _
                                     , Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0 _
                                     , Optional ByVal parSelectTxt As String = Nothing _
                                     , Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing _
                            ) As String


        Dim sqlTxt As String = ""

        ' Lists prepaid visa lines of one year, each paired with its pay, whose voucher number
        ' equals the line's prior number or else its own. acmWordNum takes the top word number,
        ' else the source one, else the voucher's own. AgentName is the first sysOrgName in
        ' basBaseData. The department name uses the line's budget department, else the pay's
        ' budget unit, else its mark unit. "Where 1=1" lets every optional filter below begin with
        ' And.
        sqlTxt = " Select " & vbCrLf & _
                 "       P.acpBgtUnitNo, P.acpMarkDate, P.acpTeaCode, P.acpMarkUnitNo " & vbCrLf & _
                 "       , P.acpMoney, P.acpMemo, P.acpProdVisaKind " & vbCrLf & _
                 "       , P.acpAutoPrePayFlag, P.acpEtcPayment, P.acpSubMemo, P.acmAutoPrePayFlag   " & vbCrLf & _
                 "       , P.acpPayHour, P.acpReturnDate, P.acpPrePayDate  " & vbCrLf & _
                 "       , PV.acmYear, PV.acmNo, PV.acvNo " & vbCrLf & _
                 "       , PV.acmNo1 , PV.acvNo1, PV.acmNo2, PV.acvNo2  " & vbCrLf & _
                 "       , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV.acmNoPrv  " & vbCrLf & _
                 "       , PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
                 "       , PV.acvBgtSourceCode, PV.acvAccKind, PV.acvBizCode " & vbCrLf & _
                 "       , PV.acvPrePayFlag, PV.acvMoney, PV.acvMemo " & vbCrLf & _
                 "       , PV.acvBgtDepCode  " & vbCrLf & _
                 "       , K.accKindName, BO.orgName, PN.plnPlanName, PN.plnAliasNo, O.oulOutlayName " & vbCrLf & _
                 "       , BZ.bizName, BD.dptName   " & vbCrLf & _
                 "       , (Select IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum) As acmWordNum  " & vbCrLf & _
                 "                   From actMain MD Where MD.acmYear=P.acmYear And MD.acmNo=P.acmNo  " & vbCrLf & _
                 "         ) As acmWordNum " & vbCrLf & _
                 "       , (Select Top 1 sysOrgName FROM basBaseData) AS AgentName " & vbCrLf & _
                 "   From actPay P  " & vbCrLf & _
                 "           Join actPayVisa PV On P.acmYear = PV.acmYear And P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                 "                        And P.acpPayYear = PV.acpPayYear And P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                 "           Left Join codAccKindName K On IsNull(PV.acvAccKind, '') = K.accKind    " & vbCrLf & _
                 "           Left Join codBgtOrigin BO On   IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf & _
                 "           Left Join codPlanCode PN On   IsNull( PV.acvPlanCode,'') = PN.plnPlanCode And IsNull(PV.acvOutlayYear, 0) = PN.codCodeVer  " & vbCrLf & _
                 "           Left Join codOutlayCode O On  PV.acvOutlayCode = O.oulOutlayCode And PV.acvOutlayYear = O.codCodeVer " & vbCrLf & _
                 "           Left Join codBizName BZ On  IsNull(PV.acvBizCode,'' ) = BZ.BizCode  And IsNull(PV.acvOutlayYear, 0) = BZ.codCodeVer    " & vbCrLf & _
                 "           Left Join codDepartName BD On  BD.dptCode  = IsNull(PV.acvBgtDepCode, IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) )  " & vbCrLf & _
                 "   Where 1=1 And P.acmYear=" & parAcmYear & " And IsNull(acvPrePayFlag,'0') = '1' " & vbCrLf
        ' Zero or a negative number leaves the voucher number unfiltered.
        If parAcmNo > 0 Then
            sqlTxt &= " And P.acmNo=" & parAcmNo & " " & vbCrLf
        End If
        ' In VB, comparing a String with Nothing treats Nothing as empty, so both Nothing and ""
        ' skip this filter. The match uses the same top, source or own word number shown in the
        ' result. Single quotes are doubled so the value stays inside the SQL literal.
        If parAcmWordNum <> Nothing Then
            sqlTxt &= " And P.acmNo In (Select acmNo From actMain MD Where MD.acmYear=P.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "')" & vbCrLf
        End If

        ' These two filters add no line break; the next fragment starts with a space, so the text
        ' stays well formed.
        If parAcpPayYear > 0 Then
            sqlTxt &= " And P.acpPayYear=" & parAcpPayYear
        End If

        If parAcpPayNo > 0 Then
            sqlTxt &= " And P.acpPayNo=" & parAcpPayNo
        End If

        ' The extra condition goes in as raw SQL and can use any column or alias of the joined
        ' tables.
        If parWhereTxt <> Nothing Then
            sqlTxt &= " And " & parWhereTxt & " " & vbCrLf
        End If

        If parSelectTxt <> Nothing Then
            ' Wraps the whole query as derived table A and keeps only the requested columns.
            ' parSelectTxt must therefore name output columns such as acmWordNum or AgentName, not
            ' P. or PV. prefixed ones.
            sqlTxt = " Select " & parSelectTxt & " From ( " & vbCrLf & sqlTxt & vbCrLf & " ) A " & vbCrLf
        End If

        If parOrderTxt <> Nothing Then
            ' The order clause is added after any wrapping, so it belongs to the outermost query
            ' and must use the column names visible there.
            sqlTxt &= " Order By " & parOrderTxt & " " & vbCrLf
        End If

        ' Returns SQL text only; nothing is executed here.
        Return sqlTxt

    End Function


End Class
