Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports ToolsFun.MsDbFun
Imports ToolsFun.FileAndDir.ProfileFileFun
Imports DB.TableField


Partial Public Class BaseAct


    ''' <summary>
    ''' Returns the main records of one year as a single table. Every filter argument is forwarded
    ''' unchanged to one or two calls of GetAllActMainSql, whose results are wrapped in derived
    ''' tables, combined, de-duplicated and sorted here. parSqlCn goes on to GetDbTable, and
    ''' parOrderTxt is applied only to the outer query.
    ''' </summary>
    Public Shared Function GetAllActMainDT(ByVal parAcmYear As Int32,
                                             Optional ByVal parAcmKidNum$ = Nothing,
                                             Optional ByVal parAcmMonth% = 0,
                                             Optional ByVal parAcmNo% = -1,
                                             Optional ByVal parAcmWordNum$ = Nothing,
                                             Optional ByVal parAcmPassFlag As String = "-1",
                                             Optional ByVal parSMonth% = 0,
                                             Optional ByVal parEMonth% = 0,
                                             Optional ByVal parMarkUnitNo$ = Nothing,
                                             Optional ByVal parWorkUnitNo$ = Nothing,
                                             Optional ByVal parBgtUnitNo$ = Nothing,
                                             Optional ByVal parAcpPayNo% = -1,
                                             Optional ByVal parAcvBgtYear% = 0,
                                             Optional ByVal parAcvBgtMonth% = 0,
                                             Optional ByVal parAcmNo1% = -1,
                                             Optional ByVal parSelectTxt$ = Nothing,
                                             Optional ByVal parWhereTxt$ = Nothing,
                                             Optional ByVal parOrderTxt$ = Nothing,
                                             Optional ByVal parVisaStageFlag$ = "0",
                                             Optional ByVal parBaseAcmKidNum$ = Nothing,
                                             Optional ByVal parSqlCn As SqlConnection = Nothing,
                                             Optional ByVal parAcmReadyFlag As String = Nothing,
                                             Optional ByVal parJoinMoreTableFlag As String = "1") As DataTable

        Dim tSqlTxt As String

        ' Distinct over the combined rows collapses identical rows, including a row that both
        ' parts of the union return.
        tSqlTxt = " Select Distinct *   " & vbCrLf
        ' Only stage "0" adds TopWordNum: the first non-null of acmTopWordNum, acmSourWordNum and
        ' acmWordNum. For example null, 'A12', 'B3' gives 'A12'. IsNull skips only nulls, so an
        ' acmTopWordNum of '' is kept as ''.
        If parVisaStageFlag = "0" Then
            tSqlTxt &= " , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As TopWordNum  " & vbCrLf
        End If
        ' The inner rows are nested as derived tables (VS and VM inside DS), so the outer Distinct
        ' and Order By refer to their columns by plain name.
        tSqlTxt &= "           From ( Select * From ( " & vbCrLf

        ' The order argument is passed as Nothing, which leaves sorting to the single Order By
        ' built below for the whole result. The final "" argument asks for the plain variant, as
        ' opposed to the "More" variant appended next.
        tSqlTxt &= GetAllActMainSql(parAcmYear, parAcmKidNum, parAcmMonth, parAcmNo, parAcmWordNum,
                                             parAcmPassFlag, parSMonth, parEMonth, parMarkUnitNo, parWorkUnitNo,
                                             parBgtUnitNo, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmNo1,
                                             parSelectTxt, parWhereTxt, Nothing, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag, "") & vbCrLf & ") VS " & vbCrLf

        ' With the default flag "1", a second query is appended with Union All. Its arguments are
        ' identical except for "More". Both parts must return the same number and order of columns
        ' for the union to run. Any other flag leaves only the VS part.
        If parJoinMoreTableFlag = "1" Then
            tSqlTxt &= " Union All Select * From ( " & vbCrLf
            tSqlTxt &= GetAllActMainSql(parAcmYear, parAcmKidNum, parAcmMonth, parAcmNo, parAcmWordNum,
                                         parAcmPassFlag, parSMonth, parEMonth, parMarkUnitNo, parWorkUnitNo,
                                         parBgtUnitNo, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmNo1,
                                         parSelectTxt, parWhereTxt, Nothing, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag, "More") & vbCrLf & ") VM " & vbCrLf
        End If


        tSqlTxt &= " ) DS " & vbCrLf

        ' A caller's order text replaces the default sort and is inserted verbatim, so it must
        ' name columns of the combined result. Otherwise the sort depends on the stage: stage "0"
        ' sorts by the same effective word number as the TopWordNum column, highest first, then by
        ' acmNo.
        tSqlTxt &= " Order By "
        If parOrderTxt <> Nothing Then
            tSqlTxt &= parOrderTxt
        Else
            Select Case parVisaStageFlag
                Case "0"
                    tSqlTxt &= " acmYear, IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) Desc, acmNo "

                Case "1"
                    tSqlTxt &= " acmYear, acmWordNum Desc, acmNo Desc "
                Case "2"
                    tSqlTxt &= " acmYear, acmWordNum Desc, acmNo, acmNo1 Desc "
            End Select
        End If


        ' Only the SQL text and the caller's connection vary here; the other arguments to
        ' GetDbTable are fixed.
        Return GetDbTable(tSqlTxt, Nothing, parSqlCn, Nothing, -1)

    End Function


    ''' <summary>
    ''' Builds, but does not run, a query over the actVisa1 lines of one main record (year and
    ''' acmNo). The lines are joined to their actMain1 header and to the code tables that supply
    ''' display names. Each optional filter is added only when its argument differs from its
    ''' default.
    ''' </summary>
    Public Shared Function GetActVisa1Sql(ByVal parAcmYear As Int32,
                                          ByVal parAcmNo As Int32,
                                          Optional ByVal parAcmNo1 As Int32 = -1,
                                          Optional ByVal parOulYear As Int32 = 0,
                                          Optional ByVal parPlanCode$ = Nothing,
                                          Optional ByVal parOulCode$ = Nothing,
                                          Optional ByVal parBgtSourceCode$ = Nothing,
                                          Optional ByVal parAcvBizCode$ = Nothing,
                                          Optional ByVal parAccKindCode$ = Nothing,
                                          Optional ByVal parAcvMemo$ = Nothing,
                                          Optional ByVal parAcvMoney As Double = 0,
                                          Optional ByVal parAcvPrePayFlag As String = Nothing,
                                          Optional ByVal parAcmWordNum As String = Nothing,
                                          Optional ByVal parSelectTxt As String = Nothing,
                                          Optional ByVal parWhereTxt As String = Nothing,
                                          Optional ByVal parOrderTxt As String = Nothing,
                                          Optional ByVal parSqlCm As SqlCommand = Nothing,
                                          Optional ByVal parCn As SqlConnection = Nothing) As String

        Dim tSqlTxt As String
        Dim tPlanCode$, tOulCode$


        ' The header join uses IsNull(V1.acmNoPrv, V1.acmNo). A line that carries acmNoPrv
        ' attaches to the header with that number instead of its own: acmNo 57 with acmNoPrv 41
        ' joins header 41. acmNo1 must match as well.
        tSqlTxt = " SELECT 
                    V1.acmYear, V1.acmNo, V1.acvNo, V1.acmNo1, V1.acvNo1  
                  , V1.acvBgtYear, V1.acvBgtMonth, V1.acvPlanCode 
                  , V1.acvOutlayYear, V1.acvOutlayCode, V1.acvBgtSourceCode, V1.acvAccKind 
                  , V1.acvBizCode, V1.acvPrePayFlag, V1.acvMoney, V1.acvMemo, V1.acmNoPrv  
                  , V1.inspect, V1.acvPassAdjustMoney , V1.acvAdjustMoney  
                  , V1.acvFinalKind, V1.acvFinalDate  
                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName 
                  , M1.acmBgtUnitNo, M1.acmWorkUnitNo 
          FROM  actVisa1 V1                         Join actMain1 M1 ON M1.acmYear = V1.acmYear AND M1.acmNo = IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 
"

        ' The code-table joins are Left Joins, so a line whose code has no name row is still
        ' returned, with a null name. IsNull(..., '') turns a null code into '' before the
        ' comparison.
        tSqlTxt &= " Left Join codAccKindName K On   IsNull(V1.acvAccKind, '') = K.accKind    
"

        tSqlTxt &= " Left Join codBgtOrigin BO On   IsNull(V1.acvBgtSourceCode, '') = BO.orgCode  
"


        ' Plan and business names are versioned: the line's acvOutlayYear must equal codCodeVer,
        ' so one code can carry different names in different years. The outlay join below compares
        ' year and code without IsNull.
        tSqlTxt &= " Left Join codPlanCode PN On   IsNull( V1.acvPlanCode,'') = PN.plnPlanCode   And IsNull(V1.acvOutlayYear,'') = PN.codCodeVer   
"

        tSqlTxt &= " Left Join codOutlayCode O On  V1.acvOutlayCode = O.oulOutlayCode   And V1.acvOutlayYear = O.codCodeVer   
"

        tSqlTxt &= " Left Join codBizName BZ On  IsNull(V1.acvBizCode,'' ) = BZ.BizCode  And IsNull(V1.acvOutlayYear, '') = BZ.codCodeVer    
"

        ' The budget department name comes from acmBgtUnitNo. When the header has no budget unit,
        ' acmMarkUnitNo is used instead.
        tSqlTxt &= " Left Join codDepartName BD On  BD.dptCode  = IsNull(M1.acmBgtUnitNo, M1.acmMarkUnitNo)   
"

        ' "1=1" lets every later filter begin with " And", whichever filters are present. Year and
        ' number are integers and are concatenated directly.
        tSqlTxt &= " Where 1=1 And V1.acmYear = " & parAcmYear & " And V1.acmNo=" & parAcmNo & vbCrLf

        ' -1 is the "no filter" default; 0 and above restrict the lines to that acmNo1.
        If parAcmNo1 > -1 Then
            tSqlTxt &= " And V1.acmNo1=" & parAcmNo1 & vbCrLf
        End If

        ' Shared by the plan, outlay and business filters. Each of them assigns it in both
        ' branches before use, so a value left by an earlier filter is never carried into a later
        ' one.
        Dim tOulYear As Integer = 0

        If parPlanCode <> Nothing Then
            ' A code may carry its own year as "year:code", so "2023:A01" gives year 2023 and code
            ' "A01". The test is > 0, so a colon in the first position is not taken as a
            ' separator. The year part is converted to Integer implicitly, and a non-numeric year
            ' part throws.
            If parPlanCode.IndexOf(":") > 0 Then
                tOulYear = parPlanCode.Split(":")(0)
                tPlanCode = parPlanCode.Split(":")(1)
            Else
                ' Without an embedded year, a positive parOulYear is used; otherwise the main
                ' record's year is used.
                If parOulYear > 0 Then
                    tOulYear = parOulYear
                Else
                    tOulYear = parAcmYear
                End If
                tPlanCode = parPlanCode
            End If

            ' Single quotes in the code are doubled so the value stays inside its SQL string
            ' literal. Each of the three code filters adds its own acvOutlayYear condition, so
            ' when several are given their years must agree for a line to match.
            tSqlTxt &= " And acvOutlayYear =" & tOulYear & " And acvPlanCode = '" & Replace(tPlanCode, "'", "''") & "'" & vbCrLf
        End If

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                tOulYear = parOulCode.Split(":")(0)
                tOulCode = parOulCode.Split(":")(1)
            Else
                If parOulYear > 0 Then
                    tOulYear = parOulYear
                Else
                    tOulYear = parAcmYear
                End If
                tOulCode = parOulCode
            End If

            tSqlTxt &= " And acvOutlayYear=" & tOulYear & " And acvOutlayCode ='" & Replace(tOulCode, "'", "''") & "'" & vbCrLf
        End If

        If parBgtSourceCode <> Nothing Then
            tSqlTxt &= " And  acvBgtSourceCode='" & Replace(parBgtSourceCode, "'", "''") & "'" & vbCrLf
        End If

        If parAcvBizCode <> Nothing Then

            Dim tBizCode$
            If parAcvBizCode.IndexOf(":") > 0 Then
                tOulYear = parAcvBizCode.Split(":")(0)
                tBizCode = parAcvBizCode.Split(":")(1)
            Else
                If parOulYear > 0 Then
                    tOulYear = parOulYear
                Else
                    tOulYear = parAcmYear
                End If
                tBizCode = parAcvBizCode
            End If

            tSqlTxt &= " And acvOutlayYear=" & tOulYear & " And acvBizCode ='" & Replace(tBizCode, "'", "''") & "'" & vbCrLf
        End If

        If parAccKindCode <> Nothing Then
            tSqlTxt &= " And acvAccKind='" & Replace(parAccKindCode, "'", "''") & "'" & vbCrLf
        End If
        If parAcvMemo <> Nothing Then
            tSqlTxt &= " And V1.acvMemo='" & Replace(parAcvMemo, "'", "''") & "'" & vbCrLf
        End If
        ' Zero means "no filter", so this cannot select lines whose amount is exactly 0. The
        ' invariant culture keeps a dot as the decimal separator, so 1234.5 becomes "1234.5"
        ' whatever the machine's regional settings.
        If parAcvMoney <> 0 Then
            tSqlTxt &= " And V1.acvMoney=" & parAcvMoney.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf
        End If
        If parAcvPrePayFlag <> Nothing Then
            tSqlTxt &= " And V1.acvPrePayFlag='" & Replace(parAcvPrePayFlag, "'", "''") & "'" & vbCrLf
        End If

        ' Extra filter text is appended exactly as given, with nothing inserted before it. It must
        ' therefore begin with its own leading space and " And".
        If parWhereTxt <> Nothing Then
            tSqlTxt &= parWhereTxt
        End If

        ' Without a caller's order, the lines of a record are listed by acvNo.
        tSqlTxt &= " Order By "
        If parOrderTxt <> Nothing Then
            tSqlTxt &= parOrderTxt
        Else
            tSqlTxt &= " V1.acmNo, V1.acvNo "
        End If


        Return tSqlTxt

    End Function


    ''' <summary>
    ''' Runs the query from GetActVisa1Sql through GetDbTable and returns its rows as a DataTable.
    ''' </summary>
    Public Shared Function GetActVisa1DT(ByVal parAcmYear As Int32,
                                         ByVal parAcmNo As Int32,
                                         Optional ByVal parAcmNo1 As Int32 = -1,
                                         Optional ByVal parOulYear As Int32 = 0,
                                         Optional ByVal parPlanCode$ = Nothing,
                                         Optional ByVal parOulCode$ = Nothing,
                                         Optional ByVal parBgtSourceCode$ = Nothing,
                                         Optional ByVal parAcvBizCode$ = Nothing,
                                         Optional ByVal parAccKindCode$ = Nothing,
                                         Optional ByVal parAcvMemo$ = Nothing,
                                         Optional ByVal parAcvMoney As Double = 0,
                                         Optional ByVal parAcvPrePayFlag As String = Nothing,
                                         Optional ByVal parAcmWordNum As String = Nothing,
                                         Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing,
                                         Optional ByVal parOrderTxt As String = Nothing,
                                         Optional ByVal parSqlCm As SqlCommand = Nothing,
                                         Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim tSqlTxt$

        tSqlTxt = GetActVisa1Sql(parAcmYear, parAcmNo, parAcmNo1, parOulYear, parPlanCode, parOulCode, parBgtSourceCode,
                                 parAcvBizCode, parAccKindCode, parAcvMemo, parAcvMoney,
                                 parAcvPrePayFlag, parAcmWordNum, parSelectTxt, parWhereTxt, parOrderTxt)

        ' No connection is passed here, so GetDbTable receives Nothing for it.
        Return GetDbTable(tSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function


    ''' <summary>
    ''' Builds the query text for the main records of one year in two shapes, chosen by
    ''' parVisaStageFlag. "1" reads actMain and actVisa only. "2" also reaches the matching actMain1
    ''' header through actVisa1 and prefers its values. The select list, the word-number aggregate
    ''' X, the header join, the optional code-name joins, the filters and the sort are appended in
    ''' that order.
    ''' </summary>
    Public Shared Function GetAllActMain1Sql(ByVal parAcmYear%,
                                             Optional ByVal parAcmKidNum$ = Nothing,
                                             Optional ByVal parAcmMonth% = 0,
                                             Optional ByVal parAcmNo% = 0,
                                             Optional ByVal parAcmWordNum$ = Nothing,
                                              Optional ByVal parAcmPassFlag% = -1,
                                             Optional ByVal parSMonth% = 0,
                                             Optional ByVal parEMonth% = 0,
                                             Optional ByVal parMarkUnitNo$ = Nothing,
                                             Optional ByVal parWorkUnitNo$ = Nothing,
                                             Optional ByVal parBgtUnitNo$ = Nothing,
                                             Optional ByVal parAcpPayNo% = -1,
                                             Optional ByVal parAcvBgtYear% = 0,
                                             Optional ByVal parAcvBgtMonth% = 0,
                                             Optional ByVal parAcmNo1% = -1,
                                             Optional ByVal parSelectTxt$ = Nothing,
                                             Optional ByVal parWhereTxt$ = Nothing,
                                             Optional ByVal parOrderTxt$ = Nothing,
                                             Optional ByVal parVisaStageFlag$ = "1") As String

        Dim tSqlTxt As String
        ' A caller's select list replaces the built one entirely. The same From clause, joins and
        ' filters still follow it, so it can use only the aliases defined below. Code tables are
        ' joined when their alias appears in it.
        If parSelectTxt <> Nothing Then
            tSqlTxt = parSelectTxt
        Else


            If parVisaStageFlag = "1" Then

                tSqlTxt = " SELECT Distinct                  M.acmYear, M.acmNo, M.acmKidNum 
               , M.acmMonth, M.acmDay 
               , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) as acmBgtUnitNo  
               , M.acmMarkUnitNo, M.acmWorkUnitNo  
               , M.acmMarkUserNo
               , M.acmProdLevelKind
               , M.acmProdVisaKind 
               , M.acmProdKind 
               , M.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum 
               , M.acmWorkUserNo, M.acmMoney 
               , M.acmMemo, M.acmModifyUser  
               , D.dptName as DepName, D1.dptName as BgtDepName  
              ,  M.acmPassFlag, M.acmMarkDate 
"

                ' TimesCounter counts the actPay rows with the same year and acmNo, so a record
                ' without payments shows 0. A null acmBgtKind is reported as '0'.
                tSqlTxt &= ", (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as TimesCounter " & vbCrLf
                tSqlTxt &= " , IsNull( M.acmBgtKind ,'0') As acmBgtKind "

            ElseIf parVisaStageFlag = "2" Then

                ' Each column takes the actMain1 value when a header was joined and the actMain
                ' value otherwise. The Case columns test M1.acmNo1, which is a join key and so is
                ' null only when no header was joined. As a result, a joined header's own null
                ' value stays null instead of falling back to actMain.
                tSqlTxt = " SELECT Distinct Top 100 percent                  IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo, M.acmKidNum 
               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  
               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  
               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo 
               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo 
               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind
               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind 
               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind 
               , D.dptName as DepName, D1.dptName as BgtDepName  
              ,  IsNull(M1.acmPassFlag, M.acmPassFlag) As acmPassFlag 
"

                ' acmWordNum comes from the aggregate X, and so does acmMoney when no header was
                ' joined. Without a header, the money shown is the total of all records that share
                ' the effective word number, not the record's own amount.
                tSqlTxt &= ", X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf
                tSqlTxt &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  X.acmMoney) as acmMoney " & vbCrLf
                tSqlTxt &= ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf
                ' acmNo1 is 0 for rows without a joined header, consistent with the
                ' IsNull(V1.acmNo1, 0) filter further down.
                tSqlTxt &= " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf &
                                                ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf

                tSqlTxt &= ", (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as TimesCounter " & vbCrLf
                tSqlTxt &= " , IsNull( M.acmBgtKind ,'0') As acmBgtKind "

            End If

        End If

        ' The kid number "TrlOS" is compared case-insensitively. For it, a Left Join keeps main
        ' records that have no visa lines; for any other value the Inner Join drops them.
        If LCase(parAcmKidNum) = LCase("TrlOS") Then
            tSqlTxt &= "  FROM (actMain M Left JOIN actVisa V ON M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        Else
            tSqlTxt &= "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        End If

        ' X groups the year's actMain rows by their effective word number: acmTopWordNum, else
        ' acmSourWordNum, else acmWordNum, with NULLIF making empty strings count as missing. For
        ' example, rows (top 'T1', 100), (top 'T1', 250) and (top '', source 'T1', 50) form one
        ' group 'T1' with acmMoney 400. Each of those rows is joined back to that total.
        tSqlTxt &=
            " Join (  " & vbCrLf &
            "                 SELECT  " & vbCrLf &
            "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf &
            "                                   , Z.acmYear, Sum(Z.acmMoney) as acmMoney    " & vbCrLf &
            "                         FROM actMain Z    " & vbCrLf &
            "                         Where  Z.acmYear = " & parAcmYear & vbCrLf
        ' The pass-flag and kid-number filters are applied inside X as well, so the totals add up
        ' only rows that pass them. Inside X a null acmPassFlag counts as '0'.
        If parAcmPassFlag > -1 Then tSqlTxt &= " And IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf

        If parAcmKidNum <> Nothing Then tSqlTxt &= " And Z.acmKidNum ='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf

        tSqlTxt &=
            "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf &
            "          ) X On    " & vbCrLf &
            "                      X.acmWordNum = IsNull(IsNull(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum)  " & vbCrLf &
            "            AND X.acmyear = M.acmYear      "

        ' The actMain1 header is reached through the actVisa1 line that has the same year, acmNo
        ' and acvNo as the actVisa line. The join uses the same acmNoPrv fallback as
        ' GetActVisa1Sql. Because it is a Left Join, rows without a stage-two line get nulls in
        ' every M1 and V1 column.
        tSqlTxt &=
            " Left Join  
         	(actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) 
              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo "

        ' Each code table is joined only when its alias followed by a dot occurs in the text built
        ' so far. A custom parSelectTxt that mentions "O." therefore gets the outlay join. The
        ' test is a plain substring search, so "PD." in the TimesCounter subquery also satisfies
        ' the "D." check.
        If tSqlTxt.IndexOf("D.") > 0 Then
            tSqlTxt &= " LEFT OUTER JOIN codDepartName D ON "
            ' Stage "1" matches code names on the actMain/actVisa values. The other stage prefers
            ' the actMain1/actVisa1 value and falls back to the first-stage one.
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " M.acmWorkUnitNo = D.dptCode "
            Else
                tSqlTxt &= " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "
            End If
        End If

        If tSqlTxt.IndexOf("D1.") > 0 Then
            tSqlTxt &= " LEFT OUTER JOIN codDepartName D1 ON " & vbCrLf
            If parVisaStageFlag = "1" Then
                tSqlTxt &= "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = D1.dptCode " & vbCrLf
            Else
                tSqlTxt &= " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = D1.dptCode " & vbCrLf
            End If
        End If

        If tSqlTxt.IndexOf("O.") > 0 Then
            tSqlTxt &= " Left Join codOutlayCode O On " & vbCrLf
            If parVisaStageFlag = "1" Then
                ' In stage "1", a null code becomes '' and a null outlay year becomes 0 before
                ' being compared with the code table.
                tSqlTxt &= " IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
            Else
                tSqlTxt &= " IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf & " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End If
        End If

        If tSqlTxt.IndexOf("PN.") > 0 Then
            tSqlTxt &= " Left Join codPlanCode PN On " & vbCrLf
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                tSqlTxt &= " IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf & " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If
        End If


        If tSqlTxt.IndexOf("BO.") > 0 Then
            tSqlTxt &= " Left Join codBgtOrigin BO On " & vbCrLf
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                tSqlTxt &= " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If

        If tSqlTxt.IndexOf("K.") > 0 Then
            tSqlTxt &= " Left Join codAccKindName K On " & vbCrLf
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                tSqlTxt &= " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If


        If tSqlTxt.IndexOf("BZ.") > 0 Then
            tSqlTxt &= " Left Join codBizName BZ On " & vbCrLf
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf & " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                tSqlTxt &= " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf & " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If

        ' As in GetActVisa1Sql, "1=1" lets every filter that follows begin with " And".
        tSqlTxt &= "   WHERE 1 = 1  "
        If parVisaStageFlag = "1" Then
            ' -1 means "no pass-flag filter". Values of 0 and above are compared as a string, and
            ' a null flag is treated as ''.
            If parAcmPassFlag > -1 Then tSqlTxt &= "   And (ISNULL(M.acmPassFlag,'') = '" & parAcmPassFlag & "') " & vbCrLf
            tSqlTxt &= " And   M.acmYear =" & parAcmYear

            If parAcmNo > 0 Then tSqlTxt &= " And  M.acmNo =" & parAcmNo & vbCrLf

            If parAcmKidNum <> Nothing Then tSqlTxt &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf

            ' parAcmMonth is an upper bound (records up to that month), while parSMonth and
            ' parEMonth form an inclusive range. For example, 3 and 6 keep months 3 to 6. A 0
            ' skips the respective bound.
            If parAcmMonth > 0 Then tSqlTxt &= " And  M.acmMonth  <= " & parAcmMonth & vbCrLf

            If parAcmWordNum <> Nothing Then tSqlTxt &= "  And M.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf

            If parSMonth > 0 Then tSqlTxt &= " And M.acmMonth >= " & parSMonth

            If parEMonth > 0 Then tSqlTxt &= " And  M.acmMonth <= " & parEMonth


            If parWorkUnitNo <> Nothing Then
                tSqlTxt &= " And  M.acmWorkUnitNo  = '" & Replace(parWorkUnitNo, "'", "''") & "'" & vbCrLf
            End If

            If parBgtUnitNo <> Nothing Then
                tSqlTxt &= " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & Replace(parBgtUnitNo, "'", "''") & "'" & vbCrLf
            End If


        Else

            ' NULLIF makes an empty header flag fall back to the actMain flag, so a header whose
            ' flag is '' does not hide the first-stage pass flag.
            If parAcmPassFlag > -1 Then tSqlTxt &= "   And (ISNULL( NULLIF (M1.acmPassFlag, ''), M.acmPassFlag) = '" & parAcmPassFlag & "') " & vbCrLf
            tSqlTxt &= " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf

            If parAcmNo > 0 Then tSqlTxt &= " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf

            If parAcmKidNum <> Nothing Then tSqlTxt &= " And M.acmKidNum='" & Replace(parAcmKidNum, "'", "''") & "'" & vbCrLf

            If parAcmMonth > 0 Then tSqlTxt &= " And IsNull(M1.acmMonth, M.acmMonth) <= " & parAcmMonth & vbCrLf

            ' In this stage the word-number filter compares the effective word number from X. A
            ' record is therefore found by its top or source number as well as by its own.
            If parAcmWordNum <> Nothing Then tSqlTxt &= "  And X.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf

            If parSMonth > 0 Then tSqlTxt &= " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf

            If parEMonth > 0 Then tSqlTxt &= " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf


            If parWorkUnitNo <> Nothing Then tSqlTxt &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & Replace(parWorkUnitNo, "'", "''") & "'" & vbCrLf

            If parBgtUnitNo <> Nothing Then tSqlTxt &= " And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & Replace(parBgtUnitNo, "'", "''") & "'" & vbCrLf

            ' Rows without a stage-two line have a null V1.acmNo1, so they are matched by
            ' parAcmNo1 = 0.
            If parAcmNo1 > -1 Then
                tSqlTxt &= " And  IsNull(V1.acmNo1, 0)= " & parAcmNo1 & vbCrLf
            End If

        End If

        ' Appended as given after the built filters; it needs its own leading " And".
        If parWhereTxt <> Nothing Then
            tSqlTxt &= parWhereTxt & vbCrLf
        End If

        ' A caller's sort replaces the default. The default lists the highest word numbers first
        ' and, in the second stage, lists headers by descending acmNo1.
        tSqlTxt &= " Order by "

        If parOrderTxt <> Nothing Then
            tSqlTxt &= parOrderTxt
        Else
            If parVisaStageFlag = "1" Then
                tSqlTxt &= " M.acmYear, M.acmWordNum Desc, M.acmNo Desc "
            Else
                tSqlTxt &= " M.acmYear, X.acmWordNum Desc, M.acmNo, M1.acmNo1 Desc "
            End If
        End If
        Return tSqlTxt

    End Function

    ''' <summary>
    ''' Returns main records as a table. The query is built with GetAllActMainSql and run through
    ''' GetDbTable without a connection argument.
    ''' </summary>
    Public Shared Function GetAllActMain1DT(ByVal parAcmYear As Int32,
                                             Optional ByVal parAcmKidNum$ = Nothing,
                                             Optional ByVal parAcmMonth% = 0,
                                             Optional ByVal parAcmNo% = 0,
                                             Optional ByVal parAcmWordNum$ = Nothing,
                                             Optional ByVal parAcmPassFlag As Int32 = -1,
                                             Optional ByVal parSMonth% = 0,
                                             Optional ByVal parEMonth% = 0,
                                             Optional ByVal parMarkUnitNo$ = Nothing,
                                             Optional ByVal parWorkUnitNo$ = Nothing,
                                             Optional ByVal parBgtUnitNo$ = Nothing,
                                            Optional ByVal parAcpPayNo% = -1,
                                             Optional ByVal parAcvBgtYear% = 0,
                                             Optional ByVal parAcvBgtMonth% = 0,
                                             Optional ByVal parAcmNo1% = -1,
                                             Optional ByVal parSelectTxt$ = Nothing,
                                             Optional ByVal parWhereTxt$ = Nothing,
                                             Optional ByVal parOrderTxt$ = Nothing,
                                             Optional ByVal parVisaStageFlag$ = "1") As DataTable

        Dim tSqlTxt$

        ' The integer pass flag is turned into text with CStr, so the default -1 arrives as "-1",
        ' the same default that GetAllActMainDT uses. The query is built with stage "0" and an
        ' empty final argument, the same plain variant that GetAllActMainDT uses for its first
        ' part.
        tSqlTxt = GetAllActMainSql(parAcmYear, parAcmKidNum, parAcmMonth, parAcmNo, parAcmWordNum, CStr(parAcmPassFlag), parSMonth, parEMonth,
                                   parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmNo1,
                                   parSelectTxt, parWhereTxt, parOrderTxt, "0", Nothing, Nothing, "")

        Return GetDbTable(tSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function


End Class
