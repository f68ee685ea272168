Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports DB.ActBaseSQL.DAT
Imports ToolsFun.DbClass
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun

Partial Public Class ReportFun

#Region "Act011R"
    'Act011R - 案付款明細表
    ' PassMode:01為執行中
    ' PassMode:02專製印表機用
    Public Shared Function GetPayBookDT( _
    Optional ByVal GroupOrder As String = Nothing, _
    Optional ByVal EDateStr As String = Nothing, _
    Optional ByVal SDateStr As String = Nothing, _
    Optional ByVal acmYear As Int32 = Nothing, _
    Optional ByVal acmTeaCode As String = Nothing, _
    Optional ByVal acvOutlayYear As Int32 = Nothing, _
    Optional ByVal acvBgtSourceCode As String = Nothing, _
    Optional ByVal acvAccKind As String = Nothing, _
    Optional ByVal acmBgtUnitNo As String = Nothing, _
    Optional ByVal acmWorkUnitNo As String = Nothing, _
    Optional ByVal acvBizCode As String = Nothing, _
    Optional ByVal plnPlanCode As String = Nothing, _
    Optional ByVal oulOutlayCode As String = Nothing, _
    Optional ByVal acmWorkUserNo As String = Nothing, _
    Optional ByVal acmMemo As String = Nothing, _
    Optional ByVal acmPayName As String = Nothing, _
    Optional ByVal acmWordNum As String = Nothing, _
    Optional ByVal acmProdCaseNum As String = Nothing, _
    Optional ByVal ChkV2Flag As Boolean = Nothing, _
    Optional ByVal ChkV2ResFlag As Boolean = Nothing, _
    Optional ByVal ChkPrePayFlag As Boolean = Nothing, _
    Optional ByVal ChkNoFinalFlag As Boolean = Nothing, _
    Optional ByVal SelectField As String = Nothing, _
    Optional ByRef SQL As String = Nothing, _
    Optional ByRef Params As IDataParameterCollection = Nothing, _
    Optional ByVal EMonth As Integer = -1, _
    Optional ByVal SMonth As Integer = -1, _
    Optional ByVal Filter As String = Nothing, _
    Optional ByVal parAccNoFlag As String = "0", _
    Optional ByVal parBgtKind As Int32 = -1, _
    Optional ByVal PayDetail_TmpTableName As String = Nothing, _
    Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByVal parOnlyShowInPeriodFlag As Boolean = False, Optional ByVal PassMode As String = Nothing) As DataTable
        Dim EDate, SDate As String
        ' Params doubles as a switch: when the caller passes Nothing, this method creates the
        ' collection and later runs the query itself; when the caller passes a collection,
        ' parameters are added to it and execution is left to the caller.
        Dim AddParam As Boolean = (Params Is Nothing)
        Dim Tmp_value As Integer
        Dim Param As IDataParameter
        If AddParam Then
            Params = New ParameterCollection
        End If
        If Not SDateStr Is Nothing Then SDate = StrToDate(SDateStr, 1)
        If Not EDateStr Is Nothing Then EDate = StrToDate(EDateStr, 31)
        ' For a String, "= Nothing" is also true for "", so an empty end date adds no @EDate and
        ' drops every date limit that depends on it below.
        If Not EDate = Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
            Param.Value = EDate
            Params.Add(Param)
        End If
        If Not SDate Is Nothing Then
            Param = New SqlParameter("@SDate", SqlDbType.VarChar)
            Param.Value = SDate
            Params.Add(Param)
        End If
        ' Only an explicit -1 derives the year from the end date. The default Nothing makes
        ' acmYear 0, which adds no @acmYear and no year filter.
        If acmYear = -1 Then
            acmYear = GetWorkCYear(EDate, 0)
        End If
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
        End If
        If Not acmTeaCode = Nothing Then
            Param = New SqlClient.SqlParameter("@acmTeaCode", SqlDbType.VarChar)
            ' The trailing % makes this a prefix match. The same pattern is used for the unit,
            ' business, plan, outlay, handler and word-number filters below.
            Param.Value = acmTeaCode & "%"
            Params.Add(Param)
        End If
        '主辦會計
        If acvBgtSourceCode <> Nothing Then
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                Tmp_value = atoi(acvBgtSourceCode)
                If Tmp_value > 0 Then acvOutlayYear = Tmp_value
                acvBgtSourceCode = acvBgtSourceCode.Split(":"c)(1)
            End If
        End If
        '承辦單位
        If acmBgtUnitNo <> Nothing Then
            Param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            Param.Value = acmBgtUnitNo & "%"
            Params.Add(Param)
        End If
        '經辦單位
        If acmWorkUnitNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            Param.Value = acmWorkUnitNo & "%"
            Params.Add(Param)
        End If
        '業務用途
        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                Tmp_value = atoi(acvBizCode)
                If Tmp_value > 0 Then acvOutlayYear = Tmp_value
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            Param.Value = acvBizCode & "%"
            Params.Add(Param)
        End If
        '計畫編號
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                Tmp_value = atoi(plnPlanCode)
                If Tmp_value > 0 Then acvOutlayYear = Tmp_value
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            Param.Value = plnPlanCode & "%"
            Params.Add(Param)
        End If
        '分支計畫編號
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                Tmp_value = atoi(oulOutlayCode)
                If Tmp_value > 0 Then acvOutlayYear = Tmp_value
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            Param.Value = oulOutlayCode & "%"
            Params.Add(Param)
        End If
        '未指定計畫年度時,以會計年度為期間
        If acvOutlayYear = -1 AndAlso (plnPlanCode IsNot Nothing OrElse oulOutlayCode IsNot Nothing OrElse acvBizCode IsNot Nothing) Then
            '計畫年度不另設置,同會計年度
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                '不依年度分開 以大多數起年為計畫年度
                acvOutlayYear = GetWorkCYear(EDate, 0)
            End If
        End If
        '計畫年度保留
        If acvOutlayYear > 0 Then
            Param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt)
            Param.Value = acvOutlayYear
            Params.Add(Param)
        End If
        '承辦人代號
        If acmWorkUserNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUserNo", SqlDbType.NVarChar, 0)
            Param.Value = acmWorkUserNo & "%"
            Params.Add(Param)
        End If
        If acmMemo <> Nothing Then
            Param = New SqlParameter("@acmMemo", SqlDbType.NVarChar, 0)
            ' Memo and payee are matched anywhere in the text, with % on both sides. The product
            ' case number below gets no wildcard, so it matches exactly unless the caller supplies
            ' %.
            Param.Value = "%" & acmMemo & "%"
            Params.Add(Param)
        End If
        If acmPayName <> Nothing Then
            Param = New SqlParameter("@acmPayName", SqlDbType.NVarChar, 0)
            Param.Value = "%" & acmPayName & "%"
            Params.Add(Param)
        End If
        If acmWordNum <> Nothing Then
            Param = New SqlParameter("@acmWordNum", SqlDbType.VarChar, 0)
            Param.Value = acmWordNum & "%"
            Params.Add(Param)
        End If
        If acmProdCaseNum <> Nothing Then
            Param = New SqlParameter("@acmProdCaseNum", SqlDbType.VarChar, 0)
            Param.Value = acmProdCaseNum
            Params.Add(Param)
        End If
        ' SQL is ByRef and appended with &=, so any text the caller passes in is kept in front of
        ' the generated query.
        SQL &= "SELECT "
        If SelectField = Nothing OrElse SelectField.StartsWith(",") = True Then
            SQL &= "ISNULL(acmMarkDateM1,acmMarkDate) AS 簽證日期"
            If Not SDate Is Nothing Then
                ' A row whose signing date falls before the start date is marked as carried
                ' forward, so earlier items still show in a period report.
                SQL &= ",(CASE WHEN ISNULL(acmMarkDateM1,acmMarkDate)<@SDate THEN '【結轉】' ELSE '' END) as 結轉 "
            Else
                SQL &= ",'' as 結轉 "
            End If
            ' When the row hangs under an actMain1 level (acmNo1 > 0), the handler comes from that
            ' level's header, found through acmNoPrv. Otherwise the row's own acmWorkUserNo is
            ' used.
            SQL &= ",( Case When IsNull(EV.acmNo1,0)>0 Then (Select IsNull(acmWorkUserNo,'') From actMain1 M1 Where M1.acmYear= EV.acmYear And M1.acmNo=EV.acmNoPrv and M1.acmNo1=EV.acmNo1   ) Else ISNULL(acmWorkUserNo,'') End )  AS 承辦人 "
            ' NULLIF turns blank word numbers into NULL, so the order is top number, then source
            ' number, then own number, and '' when none exists.
            SQL &= " ,ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') AS 動支編號" & vbCrLf
            SQL &= " ,ISNULL(acvMemo,M.acmMemo) AS 摘要 "
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) AS 簽證金額 "
            SQL &= ",acvAdjustMoney*-1 AS 調整數,acmMarkDateM2 AS 決標日期" & vbCrLf
            '標餘款
            SQL &= ",(CASE WHEN EV.acvNo2>0 AND ISNULL(EV.acvNo1,0)=0 THEN VMoney "
            SQL &= " - ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 " & vbCrLf
            ' With an end date, each subquery joins its header and counts only items signed on or
            ' before @EDate. Without one, every item counts regardless of date.
            If EDate <> Nothing Then
                SQL &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo )  AND M1.acmNo1=V1.acmNo1" & vbCrLf
                SQL &= "AND M1.acmMarkDate<=@EDate " & vbCrLf
            End If
            SQL &= "  WHERE V1.acmYear=EV.acmYear And V1.acmNo=EV.acmNo And V1.acvNo=EV.acvNo " & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= " -ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
            If EDate <> Nothing Then
                SQL &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo)  And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                SQL &= "AND M2.acmMarkDate<=@EDate " & vbCrLf
            End If
            SQL &= "  WHERE V2.acmYear=EV.acmYear And V2.acmNo=EV.acmNo And V2.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
            If EDate <> Nothing Then
                SQL &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                ' The payment date is rebuilt as a yyyy/MM/dd string from separate year, month and
                ' day columns, with zero-padded month and day. For example, acpPayYear 112, month
                ' 3, day 5 gives '2023/03/05', which is then compared with @EDate.
                SQL &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
            SQL &= "  WHERE PV.acmYear=EV.acmYear And PV.acmNo=EV.acmNo And PV.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
            SQL &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            SQL &= "  ),0)  " & vbCrLf
            SQL &= "WHEN EV.acvNo2>0 AND EV.acvNo1>0 THEN V1Money "
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
            If EDate <> Nothing Then
                SQL &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2" & vbCrLf
                SQL &= "AND M2.acmMarkDate<=@EDate " & vbCrLf
            End If
            SQL &= "  WHERE V2.acmYear=EV.acmYear And V2.acmNo=EV.acmNo And V2.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  And V2.acmNo1=EV.acmNo1 And V2.acvNo1=EV.acvNo1" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
            If EDate <> Nothing Then
                SQL &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo ) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                SQL &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
            SQL &= "  WHERE PV.acmYear=EV.acmYear And PV.acmNo=EV.acmNo And PV.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  AND PV.acmNo1=EV.acmNo1 And PV.acvNo1=EV.acvNo1" & vbCrLf
            SQL &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= " END) AS 標餘款 " & vbCrLf
            SQL &= ",V2Money AS 決標金額" & vbCrLf
            SQL &= ",ISNULL(EV.acmPayName,M.acmPayName) AS 廠商" & vbCrLf
            ' The amount shown is the deepest voucher amount available: V2, then V1, then V.
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V2Money,ISNULL(V1Money,VMoney)) END) AS 動支金額" & vbCrLf
            ' acvPrePayFlag '1' routes a payment row into the prepayment columns. Other payment
            ' rows (kind 11 or more) whose header year equals the payment year fill the
            ' actual-payment columns instead.
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN acpMarkDateP END) AS 暫付日期" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11    THEN PVMoney END) AS 暫付金額" & vbCrLf
            ' The regularisation amount is negated, so it reduces the totals on the report.
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=12 AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney*-1 ELSE 0 END) AS 轉正數" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN ISNULL(acpMarkDateP1,acpMarkDateP) END) AS 實支日期" & vbCrLf
            SQL &= ",(CASE WHEN acvMoney_Kind=12 And IsNull(acvRePayNo,'') <>'' AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND M.acmYear=IsNull(acpPayYear1, acpPayYear) THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額" & vbCrLf
            SQL &= ", acvRePayNo AS 繳回號" & vbCrLf
            '動支餘額
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) - (CASE WHEN acvMoney_Kind>10 THEN EV.acvMoney ELSE 0 END) AS 動支餘額" & vbCrLf
            SQL &= ", acpMarkDateP As 報支日期,  acpMarkDateP1 As 轉正日期 "
            If SelectField <> Nothing Then SQL &= vbCrLf & SelectField & vbCrLf
        Else
            SQL &= SelectField
        End If
        SQL &= " FROM " & vbCrLf
        ' Whether the rows come from a prepared temp table or from the inline subquery built by
        ' GetPayDetailSQL, the source is aliased EV, and everything below relies on that alias.
        If PayDetail_TmpTableName <> "" Then
            SQL &= PayDetail_TmpTableName
        Else
            SQL &= "(" & GetPayDetailSQL(EDate, Nothing, 2, acmYear, True, True, False, False, False, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & ")"
        End If
        SQL &= " EV JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNoPrv " & vbCrLf
        ' The month range uses the row's budget year and month. A budget year before the header
        ' year counts as month 1, and a later one as month 12. With SMonth 3, a same-year row in
        ' month 4 passes, while an earlier-year row (month 1) fails. The month values are Integers
        ' concatenated directly into the SQL.
        If SMonth >= 0 Then
            SQL &= "AND  ((EV.acvBgtYear<M.acmYear And 1>=" & SMonth & ") OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)>=" & SMonth & ") OR (EV.acvBgtYear>M.acmYear And 12>=" & SMonth & ") ) " & vbCrLf
        End If
        If EMonth >= 0 Then
            SQL &= "AND  ((EV.acvBgtYear<M.acmYear And 1<=" & EMonth & ") OR (ISNULL(EV.acvBgtYear,EV.acmYear)=M.acmYear And ISNULL(EV.acvBgtMonth,M.acmMonth)<=" & EMonth & ") OR (EV.acvBgtYear>M.acmYear And 12<=" & EMonth & ") ) " & vbCrLf
        End If
        If acmWorkUserNo <> Nothing Then
            SQL &= "AND ISNULL(M.acmWorkUserNo,'') LIKE @acmWorkUserNo " & vbCrLf
        End If
        If acmWordNum <> Nothing Then
            ' The match runs against the word number plus '-' plus the item number. So "A123-2%"
            ' matches item 2 of A123, and also items 20, 21 and so on.
            SQL &= "AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(ISNULL(acvNo,acvSubNo),0)) LIKE @acmWordNum " & vbCrLf
        End If
        If acmMemo <> Nothing Then
            SQL &= "AND (ISNULL(EV.acvMemo,'') LIKE @acmMemo OR ISNULL(M.acmMemo,'') LIKE @acmMemo)" & vbCrLf
        End If
        If acmPayName <> Nothing Then
            SQL &= "AND ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') LIKE @acmPayName" & vbCrLf
        End If
        If acmProdCaseNum <> Nothing Then
            ' This inner join keeps only headers that have a matching product case. A header with
            ' several matching product rows repeats its detail rows.
            SQL &= " JOIN actMainProd MP ON MP.acmYear=M.acmYear AND MP.acmNo=M.acmNo AND MP.acmProdCaseNum LIKE @acmProdCaseNum " & vbCrLf
        End If
        If ChkV2Flag Then SQL &= "AND EV.acvNo2>0 " & vbCrLf
        If ChkPrePayFlag Then SQL &= "AND (EV.acvMoney_Kind>=10 AND EV.acvPrePayFlag='1')" & vbCrLf
        ' The unsettled-only filter keeps voucher-level rows, rows that later levels have drawn
        ' from, and prepayments. It also keeps rows whose signed amount minus non-prepaid PV and
        ' PV1 payments and V2 adjustments (up to the end date when one is given) is still
        ' positive. For example, 1000 - (700 + 0 + 100) = 200 is kept, while 1000 - 1000 = 0 is
        ' dropped.
        If ChkNoFinalFlag Then SQL &= " And (EV.acvMoney_Kind<10 OR EV.acvMoney_ResFlag>1 OR EV.acvPrePayFlag='1' OR (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) - " & vbCrLf & _
        "    (CASE WHEN acvMoney_Kind>=11 THEN " & vbCrLf & _
        "                           ISNULL((SELECT SUM(ZPV.acvMoney)+ISNULL(SUM(ZPV.acvAdjustMoney),0) FROM ActPayVisa ZPV  " & vbCrLf & _
        "                                         Join actpay zp On zpv.acmYear= zp.acmyear And zpv.acmno=zp.acmno and zpv.acppayyear =zp.acppayyear and zpv.acppayno = zp.acppayno    " & vbCrLf & _
        "                                       WHERE ZPV.acvPrePayFlag<>'1' AND ZPV.acmYear=EV.acmYear AND ZPV.acmNo=EV.acmNo AND ZPV.acvNo=EV.acvNo AND ZPV.acmNo1=EV.acmNo1 AND ZPV.acvNo1=EV.acvNo1 " & vbCrLf & _
        If(EDate <> Nothing, "                                           AND (LTRIM(zP.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(zP.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(zP.acpPayDay),2))<=@EDate ", "") & "),0) " & vbCrLf & _
        "                           +ISNULL((SELECT SUM(ZPV1.acvMoney)+ISNULL(SUM(ZPV1.acvAdjustMoney),0) FROM ActPayVisa1 ZPV1 " & vbCrLf & _
        "                               join actpay1 zp1 On zpv1.acmYear= zp1.acmyear And zpv1.acmno=zp1.acmno and zpv1.acppayyear =zp1.acppayyear and zpv1.acppayno = zp1.acppayno and zpv1.acppayno1=zp1.acppayno1 " & vbCrLf & _
        "                                               WHERE ZPV1.acvPrePayFlag<>'1' AND ZPV1.acmYear=EV.acmYear AND ZPV1.acmNo=EV.acmNo AND ZPV1.acvNo=EV.acvNo AND ZPV1.acmNo1=EV.acmNo1 AND ZPV1.acvNo1=EV.acvNo1  " & vbCrLf & _
        If(EDate <> Nothing, "                                           AND (LTRIM(zP1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(zP1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(zP1.acpPayDay),2))<=@EDate ", "") & "),0) " & vbCrLf & _
        "                           +ISNULL((SELECT ISNULL(SUM(ZV2.acvAdjustMoney),0) FROM ActVisa2 ZV2  " & vbCrLf & _
        "                                       join actmain2 ZM2 on zm2.acmyear=zv2.acmyear and zm2.acmno=zv2.acmno and zm2.acmno1=zv2.acmno1 and zm2.acmno2=zv2.acmno2 " & vbCrLf & _
        "                                           WHERE  ZV2.acmYear=EV.acmYear AND ZV2.acmNo=EV.acmNo AND ZV2.acvNo=EV.acvNo AND ZV2.acmNo1=EV.acmNo1 AND ZV2.acvNo1=EV.acvNo1 " & vbCrLf & _
        If(EDate <> Nothing, "                                       AND (LTRIM(zm2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(zm2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(zm2.acmDay),2))<=@EDate ", "") & "),0)" & vbCrLf & _
        "                                ELSE 0 END) >0) " & vbCrLf
        ' WHERE opens here so every later filter can begin with AND. The CASE yields EV.acmYear in
        ' both branches, so this test drops only rows whose EV.acmYear is NULL.
        SQL &= " WHERE EV.acmYear = (Case when  EV.acmYear=ISNULL(IsNull(EV.acpPayYear1, EV.acpPayYear),EV.acmYear)  then ISNULL(IsNull(EV.acpPayYear1, EV.acpPayYear),EV.acmYear)  else EV.acmYear end ) " & vbCrLf
        If acmYear > 0 Then SQL &= " AND EV.acmYear=@acmYear " & vbCrLf
        ' This keeps rows whose acvMoney_ResFlag is 1, 2 or 12 and drops those flagged 3 or 11.
        SQL &= " AND EV.acvMoney_ResFlag IN (1,2,12) " & vbCrLf
        If Not ChkV2ResFlag Then
            ' A start date other than January 1 trims the rows to those that are prepaid or whose
            ' latest date is on or after @SDate. Unless parOnlyShowInPeriodFlag is set, rows that
            ' still have an open balance also stay, so with "2023/04/01" a row fully paid in
            ' February disappears while a partly paid one remains.
            If Not SDate Is Nothing AndAlso Not SDate.EndsWith("/01/01") Then
                If parOnlyShowInPeriodFlag = True Then
                    SQL &= " AND (EV.acvPrePayFlag='1' Or ISNULL(ISNULL(ISNULL(ISNULL(acpMarkDateP1,acpMarkDateP),acmMarkDateM2),acmMarkDateM2),acmMarkDateM1)>=@SDate ) "
                Else
                    SQL &= " AND (EV.acvPrePayFlag='1' OR ISNULL(ISNULL(ISNULL(ISNULL(acpMarkDateP1,acpMarkDateP),acmMarkDateM2),acmMarkDateM2),acmMarkDateM1)>=@SDate OR (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) <> (CASE WHEN acvMoney_Kind>10 THEN EV.acvMoney ELSE 0 END)) "
                End If
            End If
        End If
        If acmTeaCode <> Nothing Then
            SQL &= "AND ISNULL(M.acmTeaCode,'') LIKE @acmTeaCode " & vbCrLf
        End If
        If Not acvBgtSourceCode = Nothing Then
            ' The comma list becomes one parameter per item (@acvBgtSourceCode0,
            ' @acvBgtSourceCode1 and so on) through AddInListParams.
            SQL &= "AND EV.acvBgtSourceCode IN (" & AddInListParams("@acvBgtSourceCode", acvBgtSourceCode, Params) & ") " & vbCrLf
        End If
        If Not acvAccKind = Nothing Then
            SQL &= "AND EV.acvAccKind IN (" & AddInListParams("@acvAccKind", acvAccKind, Params) & ") " & vbCrLf
        End If
        If acmBgtUnitNo <> Nothing Then
            SQL &= "AND ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') LIKE @acmBgtUnitNo " & vbCrLf
        End If
        If acmWorkUnitNo <> Nothing Then
            SQL &= "AND ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') LIKE @acmWorkUnitNo " & vbCrLf
        End If
        If acvBizCode <> Nothing Then
            SQL &= "AND EV.acvBizCode LIKE @acvBizCode " & vbCrLf
        End If
        If plnPlanCode <> Nothing Then
            SQL &= "AND EV.acvPlanCode LIKE @plnPlanCode " & vbCrLf
        End If
        If oulOutlayCode <> Nothing Then
            SQL &= "AND EV.acvOutlayCode LIKE @oulOutlayCode " & vbCrLf
        End If
        ' parAccNoFlag "1" keeps rows that have at least one exchange number, "2" keeps rows that
        ' have none, and any other value applies no filter.
        If parAccNoFlag = "1" Then
            SQL &= " And ( IsNull(EV.acvExchNoPV,'')<>'' Or IsNull(Ev.acvExchNoPV1,'') <>'' Or IsNull(EV.acvExchNo1PV1,'')<>'' ) "
        ElseIf parAccNoFlag = "2" Then
            SQL &= " And ( IsNull(EV.acvExchNoPV,'')='' And IsNull(Ev.acvExchNoPV1,'') ='' And IsNull(EV.acvExchNo1PV1,'')='' ) "
        End If
        If Filter <> Nothing Then
            ' A Filter starting with ORDER BY (checked without regard to case, after leading
            ' spaces) is appended as the sort. Any other Filter is ANDed into the WHERE clause as
            ' raw SQL. Either kind of Filter suppresses the default ORDER BY below.
            If InStr(LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then
                SQL &= " " & Filter & ""
            Else
                SQL &= " AND " & Filter & ""
            End If
        End If
        If Filter = Nothing Then
            SQL &= "ORDER BY "
            ' By default the report sorts by signing date, then word number and item number, then
            ' the sub-level keys, so each case's levels come out together.
            SQL &= "ISNULL(acmMarkDateM1,acmMarkDate),ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)," _
            & "ISNULL(acvNo,acvSubNo)"
            SQL &= ",EV.acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1"
        End If
        ' Only when this method created Params does it run the query. Otherwise it returns
        ' Nothing, and the caller executes the SQL it received through the ByRef parameter
        ' together with its own Params.
        If AddParam Then
            Return GetDbTable(SQL, Params, Conn, Nothing, -1)
        End If
    End Function

    Private Shared Function AddInListParams(ByVal Name As String, ByVal Values As String, ByVal Params As IDataParameterCollection) As String
        Dim Names As New List(Of String)
        Dim Items() As String = Values.Split(","c)
        For i As Integer = 0 To Items.Length - 1
            Dim Item As String = Items(i).Trim()
            If Item.Length >= 2 AndAlso Item.StartsWith("'") AndAlso Item.EndsWith("'") Then
                Item = Item.Substring(1, Item.Length - 2).Replace("''", "'")
            End If
            Dim P As New SqlParameter(Name & i.ToString(), SqlDbType.VarChar)
            P.Value = Item
            Params.Add(P)
            Names.Add(P.ParameterName)
        Next
        Return String.Join(",", Names)
    End Function
#End Region

End Class
