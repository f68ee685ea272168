Imports System.Data.SqlClient

Imports ToolsFun.WebDateFun
Imports ToolsFun.DbClass
Imports ToolsFun.StrFun
Imports DB.DbSum.DAT.ReportFun
Imports DB.DbSum.DAT

Partial Public Class ReportFun
    '======================================================================================
    Public Overloads Shared Function GetPayBookDT( _
                                Optional ByVal GroupOrder As String = Nothing _
                                , Optional ByVal EDateStr As String = Nothing _
                                , Optional ByVal SDateStr As String = Nothing _
                                , Optional ByVal acmYear As Int32 = 0 _
                                , Optional ByVal acmTeaCode As String = Nothing _
                                , Optional ByVal acvOutlayYear As Int32 = 0 _
                                , Optional ByVal acvBgtSourceCode As String = Nothing _
                                , Optional ByVal acvAccKind As String = Nothing _
                                , Optional ByVal acmBgtUnitNo As String = Nothing _
                                , Optional ByVal acmWorkUnitNo As String = Nothing _
                                , Optional ByVal acvBizCode As String = Nothing _
                                , Optional ByVal plnPlanCode As String = Nothing _
                                , Optional ByVal oulOutlayCode As String = Nothing _
                                , Optional ByVal acmWorkUserNo As String = Nothing _
                                , Optional ByVal acmMemo As String = Nothing _
                                , Optional ByVal acmPayName As String = Nothing _
                                , Optional ByVal acmWordNum As String = Nothing _
                                , Optional ByVal acmProdCaseNum As String = Nothing _
                                , Optional ByVal ChkV2Flag As Boolean = False _
                                , Optional ByVal ChkV2ResFlag As Boolean = False _
                                , Optional ByVal ChkPrePayFlag As Boolean = False _
                                , Optional ByVal ChkNoFinalFlag As Boolean = False _
                                , Optional ByVal SelectField As String = Nothing _
                                , Optional ByRef SQL As String = Nothing _
                                , Optional ByRef Params As IDataParameterCollection = Nothing _
                                , Optional ByVal EMonth As Int32 = -1 _
                                , Optional ByVal SMonth As Int32 = -1 _
                                , Optional ByVal Filter As String = Nothing _
                                , Optional ByVal parAccNoFlag As String = "0" _
                                , Optional ByVal parBgtKind As Integer = -1 _
                                , Optional ByVal PayDetail_TmpTableName As String = Nothing _
                                , Optional ByRef Conn As SqlConnection = Nothing _
                                , Optional ByVal parOnlyShowInPeriodFlag As Boolean = False _
                                , Optional ByVal PassMode As String = Nothing _
                                    ) As DataTable
        '######################################################################################

        Dim IsOuterParams As Boolean
        ' Params decides who runs the query. When the caller passes no collection, the function
        ' makes its own, runs the finished SQL and returns the table. When a collection is passed
        ' in, it is only filled with this query's parameters, SQL is handed back through the ByRef
        ' argument and Nothing is returned, so the caller can embed or run it.
        If Params Is Nothing Then
            IsOuterParams = True
            Params = New ParameterCollection
        Else
            IsOuterParams = False
        End If

        ' One variable is reused for every parameter. Each one is added to Params right after it
        ' is built, so overwriting it later does not change what was added.
        Dim Param As IDataParameter
        '----------------------------------------------------------
        Dim BDateStr As String
        ' BDateStr is the period start. It is later written into the SQL as a quoted literal and
        ' checked for a "/01/01" ending, so StrToDate must return a slash-separated date string. A
        ' Nothing SDateStr leaves it Nothing, which turns off the carry-forward flag and the
        ' in-period filter.
        If SDateStr IsNot Nothing Then
            BDateStr = StrToDate(SDateStr, 1)
        End If
        Dim EEDateStr As String
        If EDateStr IsNot Nothing Then
            EEDateStr = StrToDate(EDateStr, 31)
        End If
        ' In VB, comparing a string with Nothing treats Nothing as "". So both a missing and an
        ' empty end date skip @EDate, and with it every date-capped join in the remaining-amount
        ' subqueries below.
        If EEDateStr <> Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
            Param.Value = EEDateStr
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmYear = -1 Then
            ' The default year 0 means no year filter. Only an explicit -1 asks for the working
            ' year to be derived from the end date.
            acmYear = GetWorkCYear(EEDateStr, 0)
        End If
        ' Only a positive year adds @acmYear. The same value also feeds the WHERE clause and the
        ' GetPayDetailSQL call.
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmTeaCode <> Nothing Then
            ' The trailing % makes the later LIKE a prefix match. For example, "A1" matches "A1",
            ' "A10" and "A1B".
            Param = New SqlParameter("@acmTeaCode", SqlDbType.VarChar)
            Param.Value = acmTeaCode + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        Dim ii As Int32
        ' A code may arrive as "year:code". For "110:05", atoi gives 110, which overrides
        ' acvOutlayYear, and Split keeps only "05". A third segment, as in "110:05:9", is dropped.
        ' This code gets no parameter because it is later spliced straight into an IN list.
        If acvBgtSourceCode <> Nothing Then
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                ii = atoi(acvBgtSourceCode)
                If ii > 0 Then
                    acvOutlayYear = ii
                End If
                acvBgtSourceCode = acvBgtSourceCode.Split(":"c)(1)
            End If
        End If
        '----------------------------------------------------------
        If acmBgtUnitNo <> Nothing Then
            Param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            Param.Value = acmBgtUnitNo + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmWorkUnitNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            Param.Value = acmWorkUnitNo + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acvBizCode <> Nothing Then
            ' This uses the same "year:code" handling as the budget source. A later prefix in this
            ' chain (plan code, then outlay code) overwrites the year set by an earlier one.
            If acvBizCode.IndexOf(":") >= 0 Then
                ii = atoi(acvBizCode)
                If ii > 0 Then
                    acvOutlayYear = ii
                End If
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            Param.Value = acvBizCode + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                ii = atoi(plnPlanCode)
                If ii > 0 Then
                    acvOutlayYear = ii
                End If
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            Param.Value = plnPlanCode + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                ii = atoi(oulOutlayCode)
                If ii > 0 Then
                    acvOutlayYear = ii
                End If
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            Param.Value = oulOutlayCode + "%"
            Params.Add(Param)
        End If
        ' This fallback runs only for an explicit -1, because the default is 0. It uses IsNot
        ' Nothing, so an empty code string also triggers it, unlike the <> Nothing checks above.
        ' The year comes from acmYear when that is positive, otherwise from the end date.
        If (acvOutlayYear = -1) AndAlso ((plnPlanCode IsNot Nothing) OrElse (oulOutlayCode IsNot Nothing) OrElse (acvBizCode IsNot Nothing)) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = GetWorkCYear(EEDateStr, 0)
            End If
        End If
        ' Zero or a negative year adds no @acvOutlayYear parameter.
        If acvOutlayYear > 0 Then
            Param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt)
            Param.Value = acvOutlayYear
            Params.Add(Param)
        End If
        '==============================================================
        If acmWorkUserNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUserNo", SqlDbType.NVarChar, 0)
            Param.Value = acmWorkUserNo + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmMemo <> Nothing Then
            ' Memo and pay name use %...% for a substring match, while the other text filters are
            ' prefix-only.
            Param = New SqlParameter("@acmMemo", SqlDbType.NVarChar, 0)
            Param.Value = "%" + acmMemo + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmPayName <> Nothing Then
            Param = New SqlParameter("@acmPayName", SqlDbType.NVarChar, 0)
            Param.Value = "%" + acmPayName + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmWordNum <> Nothing Then
            Param = New SqlParameter("@acmWordNum", SqlDbType.VarChar, 0)
            Param.Value = acmWordNum + "%"
            Params.Add(Param)
        End If
        '----------------------------------------------------------
        If acmProdCaseNum <> Nothing Then
            ' No wildcard is added here. The product case number matches exactly unless the caller
            ' includes its own % or _.
            Param = New SqlParameter("@acmProdCaseNum", SqlDbType.VarChar, 0)
            Param.Value = acmProdCaseNum
            Params.Add(Param)
        End If
        '==============================================================
        SQL &= "SELECT "
        ' A SelectField that does not start with a comma replaces the whole default column list.
        ' One that starts with a comma is appended after the defaults further down.
        If (SelectField <> Nothing) AndAlso (Not SelectField.StartsWith(",")) Then
            SQL &= SelectField
        Else
            SQL &= " IsNull(IsNull(acmPassDateM1, M.acmPassDate), ISNULL(acmMarkDateM1, M.acmMarkDate)) AS 簽證日期"
            If BDateStr IsNot Nothing Then
                ' A row is flagged in 結轉 when its first-level mark date (or the master's) is
                ' before the period start. This is a string comparison against the start-date
                ' literal.
                SQL &= ",(CASE WHEN ISNULL(acmMarkDateM1, M.acmMarkDate)<'" & BDateStr & "' THEN '【結轉】' ELSE '' END) as 結轉 "
            Else
                SQL &= ",'' as 結轉 "
            End If
            ' When the row belongs to a first-level sub-record (acmNo1>0), the handler is read
            ' from the matching actMain1 row instead of the master.
            SQL &= ",( Case When IsNull(EV.acmNo1,0)>0 Then (Select IsNull(acmWorkUserNo,'') From actMain1 M1 Where M1.acmYear= EV.acmYear And M1.acmNo=EV.acmNoPrv and M1.acmNo1=EV.acmNo1   ) Else ISNULL( M.acmWorkUserNo,'') End )  AS 承辦人 "
            SQL &= " ,ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') AS 動支編號" & vbCrLf
            SQL &= " ,ISNULL(Ev.acmMemo,M.acmMemo) AS 摘要 "
            ' For kind 1 with ResFlag 2, the row's own acvMoney is used. Otherwise the first-level
            ' amount is used, falling back to the master amount.
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) AS 簽證金額 "
            SQL &= ",acvAdjustMoney*-1 AS 調整數,IsNull(acmPassDateM2, acmMarkDateM2) AS 決標日期" & vbCrLf
            ' 標餘款 is filled only for rows with acvNo2>0. At master level (acvNo1 0 or null) it is
            ' VMoney minus ActVisa1, ActVisa2 and ActPayVisa totals for the same visa. For
            ' example, 1000 − (300 + −20) − 100 − 50 = 570. Rows without acvNo2 get NULL because
            ' the CASE has no ELSE.
            SQL &= ",(CASE WHEN EV.acvNo2>0 AND ISNULL(EV.acvNo1,0)=0 THEN VMoney "
            SQL &= " - ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 " & vbCrLf

            ' With an end date, the subtracted first-level amounts count only records passed, or
            ' else marked, on or before @EDate. This gives the balance as it stood at that date.
            If EEDateStr <> Nothing Then
                '2021/9/10 Add for 報支日期在統計日期後 以下欄位應抓統計日期前的值
                SQL &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo )  AND M1.acmNo1=V1.acmNo1" & vbCrLf
                SQL &= "AND IsNull(M1.acmPassDate, M1.acmMarkDate)<=@EDate " & vbCrLf
            End If

            SQL &= "  WHERE V1.acmYear=EV.acmYear And V1.acmNo=EV.acmNo And V1.acvNo=EV.acvNo " & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= " -ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf

            If EEDateStr <> Nothing Then
                '2021/9/10 Add for 報支日期在統計日期後 以下欄位應抓統計日期前的值
                SQL &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo)  And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
                SQL &= "AND IsNull(M2.acmPassDate, M2.acmMarkDate)<=@EDate " & vbCrLf
            End If

            SQL &= "  WHERE V2.acmYear=EV.acmYear And V2.acmNo=EV.acmNo And V2.acvNo=EV.acvNo" & vbCrLf
            ' Only master-level second-level rows (acmNo1=0, acvNo1=0) are subtracted in this
            ' branch. Rows under a first-level record are covered by the second branch.
            SQL &= "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf

            If EEDateStr <> Nothing Then
                '2021/9/10 Add for 報支日期在統計日期後 以下欄位應抓統計日期前的值
                SQL &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                ' When an ActPay row has no pass date, a date string is built from its parts: year
                ' 110, month 3, day 5 gives '2021/03/05', zero-padded so it compares as text
                ' against @EDate.
                SQL &= "AND IsNull(P.acpPassDate, (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2)))<=@EDate " & vbCrLf
            End If

            SQL &= "  WHERE PV.acmYear=EV.acmYear And PV.acmNo=EV.acmNo And PV.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
            SQL &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            SQL &= "  ),0)  " & vbCrLf
            ' This is the second branch, for rows under a first-level record. It starts from
            ' V1Money and subtracts only the second-level and payment rows that carry the same
            ' acmNo1/acvNo1.
            SQL &= "WHEN EV.acvNo2>0 AND EV.acvNo1>0 THEN V1Money "
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf

            If EEDateStr <> Nothing Then
                SQL &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2" & vbCrLf
                SQL &= "AND IsNull(M2.acmPassDate, M2.acmMarkDate)<=@EDate " & vbCrLf
            End If

            SQL &= "  WHERE V2.acmYear=EV.acmYear And V2.acmNo=EV.acmNo And V2.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  And V2.acmNo1=EV.acmNo1 And V2.acvNo1=EV.acvNo1" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= "-ISNULL((SELECT ISNULL(SUM(acvMoney),0)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf

            If EEDateStr <> Nothing Then
                SQL &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo ) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
                SQL &= "AND IsNull(P.acpPassDate, (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2)))<=@EDate " & vbCrLf
            End If

            SQL &= "  WHERE PV.acmYear=EV.acmYear And PV.acmNo=EV.acmNo And PV.acvNo=EV.acvNo" & vbCrLf
            SQL &= "  AND PV.acmNo1=EV.acmNo1 And PV.acvNo1=EV.acvNo1" & vbCrLf
            SQL &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
            SQL &= "  ),0)" & vbCrLf
            SQL &= " END) AS 標餘款 " & vbCrLf
            SQL &= ",V2Money AS 決標金額" & vbCrLf
            SQL &= ",ISNULL(EV.acmPayName,M.acmPayName) AS 廠商" & vbCrLf
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V2Money,ISNULL(V1Money,VMoney)) END) AS 動支金額" & vbCrLf

            ' Prepaid rows (flag '1', kind 11 or above) fill only the 暫付 columns. The next columns
            ' show actual payment only for non-prepaid rows whose master year equals the pay year,
            ' preferring acpPayYear1.
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11  THEN IsNull(acpPassDateP, acpMarkDateP) END) AS 暫付日期" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11    THEN PVMoney END) AS 暫付金額" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=12 AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney*-1 ELSE 0 END) AS 轉正數" & vbCrLf
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN ISNULL(IsNull(acpPassDateP1, acpMarkDateP1), IsNull(acpPassDateP, acpMarkDateP)) END) AS 實支日期" & vbCrLf
            SQL &= ",(CASE WHEN acvMoney_Kind=12 And IsNull(acvRePayNo,'') <>'' AND M.acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款" & vbCrLf
            ' Kind 12 or above takes its actual amount from PV1Money; kind 11 takes it from
            ' PVMoney.
            SQL &= ",(CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND M.acmYear=IsNull(acpPayYear1, acpPayYear) THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額" & vbCrLf
            SQL &= ", acvRePayNo AS 繳回號" & vbCrLf

            '>10是先付後核銷，但acvMoney_ResFlag=12是報結項下，須把應付沖抵改實付會計科目date20220121
            '應改acvMoney;但相容application是acvMoney+acvAdjustMoney date20220613
            SQL &= ",(CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) - (CASE WHEN acvMoney_Kind>10 THEN (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney Else IsNull(EV.acvMoney,0) +IsNull(EV.acvAdjustMoney,0) End) ELSE 0 END) AS 動支餘額" & vbCrLf

            SQL &= ", IsNull(acpPassDateP, acpMarkDateP) As 報支日期,  IsNull(acpPassDateP1, acpMarkDateP1) As 轉正日期 "

            ' This is reached only when SelectField is empty or starts with a comma. In the comma
            ' case, the extra columns follow the default list.
            If (SelectField <> Nothing) Then
                SQL &= vbCrLf & SelectField & vbCrLf
            End If
        End If

        SQL &= " FROM " & vbCrLf

        ' A Nothing name equals "" here, so both fall back to the inline derived table. Either
        ' source must expose the EV columns referenced above.
        If PayDetail_TmpTableName <> "" Then
            SQL &= PayDetail_TmpTableName
        Else
            SQL &= "(" & GetPayDetailSQL(EEDateStr, Nothing, 6, acmYear, True,
                                         True, False, False,
                                         False, PassMode, 5, Nothing) & ")"
        End If

        ' Every "AND ..." appended from here until WHERE becomes part of this join's ON condition,
        ' not the WHERE clause.
        SQL &= " EV JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNoPrv " & vbCrLf

        ' For month filtering, a budget year before the master year counts as month 1, the same
        ' year uses acvBgtMonth or the master month, and a later year counts as month 12. With
        ' SMonth 3 and EMonth 6, a same-year month-4 row passes, while earlier-year and later-year
        ' rows fail.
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
            ' The match runs against the document number plus "-" plus the visa or sub number, for
            ' example "A123-2". The @acmWordNum value "A123" therefore matches every item of that
            ' document.
            SQL &= "AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(ISNULL(acvNo,acvSubNo),0)) LIKE @acmWordNum " & vbCrLf
        End If

        If acmMemo <> Nothing Then
            SQL &= "AND (ISNULL(EV.acvMemo,'') LIKE @acmMemo Or ISNULL(EV.acmMemo,'') LIKE @acmMemo OR ISNULL(M.acmMemo,'') LIKE @acmMemo)" & vbCrLf
        End If

        If acmPayName <> Nothing Then
            SQL &= "AND ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') LIKE @acmPayName" & vbCrLf
        End If

        ' Once this join is appended, the later AND fragments (V2, prepay, final flag) attach to
        ' its ON clause instead of ActMain's. Changing the order of these blocks changes which
        ' join they filter.
        If acmProdCaseNum <> Nothing Then
            SQL &= " JOIN actMainProd MP ON MP.acmYear=M.acmYear AND MP.acmNo=M.acmNo AND MP.acmProdCaseNum LIKE @acmProdCaseNum " & vbCrLf
        End If

        If ChkV2Flag Then
            SQL &= "AND EV.acvNo2>0 " & vbCrLf
        End If

        If ChkPrePayFlag Then
            SQL &= "AND (EV.acvMoney_Kind>=10 AND EV.acvPrePayFlag='1')" & vbCrLf
        End If

        If ChkNoFinalFlag Then
            ' Whatever text GetAcmFinalFlagSqlTxt returns is placed before WHERE, so it joins the
            ' current ON condition.
            SQL &= GetAcmFinalFlagSqlTxt(PassMode)
        End If

        ' This comparison ends up testing EV.acmYear against either the pay year or itself. It
        ' gives every following clause a WHERE to attach to with a leading AND.
        SQL &= " WHERE EV.acmYear = (Case when  EV.acmYear=ISNULL(IsNull(EV.acpPayYear1, EV.acpPayYear),EV.acmYear)  then ISNULL(IsNull(EV.acpPayYear1, EV.acpPayYear),EV.acmYear)  else EV.acmYear end ) " & vbCrLf

        If acmYear > 0 Then
            SQL &= " AND EV.acmYear=@acmYear " & vbCrLf
        End If

        ' Only ResFlag values 1, 2 and 12 are reported.
        SQL &= " AND EV.acvMoney_ResFlag IN (1,2,12) " & vbCrLf

        ' The in-period filter applies only when a start date is given and is not 1 January, and
        ' ChkV2ResFlag is off. It keeps prepaid rows and rows whose latest stage date is on or
        ' after the start. Unless parOnlyShowInPeriodFlag is set, it also keeps rows whose
        ' committed amount still differs from the settled amount.
        If ChkV2ResFlag = False Then
            If BDateStr IsNot Nothing Then
                If Not (BDateStr.EndsWith("/01/01")) Then
                    SQL &= " AND (EV.acvPrePayFlag='1' Or ISNULL(ISNULL(ISNULL(ISNULL(IsNull(acpPassDateP1, acpMarkDateP1),IsNull(acpPassDateP, acpMarkDateP)), IsNull(acmPassDateM2, acmMarkDateM2)), IsNull(acmPassDateM1, acmMarkDateM1)), IsNull(acmPassDate, acmMarkDate))>='" & BDateStr & "'"
                    If parOnlyShowInPeriodFlag = False Then
                        SQL &= "   Or (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney ELSE ISNULL(V1Money,VMoney) END) <> (CASE WHEN acvMoney_Kind>10 THEN (CASE WHEN acvMoney_Kind=1 and acvMoney_ResFlag=2 THEN EV.acvMoney Else IsNull(EV.acvMoney,0) +IsNull(EV.acvAdjustMoney,0) End) ELSE 0 END) " & vbCrLf
                    End If
                    SQL &= " ) "
                End If
            End If
        End If

        If acmTeaCode <> Nothing Then
            SQL &= "AND ISNULL(M.acmTeaCode,'') LIKE @acmTeaCode " & vbCrLf
        End If

        ' These values are inserted unquoted as an IN list. The caller must supply a ready SQL
        ' list such as "'01','02'". The "year:" prefix has already been removed.
        If acvBgtSourceCode <> Nothing Then
            SQL &= "AND EV.acvBgtSourceCode IN (" & acvBgtSourceCode & ") " & vbCrLf
        End If

        If acvAccKind <> Nothing Then
            SQL &= "AND EV.acvAccKind IN (" & acvAccKind & ") " & vbCrLf
        End If

        If acmBgtUnitNo <> Nothing Then
            ' The budget unit prefers the row's budget department, then the master's budget unit,
            ' then its work unit. The work-unit filter below tries the master's units in the
            ' opposite order.
            SQL &= "AND IsNull(EV.acvBgtDepCode, ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'')) LIKE @acmBgtUnitNo " & vbCrLf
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

        ' "1" keeps rows with any of the three exchange numbers set, and "2" keeps rows with all
        ' three empty. Any other value, including the default "0", adds no filter.
        If parAccNoFlag = "1" Then '沖銷本金 Or 沖付本金 date20191108
            SQL &= " And ( IsNull(EV.acvExchNoPV,'')<>'' Or IsNull(Ev.acvExchNoPV1,'') <>'' Or IsNull(EV.acvExchNo1PV1,'')<>'' ) "
        ElseIf parAccNoFlag = "2" Then

            '沖銷 Or 沖付 date20191108
            SQL &= " And ( IsNull(EV.acvExchNoPV,'')='' And IsNull(Ev.acvExchNoPV1,'') ='' And IsNull(EV.acvExchNo1PV1,'')='' ) "
        End If


        ' A Filter that starts with "ORDER BY" (ignoring leading spaces and case) is appended
        ' as-is and becomes the sort. Any other text is added as an AND condition.
        If Filter <> Nothing Then
            If InStr(Microsoft.VisualBasic.LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then
                SQL &= " " & Filter
            Else
                SQL &= " AND " & Filter
            End If
        End If

        ' The default sort is used only without a Filter. A non-ORDER BY Filter therefore leaves
        ' the result unsorted.
        If Filter = Nothing Then
            SQL &= "ORDER BY "
            SQL &= "ISNULL(acmMarkDateM1,M.acmMarkDate),ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),ISNULL(acvNo,acvSubNo)"
            SQL &= ",EV.acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1"
        End If

        ' Only a call that made its own Params runs the query, using the caller's connection if
        ' one was given.
        If IsOuterParams = True Then
            Return SqlDbHelper.GetDbTable(SQL, Params, Conn, Nothing, -1)
        Else
            Return Nothing
        End If

    End Function
End Class
