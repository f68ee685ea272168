Imports System.Data.SqlClient

Partial Public Class BaseAct
    ''' <summary>
    ''' 取得【原来：发票】信息SQL语句，可根据传入的参数条件进行过滤
    ''' </summary>
    Public Shared Function GetActVisaSql(parAcmYear As Integer, parAcmNo As Integer _
                , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parOulYear As Integer = 0 _
                , Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                , Optional ByVal parBgtSourceCode As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing _
                , Optional ByVal parAccKindCode As String = Nothing, Optional ByVal parAcvMemo As String = Nothing _
                , Optional ByVal parAcvMoney As Double = 0, Optional ByVal parAcvPrePayFlag As String = Nothing _
                , Optional ByVal parAcmWordNum As String = Nothing _
                , Optional ByVal parVisaStageFlag As String = "0" _
                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                , Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing _
                , Optional ByVal parCn As SqlConnection = Nothing) As String
        ' The outer select list reads the columns of the derived table V and the names found by
        ' the lookup joins added below. VisaMoneyLeft and TotalPayThisTime are computed inside V.
        ' plnAliasNo falls back to the plan code when the plan has no alias.
        Dim strSql As String = " Select  " & vbCrLf _
& "                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf _
& "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf _
& "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf _
& "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvBgtKindSet  " & vbCrLf _
& "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName " _
& ", O.oulOutlayName As OulName " _
& "                  , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf _
& "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf _
& "                  ,  VisaMoneyLeft " _
& "                  ,  TotalPayThisTime " _
& "                   , V.acvBgtDepCode, BDV.dptName As acvBgtDepName  " & vbCrLf _
& "                   , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, plnPlanCode) As plnAliasNo  " & vbCrLf _
& "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf _
& "                   , AN.laName As inspectName " & vbCrLf
        ' V is the UNION of the visa lines in actVisa and actVisaMore, so the joins and filters
        ' that follow treat both tables as one row set. UNION also drops rows that are identical
        ' in both halves.
        strSql &= " From ("

        ' bWordNum is True only when a stage flag other than "0" or empty comes with a word
        ' number. In that case the inner queries drop their acmNo condition, and the voucher is
        ' chosen later by word number. For example, flag "1" with word number "A12" gives True,
        ' while flag "0" with "A12" gives False.
        Dim bWordNum As Boolean = If(parVisaStageFlag, "") <> "0" AndAlso If(parVisaStageFlag, "") <> "" AndAlso parAcmWordNum <> Nothing

        ' VisaMoneyLeft is the line amount minus the sum of amount plus adjustment over all detail
        ' rows of the same voucher. TotalPayThisTime sums only the detail rows whose acmNo1 equals
        ' parAcmNo1. Both subqueries match on year and voucher, not on acvNo. For example,
        ' acvMoney 100 with detail rows (30, 0) and (20, -5) gives 100 - 45 = 55.
        strSql &= " Select  " & vbCrLf _
& "                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf _
& "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf _
& "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf _
& "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvBgtKindSet  " & vbCrLf _
& "                  , IsNull( V.acvMoney,0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo), 0) As VisaMoneyLeft " & vbCrLf _
& "                  , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acmNo1=" & parAcmNo1 & "), 0)   As TotalPayThisTime " & vbCrLf _
& "                   , V.acvBgtDepCode  " & vbCrLf _
& "                   , V.acvPlanCateCode " & vbCrLf _
& "                   , V.acvCostKind  " & vbCrLf _
& "       From actVisa V " & vbCrLf _
& "       Where V.acmYear=" & parAcmYear & If(bWordNum, "", " And V.acmNo=" & parAcmNo) & "" & vbCrLf _
& "   Union " & vbCrLf _
& "       Select  " & vbCrLf _
& "                    VM.acmYear, VM.acmNo, VM.acvNo, VM.acvBgtYear, VM.acvBgtMonth, VM.acvPlanCode " & vbCrLf _
& "                  , VM.acvOutlayYear, VM.acvOutlayCode, VM.acvBgtSourceCode, VM.acvAccKind " & vbCrLf _
& "                  , VM.acvBizCode, VM.acvPrePayFlag, VM.acvMoney, VM.acvMemo, VM.acmNoPrv  " & vbCrLf _
& "                  , VM.inspect, VM.acvPassAdjustMoney, VM.acvNextYearFlag, VM.acvBgtKindSet  " & vbCrLf _
& "                  , IsNull( VM.acvMoney,0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1More V1MD Where V1MD.acmYear=VM.acmYear And V1MD.acmNo=VM.acmNo), 0) As VisaMoneyLeft " & vbCrLf _
& "                  , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1More V1MD Where V1MD.acmYear=VM.acmYear And V1MD.acmNo=VM.acmNo And V1MD.acmNo1=" & parAcmNo1 & "), 0)   As TotalPayThisTime " & vbCrLf _
& "                   , VM.acvBgtDepCode " & vbCrLf _
& "                   , VM.acvPlanCateCode  " & vbCrLf _
& "                   , VM.acvCostKind  " & vbCrLf _
& "  From actVisaMore VM " & vbCrLf _
& "       Where VM.acmYear=" & parAcmYear & If(bWordNum, "", " And VM.acmNo=" & parAcmNo) & "" & vbCrLf _
& " ) V " & vbCrLf _
& "          Join actMain M On  M.acmYear = " & parAcmYear & " And M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf

        ' No Where has been written yet, so the text appended in this block extends the ON clause
        ' of the actMain join.
        Select Case If(parVisaStageFlag, "")
            Case "0", ""
                ' With the default stage, the result is limited to the single voucher parAcmNo.
                ' The inner queries already apply the same condition, because bWordNum is False
                ' here.
                strSql &= "   And V.acmNo=" & parAcmNo & "" & vbCrLf
            Case Else
                If parAcmWordNum <> Nothing Then
                    ' Every voucher of the year whose effective word number matches is kept. The
                    ' effective word number is acmTopWordNum when it is not empty, otherwise
                    ' acmSourWordNum when it is not empty, otherwise acmWordNum. For example, an
                    ' empty top number and source number B7 give B7. Quotes in the value are
                    ' doubled so it stays inside the literal.
                    strSql &= " And  V.acmNo In (Select MD.acmNo From ActMain MD Where MD.acmYear =M.acmYear And IsNull(IsNull(NULLIF (MD.acmTopWordNum, ''), NULLIF (MD.acmSourWordNum, '')), MD.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "' )" & vbCrLf
                Else
                    ' A stage flag without a word number left bWordNum False, so the query falls
                    ' back to the single voucher.
                    strSql &= " And V.acmNo=" & parAcmNo & "" & vbCrLf
                End If
        End Select

        ' The lookups are Left Joins, so a line with a missing or unknown code still appears, with
        ' null name columns. IsNull(...,'') turns a null code into an empty string before the
        ' comparison.
        strSql &= " Left Join codAccKindName K On   IsNull(V.acvAccKind, '') = K.accKind    " & vbCrLf
        strSql &= " Left Join codBgtOrigin BO On   IsNull(V.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        ' Plan names are matched per code version, and the version used is the line's outlay year.
        ' The outlay and business lookups below do the same.
        strSql &= " Left Join codPlanCode PN On   IsNull( V.acvPlanCode,'') = PN.plnPlanCode   And IsNull(V.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        strSql &= " Left Join codOutlayCode O On " _
            & " V.acvOutlayCode = O.oulOutlayCode   And V.acvOutlayYear = O.codCodeVer   " & vbCrLf
        strSql &= " Left Join codBizName BZ On  IsNull(V.acvBizCode,'' ) = BZ.BizCode  And IsNull(V.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf
        ' The header's budget department uses acmBgtUnitNo, or acmMarkUnitNo when that is null.
        strSql &= " Left Join codDepartName BD On  BD.dptCode  = IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo)   " & vbCrLf
        ' The line's own department code takes priority here, before the same header fallback.
        strSql &= " Left Join codDepartName BDV On  BDV.dptCode  =  IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmMarkUnitNo))   " & vbCrLf
        strSql &= " Left Join codPlanCategory PC On PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
        strSql &= " Left Join codCostKind CK On CK.cskCode= V.acvCostKind " & vbCrLf
        strSql &= " Left Join codLocalAuditName AN On AN.laCode= V.inspect " & vbCrLf
        ' The constant condition lets every optional filter below start with " And", whichever of
        ' them are present.
        strSql &= " Where 1=1     "


        Dim strPlanCode As String
        Dim strOulCode As String
        Dim strBizCode As String
        Dim iOulYear As Integer = 0
        ' A code filter may carry its year as "year:code". For example, "105:P3" filters on outlay
        ' year 105 and code P3. Without a colon, the year is parOulYear when it is positive,
        ' otherwise parAcmYear. IndexOf > 0 means a leading colon does not count as a separator.
        ' CInt raises an exception when the part before the colon is not a number.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                iOulYear = CInt(parPlanCode.Split(CChar(":"))(0))
                strPlanCode = parPlanCode.Split(CChar(":"))(1)
            Else
                If parOulYear > 0 Then
                    iOulYear = parOulYear
                Else
                    iOulYear = parAcmYear
                End If
                strPlanCode = parPlanCode

            End If
            ' Each code filter adds its own acvOutlayYear condition. When several code filters are
            ' given, their years must agree for any row to match.
            strSql = strSql & " And acvOutlayYear =" & iOulYear & " And acvPlanCode = '" & Replace(strPlanCode, "'", "''") & "'"
        End If

        ' This follows the same year:code rule as the plan code, but filters on acvOutlayCode.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                iOulYear = CInt(parOulCode.Split(CChar(":"))(0))
                strOulCode = parOulCode.Split(CChar(":"))(1)
            Else
                If parOulYear > 0 Then
                    iOulYear = parOulYear
                Else
                    iOulYear = parAcmYear
                End If
                strOulCode = parOulCode

            End If
            strSql = strSql & " And acvOutlayYear=" & iOulYear & " And acvOutlayCode ='" & Replace(strOulCode, "'", "''") & "'"
        End If

        If parBgtSourceCode <> Nothing Then
            strSql = strSql & " And  acvBgtSourceCode='" & Replace(parBgtSourceCode, "'", "''") & "'"
        End If

        ' This follows the same year:code rule again, and filters on acvBizCode.
        If parAcvBizCode <> Nothing Then
            If parAcvBizCode.IndexOf(":") > 0 Then
                iOulYear = CInt(parAcvBizCode.Split(CChar(":"))(0))
                strBizCode = parAcvBizCode.Split(CChar(":"))(1)
            Else
                If parOulYear > 0 Then
                    iOulYear = parOulYear
                Else
                    iOulYear = parAcmYear
                End If
                strBizCode = parAcvBizCode
            End If

            strSql = strSql & " And acvOutlayYear=" & iOulYear & " And acvBizCode ='" & Replace(strBizCode, "'", "''") & "'"
        End If

        If parAccKindCode <> Nothing Then
            strSql = strSql & " And acvAccKind='" & Replace(parAccKindCode, "'", "''") & "'"
        End If
        If parAcvMemo <> Nothing Then
            strSql = strSql & " And acvMemo='" & Replace(parAcvMemo, "'", "''") & "'"
        End If
        ' An amount of 0 means no filter, so a match on a zero amount cannot be requested here.
        ' Formatting with the invariant culture keeps a period as the decimal separator; for
        ' example, 12.5 is written as "12.5".
        If parAcvMoney <> 0 Then
            strSql = strSql & " And acvMoney=" & parAcvMoney.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        If parAcvPrePayFlag <> Nothing Then
            strSql = strSql & " And acvPrePayFlag='" & Replace(parAcvPrePayFlag, "'", "''") & "'"
        End If
        ' parWhereTxt is appended exactly as given after the fixed filters, so it must begin with
        ' its own " And".
        If parWhereTxt <> Nothing Then
            strSql &= parWhereTxt
        End If
        strSql &= " Order By "
        ' When parOrderTxt is given, it replaces the default ordering by voucher number and line
        ' number completely.
        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            strSql &= " V.acmNo, V.acvNo "
        End If
        Return strSql

    End Function

    ''' <summary>
    ''' 取得【原来：发票】信息DataTable
    ''' </summary>
    Public Shared Function GetActVisaDT(parAcmYear As Integer, parAcmNo As Integer _
                , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parOulYear As Integer = 0 _
                , Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                , Optional ByVal parBgtSourceCode As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing _
                , Optional ByVal parAccKindCode As String = Nothing, Optional ByVal parAcvMemo As String = Nothing _
                , Optional ByVal parAcvMoney As Double = 0, Optional ByVal parAcvPrePayFlag As String = Nothing _
                , Optional ByVal parAcmWordNum As String = Nothing _
                , Optional ByVal parVisaStageFlag As String = "0" _
                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                , Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing _
                , Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        ' The filters and flags are passed on unchanged, so this table holds the same rows that
        ' GetActVisaSql describes. The caller's parSqlCm and parCn are not forwarded; Nothing is
        ' passed in their place.
        Dim strSql As String = GetActVisaSql(parAcmYear:=parAcmYear, parAcmNo:=parAcmNo _
                    , parAcmNo1:=parAcmNo1, parOulYear:=parOulYear _
                    , parPlanCode:=parPlanCode, parOulCode:=parOulCode _
                    , parBgtSourceCode:=parBgtSourceCode, parAcvBizCode:=parAcvBizCode _
                    , parAccKindCode:=parAccKindCode, parAcvMemo:=parAcvMemo _
                    , parAcvMoney:=parAcvMoney, parAcvPrePayFlag:=parAcvPrePayFlag _
                    , parAcmWordNum:=parAcmWordNum _
                    , parVisaStageFlag:=parVisaStageFlag _
                    , parSelectTxt:=parSelectTxt, parWhereTxt:=parWhereTxt _
                    , parOrderTxt:=parOrderTxt, parSqlCm:=Nothing _
                    , parCn:=Nothing)
        Dim cn As SqlConnection = Nothing
        Dim tr As SqlTransaction = Nothing
        ' The finished SQL runs through ToolsFun.MsDbFun.GetDbTable, together with the cn and tr
        ' variables that start as Nothing. The returned table goes straight back to the caller.
        Return ToolsFun.MsDbFun.GetDbTable(strSql, Nothing, cn, tr, -1)
    End Function



End Class
