Imports System.Data.SqlClient
Imports ToolsFun.DbClass.DbBaseFun
Imports ToolsFun.DbClass.MTableClass
Imports ToolsFun.DbClass.MTableClass.MTableFieldClass
Imports ToolsFun.DbClass.MTableClass.MPrimaryKeyClass
Imports ToolsFun.DbClass.MTableClass.MIndexClass
Imports ToolsFun.DbClass.DbExpressClass
Imports ToolsFun
Imports System.Text

Imports ToolsFun.StrFun
Imports System.Web


Imports System.Math

Partial Public Class ReportFun
    ''' <summary>
    ''' Parses a comma-separated list of pass-mode codes and sets only the ByRef flags those codes
    ''' name, each to "0" or "1"; flags no code names keep the caller's value. For example "12, 60"
    ''' sets MChk to "1" and PPass to "0". Codes are trimmed, unknown codes are ignored, and a later
    ''' code overwrites an earlier one for the same flag. Codes "10", "1", "20" and "2" set both a
    ''' pass flag and a check flag.
    ''' </summary>
    Private Shared Sub ChkPassMode(ByVal parPassMode As String, Optional ByRef MChk As String = Nothing, Optional ByRef MPass As String = Nothing, Optional ByRef M1Chk As String = Nothing, Optional ByRef M1Pass As String = Nothing, Optional ByRef M2Chk As String = Nothing, Optional ByRef M2Pass As String = Nothing, Optional ByRef PChk As String = Nothing, Optional ByRef PPass As String = Nothing, Optional ByRef P1Chk As String = Nothing, Optional ByRef P1Pass As String = Nothing)
        ' VB string comparison treats an empty string as equal to Nothing, so an empty list leaves
        ' every flag untouched, the same as Nothing.
        If parPassMode <> Nothing Then
            Dim tarr() As String = parPassMode.Split(","c)
            For Idx As Integer = 0 To tarr.Length - 1
                Select Case Trim(tarr(Idx))
                    Case "11"
                        MChk = "0"
                    Case "12"
                        MChk = "1"
                    Case "10"
                        MPass = "0"
                        MChk = "1"
                    Case "1"
                        MPass = "1"
                        MChk = "1"
                    Case "21"
                        M1Chk = "0"
                    Case "22"
                        M1Chk = "1"
                    Case "20"
                        M1Pass = "0"
                        M1Chk = "1"
                    Case "2"
                        M1Pass = "1"
                        M1Chk = "1"
                    Case "30"
                        M2Pass = "0"
                    Case "3"
                        M2Pass = "1"
                    Case "60"
                        PPass = "0"
                    Case "6"
                        PPass = "1"
                    Case "70"
                        P1Pass = "0"
                    Case "7"
                        P1Pass = "1"
                End Select
            Next
        End If
    End Sub
    Private Shared Function GetAcmFinalFlagSqlTxt(ByVal parPassMode As String) As String
        Dim P1PassFlag As String = ""
        Dim PPassFlag As String = ""
        Dim M2PassFlag As String = ""

        ' Only the M2Pass, PPass and P1Pass slots receive variables; the literal Nothing arguments
        ' discard the other flags. Flags that no code sets stay "", which later leaves out the
        ' pass-flag filters.
        Call ChkPassMode(parPassMode, Nothing, Nothing, Nothing, Nothing, Nothing, M2PassFlag, Nothing, PPassFlag, Nothing, P1PassFlag)
        Dim MPeriodYMS As String = ""
        Dim SqlStr As New System.Text.StringBuilder
        ' The amount is EV.acvMoney when acvMoney_Kind=1 and acvMoney_ResFlag=2, and otherwise
        ' V1Money, falling back to VMoney when that is NULL.
        SqlStr.Append(" And (EV.acvMoney_Kind<10 OR EV.acvMoney_ResFlag>1 OR EV.acvPrePayFlag='1' OR (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) - " & vbCrLf)
        ' Subtractions are made only for acvMoney_Kind 11 and above; other kinds subtract 0
        ' through the ELSE branch.
        SqlStr.Append("    (CASE WHEN acvMoney_Kind>=11 THEN " & vbCrLf)
        ' The first term sums non-prepaid ActPayVisa amounts plus adjustments for the same EV key
        ' columns, through their actpay headers. ISNULL turns a missing sum into 0 so the total
        ' stays numeric.
        SqlStr.Append("                           ISNULL((SELECT SUM(ZPV.acvMoney)+ISNULL(SUM(ZPV.acvAdjustMoney),0) FROM ActPayVisa ZPV  " & vbCrLf)
        SqlStr.Append("                                         Join actpay zp On zpv.acmYear= zp.acmyear And zpv.acmno=zp.acmno and zpv.acppayyear =zp.acppayyear and zpv.acppayno = zp.acppayno    " & vbCrLf)
        SqlStr.Append("                                       WHERE ZPV.acvPrePayFlag<>'1' AND ZPV.acmYear=EV.acmYear AND ZPV.acmNo=EV.acmNo AND ZPV.acvNo=EV.acvNo AND ZPV.acmNo1=EV.acmNo1 AND ZPV.acvNo1=EV.acvNo1 " & vbCrLf)
        ' When no pass mode names PPass, payments are counted whatever their pass flag is. A NULL
        ' flag is compared as '0'.
        If PPassFlag <> "" Then
            SqlStr.Append("                                              And IsNull(ZP.acpPassFlag, '0') ='" & PPassFlag & "'")
        End If
        ' With PPass "1" the cutoff uses the pass date. Otherwise it uses a 'yyyy/MM/dd' text
        ' built from the pay year plus 1911 and a zero-padded month and day. For example, year
        ' 100, month 3, day 5 gives '2011/03/05'.
        If PPassFlag = "1" Then
            SqlStr.Append("                                           AND (ZP.acpPassDate)<=@EDate ),0) " & vbCrLf)
        Else
            SqlStr.Append("                                           AND (LTRIM(zP.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(zP.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(zP.acpPayDay),2))<=@EDate ),0) " & vbCrLf)
        End If
        ' The same payment sum is repeated for ActPayVisa1/actpay1. Their join also matches
        ' acppayno1, and P1PassFlag controls it in the same way.
        SqlStr.Append("                           +ISNULL((SELECT SUM(ZPV1.acvMoney)+ISNULL(SUM(ZPV1.acvAdjustMoney),0) FROM ActPayVisa1 ZPV1 " & vbCrLf)
        SqlStr.Append("                               join actpay1 zp1 On zpv1.acmYear= zp1.acmyear And zpv1.acmno=zp1.acmno and zpv1.acppayyear =zp1.acppayyear and zpv1.acppayno = zp1.acppayno and zpv1.acppayno1=zp1.acppayno1 " & vbCrLf)
        SqlStr.Append("                                               WHERE ZPV1.acvPrePayFlag<>'1' AND ZPV1.acmYear=EV.acmYear AND ZPV1.acmNo=EV.acmNo AND ZPV1.acvNo=EV.acvNo AND ZPV1.acmNo1=EV.acmNo1 AND ZPV1.acvNo1=EV.acvNo1  " & vbCrLf)
        If P1PassFlag <> "" Then
            SqlStr.Append("                                              And IsNull(ZP1.acpPassFlag, '0') ='" & P1PassFlag & "'")
        End If
        If P1PassFlag = "1" Then
            SqlStr.Append("                                           AND (ZP1.acpPassDate)<=@EDate ), 0) " & vbCrLf)
        Else
            SqlStr.Append("                                           AND (LTRIM(zP1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(zP1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(zP1.acpPayDay),2))<=@EDate ),0) " & vbCrLf)
        End If
        ' ActVisa2 adjustments are added using the date of their actmain2 row. No pass flag
        ' applies to this term.
        SqlStr.Append("                           +ISNULL((SELECT ISNULL(SUM(ZV2.acvAdjustMoney),0) FROM ActVisa2 ZV2  " & vbCrLf)
        SqlStr.Append("                                       join actmain2 ZM2 on zm2.acmyear=zv2.acmyear and zm2.acmno=zv2.acmno and zm2.acmno1=zv2.acmno1 and zm2.acmno2=zv2.acmno2 " & vbCrLf)
        SqlStr.Append("                                           WHERE  ZV2.acmYear=EV.acmYear AND ZV2.acmNo=EV.acmNo AND ZV2.acvNo=EV.acvNo AND ZV2.acmNo1=EV.acmNo1 AND ZV2.acvNo1=EV.acvNo1 " & vbCrLf)
        SqlStr.Append("                                       AND (LTRIM(zm2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(zm2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(zm2.acmDay),2))<=@EDate ),0)" & vbCrLf)
        SqlStr.Append("                                ELSE 0 END) >0) " & vbCrLf)

        Return SqlStr.ToString
    End Function


    ''' <summary>
    ''' Runs the budget query outside any transaction by passing Nothing as the transaction to the
    ''' overload below. All other arguments are forwarded unchanged.
    ''' </summary>
    Public Overloads Shared Function GetBudgetDT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal JoinMainFlag As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal OwnDataKind As Integer = 0, Optional ByVal plnLevel As Integer = 0, Optional ByVal oulLevel As Integer = 0, Optional ByVal teaLevel As Integer = 0, Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable
        Return GetBudgetDT(Nothing, EDateStr, SDateStr, EMonth, SMonth, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, _
                           acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, SelectField, JoinMainFlag, Filter, _
                           SQL, Params, OwnDataKind, plnLevel, oulLevel, teaLevel, Conn)
    End Function
    ''' <summary>
    ''' Turns each supplied criterion into a SQL parameter and builds the statement with
    ''' GetBudgetSQL, returning it through SQL. The query runs only when this call created Params
    ''' itself. When the caller passes an existing collection, the parameters are appended to it and
    ''' Nothing is returned, so the caller can run the statement or combine it with others.
    ''' </summary>
    Public Overloads Shared Function GetBudgetDT(ByVal parSqlTrans As SqlClient.SqlTransaction, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal JoinMainFlag As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal OwnDataKind As Integer = 0, Optional ByVal plnLevel As Integer = 0, Optional ByVal oulLevel As Integer = 0, Optional ByVal teaLevel As Integer = 0, Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable
        Dim NewParams As Boolean
        Dim Param As IDataParameter
        Dim tmpVal As Integer
        If Params Is Nothing Then
            NewParams = True
            Params = New ToolsFun.DbClass.ParameterCollection
        Else
            NewParams = False
        End If

        ' Month parameters are added only for values above 0, so the default -1 and also 0 add
        ' none.
        If SMonth > 0 Then
            Param = New SqlParameter("@SMonth", SqlDbType.SmallInt)
            Param.Value = SMonth
            Params.Add(Param)
        End If
        If EMonth > 0 Then
            Param = New SqlParameter("@EMonth", SqlDbType.SmallInt)
            Param.Value = EMonth
            Params.Add(Param)
        End If

        Dim SDate As String
        ' The start and end strings are converted by WebDateFun.StrToDate. A parameter is added
        ' only when the result is not empty.
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then
            Param = New SqlParameter("@SDate", SqlDbType.DateTime)
            Param.Value = SDate
            Params.Add(Param)
        End If
        Dim EDate As String
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime)
            Param.Value = EDate
            Params.Add(Param)
        End If


        ' acmYear -1 means it is derived from the end date; 0 leaves the year unfiltered.
        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
        End If
        If acmTeaCode <> Nothing Then
            Param = New SqlParameter("@acmTeaCode", SqlDbType.VarChar)
            Param.Value = acmTeaCode
            Params.Add(Param)
        End If

        If acvBgtSourceCode <> Nothing Then
            ' A code written as "year:code" is split. When StrFun.atoi gives a positive value for
            ' the whole string, that value replaces acvOutlayYear. Only the segment after the
            ' first colon is kept, so "105:A1" becomes "A1". The same rule is applied to the
            ' business, plan and outlay codes below.
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                tmpVal = StrFun.atoi(acvBgtSourceCode)
                If tmpVal > 0 Then acvOutlayYear = tmpVal
                acvBgtSourceCode = acvBgtSourceCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@acvBgtSourceCode", SqlDbType.VarChar)
            Param.Value = acvBgtSourceCode
            Params.Add(Param)
        End If
        If acvAccKind <> Nothing Then
            Param = New SqlParameter("@acvAccKind", SqlDbType.VarChar)
            Param.Value = acvAccKind
            Params.Add(Param)
        End If

        ' Unit numbers are sent with a trailing '%' wildcard, so "12" is sent as "12%".
        If acmBgtUnitNo <> Nothing Then
            Param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            Param.Value = acmBgtUnitNo & "%"
            Params.Add(Param)
        End If
        If acmWorkUnitNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            Param.Value = acmWorkUnitNo & "%"
            Params.Add(Param)
        End If

        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                tmpVal = StrFun.atoi(acvBizCode)
                If tmpVal > 0 Then acvOutlayYear = tmpVal
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@acvBizCode", SqlDbType.VarChar)
            Param.Value = acvBizCode
            Params.Add(Param)
        End If

        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                tmpVal = StrFun.atoi(plnPlanCode)
                If tmpVal > 0 Then acvOutlayYear = tmpVal
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar)
            Param.Value = plnPlanCode
            Params.Add(Param)
        End If
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                tmpVal = StrFun.atoi(oulOutlayCode)
                If tmpVal > 0 Then acvOutlayYear = tmpVal
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar)
            Param.Value = oulOutlayCode
            Params.Add(Param)
        End If
        ' An outlay year of -1 is resolved only when a plan, outlay or business code is given:
        ' acmYear is used when positive, otherwise the work year from EDate. A year taken from a
        ' "year:code" prefix above has already replaced the -1 and is kept.
        If acvOutlayYear = -1 AndAlso (plnPlanCode IsNot Nothing OrElse oulOutlayCode IsNot Nothing OrElse acvBizCode IsNot Nothing) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = WebDateFun.GetWorkCYear(EDate, 0)
            End If
        End If

        ' The parameter is also added whenever any of these codes is non-empty, even if
        ' acvOutlayYear is still 0.
        If acvOutlayYear > 0 OrElse acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
            Param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt)
            Param.Value = acvOutlayYear
            Params.Add(Param)
        End If
        ' Without a caller's column list, the default totals use budget source codes
        ' '0','3','4','7','10','80','90'. The base budget leaves out kinds '1','2','4', and kind
        ' '4' amounts are split into positive inflows and negative outflows. The percentage and
        ' after-transfer columns are constant 0.0 in the query.
        If SelectField = Nothing Then
            SelectField &= "SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 原預算" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) AS 原預算之流入" & vbCrLf
            SelectField &= ",0.0 AS 流入百分比" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) AS 原預算之流出" & vbCrLf
            SelectField &= ",0.0 AS 流出百分比,0.0 AS 流用後分配預算數" & vbCrLf
            SelectField &= ",MAX((CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN ISNULL(B.bgtMemo,BS.bgsMemo) END)) AS 流用說明欄" & vbCrLf
            ' The default columns read B.bgtMemo and BS.bgsMemo, and JoinMainFlag is turned on
            ' whenever they are used.
            JoinMainFlag = True
        End If
        SQL = GetBudgetSQL(EDate, SDate, EMonth, SMonth, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, SelectField, JoinMainFlag, OwnDataKind, plnLevel, oulLevel, teaLevel)
        If Filter <> Nothing Then
            ' A filter starting with "ORDER BY " (ignoring case and leading spaces) is appended as
            ' is. Any other filter is added as an extra condition, so "a=1" becomes " AND a=1".
            If InStr(LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then
                SQL &= " " & Filter
            Else
                SQL &= " AND " & Filter
            End If
        End If
        If NewParams Then
            Return SqlDbHelper.GetDbTable(SQL, Params, Conn, parSqlTrans, -1)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns one budget total as a Double for the given criteria. It runs GetBudgetDT with a
    ''' one-column select and no caller Params, so the query always runs.
    ''' </summary>
    Public Shared Function GetBudgetVal(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal OwnDataKind As Integer = 0, Optional ByVal plnLevel As Integer = 0, Optional ByVal oulLevel As Integer = 0, Optional ByVal teaLevel As Integer = 0) As Double
        Dim SelectField As String
        ' A month of 0 or more in either bound switches the sum to bgtmMoney; with both at the
        ' default -1 it sums bgtMoney. In both cases kinds '1' and '2' are excluded. GetBudgetDT
        ' adds month parameters only for values above 0.
        If SMonth >= 0 OrElse EMonth >= 0 Then
            SelectField = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtmMoney ELSE 0 END) AS Val "
        Else
            SelectField = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS Val "
        End If
        Dim DT As DataTable = GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, SelectField, False, Filter, , , OwnDataKind, plnLevel, oulLevel, teaLevel)
        ' A missing table, an empty result or a NULL sum all return 0.
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso Not IsDBNull(DT.Rows(0).Item(0)) Then
            Return CDbl(DT.Rows(0).Item(0))
        End If
        Return 0
    End Function

End Class
