Imports DB.BaseSql.DAT
''' <summary>
''' 出差旅費相關表單
''' </summary>
''' <remarks></remarks>
Public Class ReportTravel

#Region "出差旅費日支數 >> 2016 出差旅費報告單 >>版本A"
    ''' <summary>
    ''' /出差旅費日支數 >> 2016 出差旅費報告單 >>版本A
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrl01Sql(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, _
                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
               Optional ByVal parAcmNo1 As Integer = -1, _
              Optional ByVal parAcmKidNum As String = Nothing, _
              Optional ByVal parAcmWordNum As String = Nothing, _
              Optional ByVal parAcmPassFlag As Integer = -1, _
 Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
Optional ByVal parBgtUnitNo As String = Nothing, _
             Optional ByVal parSelectTxt As String = Nothing, _
             Optional ByVal parWhereTxt As String = Nothing, _
             Optional ByVal parOrderTxt As String = Nothing, _
             Optional ByVal parVisaStageFlag As String = "2")


        ' Collects the tail of the statement: the joins after the derived table, the pay filter
        ' and the ordering. It is built apart and appended at the end because the head must first
        ' be closed around the inner query.
        Dim sqlTxt As String = ""
        ' Column list handed to GetAllActMainSql as its select text. Each IsNull pair takes the M1
        ' or V1 value and falls back to M or V. acmNo1 becomes 0 when M1 has none, so DS.acmNo1 is
        ' not null for the join on PV.acmNo1 below. The aliases M1, M, V1, V, X and WD are not
        ' declared in this function, so this text only works inside a query that defines them.
        Dim sqlTxt1 As String = " SELECT Distinct Top 100 percent     " & vbCrLf & _
               "           IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmMonth, M.acmMonth) As acmMonth ,  X.acmWordNum " & vbCrLf & _
               "        , IsNull(M1.acmNo1, 0) As acmNo1, IsNull(M1.acmNo, M.acmNo) As acmNo " & vbCrLf & _
               "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
               "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf & _
               "         , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf & _
               "          , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf & _
               "          , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf & _
               "          , IsNull(M1.acmWorkLevelNo, M.acmWorkLevelNo) As acmWorkLevelNo " & vbCrLf & _
               "          , IsNull(M1.acmWorkLevelName, M.acmWorkLevelName) As acmWorkLevelName " & vbCrLf & _
               "          , WD.dptName as WorkDepName " & vbCrLf
        ' Head of the outer query. It reads the inner result as DS, plus the visa line PV, the
        ' travel detail PT, the pay P and the outlay and plan names. It ends with "From (" so the
        ' inner query is spliced in directly after it.
        Dim sqlTxt2 As String = " Select   " & vbCrLf & _
              "                  DS.acmYear, DS.acmMonth, DS.acmWordNum " & vbCrLf & _
              "              , DS.acmWorkUnitNo, DS.acmWorkUserNo, DS.acmWorkLevelNo, DS.acmWorkLevelName    " & vbCrLf & _
              "              , DS.WorkDepName " & vbCrLf & _
              "              , PV.acvOutlayYear, PV.acvOutlayCode , PV.acvPlanCode     " & vbCrLf & _
              "              , PV.acvMoney,  PV.acvMemo, PV.acvDateMemo " & vbCrLf & _
              "              ,  O.oulOutlayName  As OulName,  PN.plnPlanName  As PlanName " & vbCrLf & _
              "              ,  PT.acdTrlDate, PT.acdTrlAM, PT.acdTrlPM, PT.acdTrlAddrS, PT.acdTrlAddrE " & vbCrLf & _
              "              , PT.acdMemo, PT.acdTrlTAir, PT.acdTrlTCar, PT.acdTrlTRail, PT.acdTrlTBoats " & vbCrLf & _
              "              , PT.acdTrlStay, PT.acdTrlFAgency, PT.acdTrlFInsurance, PT.acdTrlFAssign  " & vbCrLf & _
              "              , PT.acdTrlFEntertain, PT.acdTrlFMisce, PT.acdTrlFmKind, PT.acdTrlFmMeal  " & vbCrLf & _
              "              , PT.acdTrlFmKm, PT.acdTrlPayCnt, PT.acdMoney " & vbCrLf & _
              "              , P.acpMemo, P.acpPayCnt  " & vbCrLf & _
              "     From ( " & vbCrLf
        ' Only the year, kid number, word number, unit numbers, where text, order text and visa
        ' stage come from the caller; the remaining arguments are fixed literals. parWhereTxt and
        ' parOrderTxt are passed only here, so they act on the inner query that becomes DS and not
        ' on the outer joins.
        sqlTxt2 &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, 0, -1, parAcmWordNum, "-1", 0, 0, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, sqlTxt1, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, Nothing, "") & vbCrLf
        ' Closes the derived table and names it DS, the alias every join below refers to.
        sqlTxt2 &= " ) DS " & vbCrLf

        ' A visa row matches DS on year, on acmNo1, and on its prior voucher number when it has
        ' one, else its own number. A travel detail matches that same visa line by pay year, pay
        ' number, acvNo and acvSubNo, with the same prior-or-own number rule on both sides. The
        ' inner join to actPay compares PV.acmNo itself, not the prior number, and discards any
        ' row without a matching pay.
        sqlTxt &= "  Left Join actPayVisa PV ON DS.acmYear = PV.acmYear AND DS.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                  "                                                             AND  DS.acmNo1=PV.acmNo1 " & vbCrLf & _
                  "  Left Join actPayDtlTrl PT ON PV.acmYear = PT.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) = IsNull(PT.acmNoPrv, PT.acmNo)   " & vbCrLf & _
                  "                                                                            AND PV.acpPayYear = PT.acpPayYear AND PV.acpPayNo = PT.acpPayNo   " & vbCrLf & _
                  "                                                                          And PT.acvNo=PV.acvNo and PT.acvSubNo=PV.acvSubNo   " & vbCrLf & _
                  "  Join actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo    " & vbCrLf & _
                  "                                                                AND PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo   "

        ' The outlay code and its version come from PV, else from DS, else '' and 0, so a missing
        ' code is compared as a value instead of as null. An unmatched code leaves OulName null
        ' rather than dropping the row.
        sqlTxt &= " Left Join codOutlayCode O On IsNull(IsNull(PV.acvOutlayCode, DS.acvOutlayCode),'') = O.oulOutlayCode  And  IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) = O.codCodeVer  " & vbCrLf

        ' Plan names follow the same fallback, and they are versioned by the outlay year, not by a
        ' separate plan year.
        sqlTxt &= " Left Join codPlanCode PN On  IsNull(IsNull(PV.acvPlanCode, DS.acvPlanCode),'') = PN.plnPlanCode   And IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0)  = PN.codCodeVer " & vbCrLf
        ' A pay year of 0 means the pay shares the voucher year. For example, parAcmYear 105 with
        ' parAcpPayYear 0 gives "Where PV.acpPayYear = 105". Filtering on PV columns also removes
        ' every DS row whose left join to PV found nothing.
        sqlTxt &= " Where PV.acpPayYear = " & IIf(Val(parAcpPayYear) = 0, parAcmYear, parAcpPayYear) & vbCrLf
        ' The pay number is an Integer, so it is concatenated without quotes.
        sqlTxt &= " And PV.acpPayNo=" & parAcpPayNo & vbCrLf

        ' Groups lines by plan, then by outlay, and lists travel days in date order, with the AM
        ' and PM columns breaking ties within a day.
        sqlTxt &= " Order By PV.acvPlanCode, PV.acvOutlayCode, PT.acdTrlDate,  PT.acdTrlAM, PT.acdTrlPM  "

        ' The tail is appended only after ") DS", so the joins and the filter follow the closed
        ' derived table.
        sqlTxt2 &= sqlTxt

        ' Returns SQL text only; executing it is done by GetTrl01DT.
        Return sqlTxt2
    End Function

    ''' <summary>
    ''' /出差旅費日支數 >> 2016 出差旅費報告單 >>版本A
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrl01DT(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, _
                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
               Optional ByVal parAcmNo1 As Integer = -1, _
              Optional ByVal parAcmKidNum As String = Nothing, _
              Optional ByVal parAcmWordNum As String = Nothing, _
              Optional ByVal parAcmPassFlag As Integer = -1, _
 Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
Optional ByVal parBgtUnitNo As String = Nothing, _
            Optional ByVal parSelectTxt As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing _
            ) As DataTable

        Dim dt As DataTable

        ' The visa stage flag is always "2" here, so callers of this wrapper cannot choose another
        ' stage. The text runs through ToolsFun.MsDbFun.GetDbTable, and that table is returned as
        ' is.
        dt = ToolsFun.MsDbFun.GetDbTable(GetTrl01Sql(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, _
                parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, parOrderTxt, "2"))

        Return dt
    End Function

#End Region

#Region "出差旅費日支數 >> 2016 出差旅費報告單 >>版本B"
    ''' <summary>
    ''' 出差旅費日支數 >> 2016 出差旅費報告單 >>版本B
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrl02Sql(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, _
                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
               Optional ByVal parAcmNo1 As Integer = -1, _
              Optional ByVal parAcmKidNum As String = Nothing, _
              Optional ByVal parAcmWordNum As String = Nothing, _
              Optional ByVal parAcmPassFlag As Integer = -1, _
 Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
Optional ByVal parBgtUnitNo As String = Nothing, _
             Optional ByVal parSelectTxt As String = Nothing, _
             Optional ByVal parWhereTxt As String = Nothing, _
             Optional ByVal parOrderTxt As String = Nothing, _
             Optional ByVal parVisaStageFlag As String = "2")


        ' Assembled exactly like GetTrl01Sql: same inner select text, same outer head, same filter
        ' and order. Only the travel-detail join below differs.
        Dim sqlTxt As String = ""
        Dim sqlTxt1 As String = " SELECT Distinct Top 100 percent     " & vbCrLf & _
               "           IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmMonth, M.acmMonth) As acmMonth ,  X.acmWordNum " & vbCrLf & _
               "        , IsNull(M1.acmNo1, 0) As acmNo1, IsNull(M1.acmNo, M.acmNo) As acmNo " & vbCrLf & _
               "         , IsNull(V1.acvOutlayYear, V.acvOutlayYear) as acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
               "         , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode  " & vbCrLf & _
               "         , IsNull(V1.acvMemo, V.acvMemo) As acvMemo, IsNull(V1.acvMoney, V.acvMoney) As acvMoney  " & vbCrLf & _
               "          , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf & _
               "          , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf & _
               "          , IsNull(M1.acmWorkLevelNo, M.acmWorkLevelNo) As acmWorkLevelNo " & vbCrLf & _
               "          , IsNull(M1.acmWorkLevelName, M.acmWorkLevelName) As acmWorkLevelName " & vbCrLf & _
               "          , WD.dptName as WorkDepName " & vbCrLf
        Dim sqlTxt2 As String = " Select   " & vbCrLf & _
              "                  DS.acmYear, DS.acmMonth, DS.acmWordNum " & vbCrLf & _
              "              , DS.acmWorkUnitNo, DS.acmWorkUserNo, DS.acmWorkLevelNo, DS.acmWorkLevelName    " & vbCrLf & _
              "              , DS.WorkDepName " & vbCrLf & _
              "              , PV.acvOutlayYear, PV.acvOutlayCode , PV.acvPlanCode     " & vbCrLf & _
              "              , PV.acvMoney,  PV.acvMemo, PV.acvDateMemo " & vbCrLf & _
              "              ,  O.oulOutlayName  As OulName,  PN.plnPlanName  As PlanName " & vbCrLf & _
              "              ,  PT.acdTrlDate, PT.acdTrlAM, PT.acdTrlPM, PT.acdTrlAddrS, PT.acdTrlAddrE " & vbCrLf & _
              "              , PT.acdMemo, PT.acdTrlTAir, PT.acdTrlTCar, PT.acdTrlTRail, PT.acdTrlTBoats " & vbCrLf & _
              "              , PT.acdTrlStay, PT.acdTrlFAgency, PT.acdTrlFInsurance, PT.acdTrlFAssign  " & vbCrLf & _
              "              , PT.acdTrlFEntertain, PT.acdTrlFMisce, PT.acdTrlFmKind, PT.acdTrlFmMeal  " & vbCrLf & _
              "              , PT.acdTrlFmKm, PT.acdTrlPayCnt, PT.acdMoney " & vbCrLf & _
              "              , P.acpMemo, P.acpPayCnt  " & vbCrLf & _
              "     From ( " & vbCrLf
        sqlTxt2 &= BaseAct.GetAllActMainSql(parAcmYear, parAcmKidNum, 0, -1, parAcmWordNum, "-1", 0, 0, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, sqlTxt1, parWhereTxt, parOrderTxt, parVisaStageFlag, Nothing, Nothing, "") & vbCrLf
        sqlTxt2 &= " ) DS " & vbCrLf

        ' Unlike version A, travel details match PT.acmNo alone, with no fallback to PT.acmNoPrv,
        ' and only at pay level, without acvNo and acvSubNo. Each detail of a pay therefore joins
        ' to every visa line of that pay. For example, two visa lines and three travel days give
        ' six detail rows.
        sqlTxt &= "  Left Join actPayVisa PV ON DS.acmYear = PV.acmYear AND DS.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                  "                                                             AND  DS.acmNo1=PV.acmNo1 " & vbCrLf & _
                  "  Left Join actPayDtlTrl PT ON PV.acmYear = PT.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) = PT.acmNo   " & vbCrLf & _
                  "                                                                            AND PV.acpPayYear = PT.acpPayYear AND PV.acpPayNo = PT.acpPayNo   " & vbCrLf & _
                  "  Join actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo    " & vbCrLf & _
                  "                                                                AND PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo   "

        sqlTxt &= " Left Join codOutlayCode O On IsNull(IsNull(PV.acvOutlayCode, DS.acvOutlayCode),'') = O.oulOutlayCode  And  IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0) = O.codCodeVer  " & vbCrLf

        sqlTxt &= " Left Join codPlanCode PN On  IsNull(IsNull(PV.acvPlanCode, DS.acvPlanCode),'') = PN.plnPlanCode   And IsNull(IsNull(PV.acvOUtlayYear, DS.acvOutlayYear),0)  = PN.codCodeVer " & vbCrLf
        ' A zero pay year falls back to parAcmYear, as in version A.
        sqlTxt &= " Where PV.acpPayYear = " & IIf(Val(parAcpPayYear) = 0, parAcmYear, parAcpPayYear) & vbCrLf
        sqlTxt &= " And PV.acpPayNo=" & parAcpPayNo & vbCrLf

        sqlTxt &= " Order By PV.acvPlanCode, PV.acvOutlayCode, PT.acdTrlDate,  PT.acdTrlAM, PT.acdTrlPM  "

        sqlTxt2 &= sqlTxt

        Return sqlTxt2
    End Function

    ''' <summary>
    ''' /出差旅費日支數 >> 2016 出差旅費報告單 >>版本B
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrl02DT(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, _
                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
               Optional ByVal parAcmNo1 As Integer = -1, _
              Optional ByVal parAcmKidNum As String = Nothing, _
              Optional ByVal parAcmWordNum As String = Nothing, _
              Optional ByVal parAcmPassFlag As Integer = -1, _
 Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
Optional ByVal parBgtUnitNo As String = Nothing, _
            Optional ByVal parSelectTxt As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing _
            ) As DataTable

        Dim dt As DataTable

        ' As in GetTrl01DT, the visa stage is fixed to "2" and the built text is run directly.
        dt = ToolsFun.MsDbFun.GetDbTable(GetTrl02Sql(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, _
                parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, parOrderTxt, "2"))

        Return dt
    End Function

#End Region
End Class
