' Builds the SELECT column list for a payment detail query as a T-SQL text fragment. A single
' shared function does this by concatenating CASE expressions. Detail columns come from the first
' present row among the table aliases PV1, PV, V2, V1 and V, in that order. Header columns come
' from the aliases P1, P, M2, M1 and M. Two integers shape the output: OtherFieldKind adds nested
' groups of extra columns, and SumResFlag, split with Mod 3 and \ 3, switches the money columns
' between raw, pass and remaining amounts. The caller puts the result after SELECT and must supply
' a FROM clause that defines every alias and derived column the chosen options reference; no state
' is kept between calls.
Partial Public Class ReportFun

    ''' <summary>
    ''' The result has no SELECT keyword and no leading comma, because the first column is added
    ''' bare and every later piece starts with its own comma; any new piece must keep that pattern.
    ''' The defaults (OtherFieldKind 0, SumResFlag 5) give only the base columns, and since 5 Mod 3
    ''' = 2 and 5 \ 3 = 1, acvMoney takes its pass or remaining form and acvMoney_ResFlag is
    ''' computed. An OtherFieldKind below 1 adds no groups, and a negative SumResFlag fails every
    ''' Mod and \ test, so the plain forms are used.
    ''' </summary>
    Public Shared Function GetPayDtlSeleFieldSQL(Optional OtherFieldKind As Integer = 0, Optional SumResFlag As Integer = 5) As String
        Dim SeleFieldSQL As String

        ' Each descriptive column takes the first non-null value in the order PV1, PV, V2, V1, V,
        ' tested per column and not by row presence. One output row can therefore mix values from
        ' different aliases. For example, PV1.acvPlanCode NULL with PV.acvPlanCode 'B' gives 'B'
        ' even when V holds 'A'. acvOutlayYear falls back last to V.acmYear when V.acvOutlayYear
        ' is NULL.
        SeleFieldSQL = " (CASE WHEN PV1.acvPlanCode IS NOT NULL THEN PV1.acvPlanCode WHEN PV.acvPlanCode IS NOT NULL THEN PV.acvPlanCode" & vbCrLf &
            "WHEN V2.acvPlanCode IS NOT NULL THEN V2.acvPlanCode WHEN V1.acvPlanCode IS NOT NULL THEN V1.acvPlanCode ELSE V.acvPlanCode END) as acvPlanCode" & vbCrLf &
            ",(CASE WHEN PV1.acvOutlayYear IS NOT NULL THEN PV1.acvOutlayYear WHEN PV.acvOutlayYear IS NOT NULL THEN PV.acvOutlayYear" & vbCrLf &
            "WHEN V2.acvOutlayYear IS NOT NULL THEN V2.acvOutlayYear WHEN V1.acvOutlayYear IS NOT NULL THEN V1.acvOutlayYear ELSE ISNULL(V.acvOutlayYear,V.acmYear) END) as acvOutlayYear" & vbCrLf &
            ",(CASE WHEN PV1.acvOutlayCode IS NOT NULL THEN PV1.acvOutlayCode WHEN PV.acvOutlayCode IS NOT NULL THEN PV.acvOutlayCode" & vbCrLf &
            "WHEN V2.acvOutlayCode IS NOT NULL THEN V2.acvOutlayCode WHEN V1.acvOutlayCode IS NOT NULL THEN V1.acvOutlayCode ELSE V.acvOutlayCode END) as acvOutlayCode" & vbCrLf &
            ",(CASE WHEN PV1.acvBgtSourceCode IS NOT NULL THEN PV1.acvBgtSourceCode WHEN PV.acvBgtSourceCode IS NOT NULL THEN PV.acvBgtSourceCode" & vbCrLf &
            "WHEN V2.acvBgtSourceCode IS NOT NULL THEN V2.acvBgtSourceCode WHEN V1.acvBgtSourceCode IS NOT NULL THEN V1.acvBgtSourceCode ELSE V.acvBgtSourceCode END) as acvBgtSourceCode" & vbCrLf &
            ",(CASE WHEN PV1.acvAccKind IS NOT NULL THEN PV1.acvAccKind WHEN PV.acvAccKind IS NOT NULL THEN PV.acvAccKind" & vbCrLf &
            "WHEN V2.acvAccKind IS NOT NULL THEN V2.acvAccKind WHEN V1.acvAccKind IS NOT NULL THEN V1.acvAccKind ELSE V.acvAccKind END) as acvAccKind" & vbCrLf &
            ",(CASE WHEN PV1.acvBizCode IS NOT NULL THEN PV1.acvBizCode WHEN PV.acvBizCode IS NOT NULL THEN PV.acvBizCode" & vbCrLf &
            "WHEN V2.acvBizCode IS NOT NULL THEN V2.acvBizCode WHEN V1.acvBizCode IS NOT NULL THEN V1.acvBizCode ELSE V.acvBizCode END) as acvBizCode" & vbCrLf &
            ",(CASE WHEN PV1.acvPrePayFlag  IS NOT NULL THEN PV1.acvPrePayFlag  WHEN PV.acvPrePayFlag  IS NOT NULL THEN PV.acvPrePayFlag" & vbCrLf &
            "WHEN V2.acvPrePayFlag  IS NOT NULL THEN V2.acvPrePayFlag  WHEN V1.acvPrePayFlag  IS NOT NULL THEN V1.acvPrePayFlag  ELSE V.acvPrePayFlag END) as acvPrePayFlag" & vbCrLf

        ' The remainder of SumResFlag Mod 3 picks the acvMoney form: a remainder of 2 (for example
        ' 2, 5 or 8) takes this branch, and 0 or 1 take the plain copy below. This branch reads
        ' RPV, RV2, RV1, RV and the acvMoney_Out_* columns, so the caller's FROM must provide them
        ' whenever it is chosen.
        If (SumResFlag Mod 3) >= 2 Then
            ' When RPV, RV2, RV1 and RV all give NULL or '' for ResKind, the highest-priority
            ' alias with an acmNo supplies its money, swapped for its pass money when its header's
            ' pass flag is anything but '0'; a NULL pass money falls back to acvMoney. Otherwise
            ' the remaining amount is used: a V row with acvMoney 100, Out_PV 30, Out_V2 NULL and
            ' Out_V1 20 gives 100 - 50 = 50. All three Out columns NULL gives NULL, and a PV1 row
            ' always gives NULL. This piece ends without vbCrLf, and the next piece opens with its
            ' own comma.
            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,''))))='' THEN" & vbCrLf &
                "(CASE WHEN PV1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P1.acpPassFlag,'0')<>'0' THEN ISNULL(PV1.acvPassMoney,PV1.acvMoney) ELSE PV1.acvMoney END)" & vbCrLf &
                "WHEN PV.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P.acpPassFlag,'0')<>'0' THEN ISNULL(PV.acvPassMoney,PV.acvMoney) ELSE PV.acvMoney END)" & vbCrLf &
                "WHEN V2.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(M2.acmPassFlag,'0')<>'0' THEN ISNULL(V2.acvPassMoney,V2.acvMoney) ELSE V2.acvMoney END)" & vbCrLf &
                "WHEN V1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(M1.acmPassFlag,'0')<>'0' THEN ISNULL(V1.acvPassMoney,V1.acvMoney) ELSE V1.acvMoney END)" & vbCrLf &
                "ELSE (CASE WHEN ISNULL(M.acmPassFlag,'0')<>'0' THEN ISNULL(V.acvPassMoney,V.acvMoney) ELSE V.acvMoney END) END)" & vbCrLf &
                "ELSE" & vbCrLf &
                "(CASE WHEN PV1.acmNo IS NOT NULL THEN NULL WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney - PV.acvMoney_Out_PV1" & vbCrLf &
                "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney - V2.acvMoney_Out_PV" & vbCrLf &
                "WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney - (CASE WHEN V1.acvMoney_Out_PV IS NOT NULL OR V1.acvMoney_Out_V2 IS NOT NULL THEN ISNULL(V1.acvMoney_Out_PV,0)+ISNULL(V1.acvMoney_Out_V2,0) END)" & vbCrLf &
                "ELSE V.acvMoney - (CASE WHEN V.acvMoney_Out_PV IS NOT NULL OR V.acvMoney_Out_V2 IS NOT NULL OR V.acvMoney_Out_V1 IS NOT NULL THEN ISNULL(V.acvMoney_Out_PV,0)+ISNULL(V.acvMoney_Out_V2,0)+ISNULL(V.acvMoney_Out_V1,0) END)" & vbCrLf &
                "END)" & vbCrLf &
                "END) as acvMoney"
        Else
            ' Here acvMoney is the raw amount of the highest-priority alias whose acmNo is
            ' present. Selection is by row presence, unlike the descriptive columns, so a NULL
            ' acvMoney on that alias stays NULL instead of falling through to a lower alias.
            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney" & vbCrLf &
                "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END) as acvMoney" & vbCrLf
        End If
        ' acvAdjustMoney uses the same acmNo presence test as acvMoney. acvMoney_Kind reports
        ' which alias was chosen, using the same test order: PV1 gives 12, PV 11, V2 3, V1 2, and
        ' anything else 1. acvMoney_ResFlag below reuses these codes, so the two columns can be
        ' compared directly.
        SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf &
            "WHEN V2.acmNo IS NOT NULL THEN V2.acvAdjustMoney ELSE V1.acvAdjustMoney END) as acvAdjustMoney" & vbCrLf &
            ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 12 WHEN PV.acmNo IS NOT NULL THEN 11" & vbCrLf &
            "WHEN  V2.acmNo IS NOT NULL THEN 3 WHEN V1.acmNo IS NOT NULL THEN 2 ELSE 1 END) as acvMoney_Kind" & vbCrLf
        ' acvMoney_ResFlag is computed when SumResFlag \ 3 is at least 1 or Mod 3 is 2. For
        ' example, 3 gives (1, 0) and 2 gives (0, 2); among non-negative values only 0 and 1 get
        ' the constant. Both branches emit the same column name, so the result shape does not
        ' depend on the flag.
        If SumResFlag \ 3 > 0 OrElse SumResFlag Mod 3 >= 2 Then
            ' For the chosen alias, the flag is the Kind code of the first non-null acvMoney_Out_*
            ' column in the order tested. A V row with both Out_PV and Out_V1 set reports 11,
            ' because Out_PV is checked first. A row with no Out values reports 1, and so does any
            ' PV1 row.
            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 1" & vbCrLf &
                "WHEN PV.acmNo IS NOT NULL THEN (CASE WHEN PV.acvMoney_Out_PV1 IS NOT NULL THEN 12 ELSE 1 END)" & vbCrLf &
                "WHEN V2.acmNo IS NOT NULL THEN (CASE WHEN V2.acvMoney_Out_PV IS NOT NULL THEN 11 ELSE 1 END)" & vbCrLf &
                "WHEN V1.acmNo IS NOT NULL THEN (CASE WHEN V1.acvMoney_Out_PV IS NOT NULL THEN 11 WHEN V1.acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 1 END)" & vbCrLf &
                "ELSE (CASE WHEN V.acvMoney_Out_PV IS NOT NULL THEN 11 WHEN V.acvMoney_Out_V2 IS NOT NULL THEN 3 WHEN V.acvMoney_Out_V1 IS NOT NULL THEN 2 ELSE 1 END)" & vbCrLf &
                "END) as acvMoney_ResFlag" & vbCrLf
        Else
            ' The constant form reads no acvMoney_Out_* column, so the caller's FROM need not
            ' provide those columns in this case.
            SeleFieldSQL = SeleFieldSQL & ",1 as acvMoney_ResFlag" & vbCrLf
        End If
        ' acmYear and acmNo take V first and fall back to PV, which skips the PV1-first order used
        ' elsewhere. acmNoPrv takes the first non-null acmNoPrv from PV1 down to V1, then V.acmNo
        ' itself. acvMemo falls back last to M.acmMemo. acpPayYear1 prefers P1.acpPayYear1 over
        ' P1.acpPayYear.
        SeleFieldSQL = SeleFieldSQL & ",ISNULL(V.acmYear,PV.acmYear) AS acmYear" & vbCrLf &
            ",ISNULL(V.acmNo,PV.acmNo) as acmNo" & vbCrLf &
            ",(CASE WHEN PV1.acvMemo  IS NOT NULL THEN PV1.acvMemo WHEN PV.acvMemo IS NOT NULL THEN PV.acvMemo" & vbCrLf &
            "WHEN V2.acvMemo IS NOT NULL THEN V2.acvMemo WHEN V1.acvMemo IS NOT NULL THEN V1.acvMemo  ELSE ISNULL(V.acvMemo,M.acmMemo) END) as acvMemo" & vbCrLf &
            ",ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf &
            ",ISNULL(V2.acvNo2,PV.acvNo2) AS acvNo2" & vbCrLf &
            ",PV.acpPayYear" & vbCrLf &
            ",ISNULL(P1.acpPayYear1,P1.acpPayYear) as acpPayYear1" & vbCrLf
        ' The OtherFieldKind levels are nested, so each level adds its own group on top of all
        ' lower groups. A value of 3 yields groups 1 to 3, and 7 or more yields all seven.
        If OtherFieldKind >= 1 Then
            ' acmPayName prefers P over the M2, M1 and M headers, while acmSubsidyCode skips P
            ' entirely. VMoney through PV1Money expose each alias's raw amount next to the chosen
            ' acvMoney. acvBgtYear falls back to V.acmYear. acvBgtMonth checks M1.acmMonth before
            ' V.acvBgtMonth, so a month on M1 wins over V's budget month.
            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN P.acpPayName  IS NOT NULL THEN P.acpPayName" & vbCrLf &
                "WHEN M2.acmPayName IS NOT NULL THEN M2.acmPayName WHEN M1.acmPayName IS NOT NULL THEN M1.acmPayName ELSE M.acmPayName END) as acmPayName" & vbCrLf &
                ",(CASE WHEN M2.acmSubsidyCode IS NOT NULL THEN M2.acmSubsidyCode WHEN M1.acmSubsidyCode IS NOT NULL THEN M1.acmSubsidyCode ELSE M.acmSubsidyCode END) as acmSubsidyCode" & vbCrLf &
                ",ISNULL(V.acvNo,PV.acvNo) AS acvNo" & vbCrLf &
                ",PV.acvSubNo" & vbCrLf &
                ",M1.acmMarkDate As acmMarkDateM1,M2.acmMarkDate AS acmMarkDateM2,P.acpMarkDate AS acpMarkDateP,P1.acpMarkDate AS acpMarkDateP1" & vbCrLf &
                ",V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money,PV.acvMoney as PVMoney,PV1.acvMoney as PV1Money" & vbCrLf &
                ",(CASE WHEN V2.acvBgtYear IS NOT NULL THEN V2.acvBgtYear WHEN V1.acvBgtYear IS NOT NULL THEN V1.acvBgtYear WHEN V.acvBgtYear IS NOT NULL THEN V.acvBgtYear ELSE V.acmYear END) as acvBgtYear" & vbCrLf &
                ",(CASE WHEN V2.acvBgtMonth IS NOT NULL THEN V2.acvBgtMonth WHEN V1.acvBgtMonth IS NOT NULL THEN V1.acvBgtMonth WHEN M1.acmMonth IS NOT NULL THEN M1.acmMonth WHEN V.acvBgtMonth IS NOT NULL THEN V.acvBgtMonth ELSE M.acmMonth END) as acvBgtMonth" & vbCrLf
            If OtherFieldKind >= 2 Then
                ' Each ISNULL pair here prefers the V-side alias over PV. The exchange numbers get
                ' source-specific names (acvExchNoPV, acvExchNoPV1, acvExchNo1PV1), so they do not
                ' clash with the acvExchNo and acvExchNo1 columns added at level 5.
                SeleFieldSQL = SeleFieldSQL & ",ISNULL(V1.acmNo1,PV.acmNo1) AS acmNo1,ISNULL(V1.acvNo1,PV.acvNo1) AS acvNo1" & vbCrLf &
                    ",ISNULL(V2.acmNo2,PV.acmNo2) AS acmNo2" & vbCrLf &
                    ",PV.acpPayNo,PV1.acpPayNo1,PV1.acvSubNo1" & vbCrLf &
                    ",M2.acmProdCaseNum, M2.acmProdCaseName, M2.acmProdCaseDate, M2.acmProdCaseVDate, M2.acmProdCaseSDate, M2.acmProdCaseEDate, M2.acmProdCaseKind" & vbCrLf &
                    ",PV1.acvRePayNo" & vbCrLf &
                    ",PV.acvExchNo As acvExchNoPV , PV1.acvExchNo As acvExchNoPV1 , PV1.acvExchNo1 As acvExchNo1PV1" & vbCrLf

                If OtherFieldKind >= 3 Then
                    ' acvMoney_Prv is chosen by which sub-number is set. PV1.acvSubNo1 set gives
                    ' PV.acvMoney. Otherwise PV.acvSubNo set gives the first non-null of V2, V1,
                    ' V, PV. Otherwise V2.acvNo2 set gives V1 or V, and any remaining case gives
                    ' V. acvMoney_Kind_Prv follows the same tests on the acvNo columns; for
                    ' example, PV.acvSubNo set, V2.acvNo2 NULL and V1.acvNo1 present gives 2. Both
                    ' columns are wrapped in ISNULL(...,0), so missing data gives 0, not NULL.
                    SeleFieldSQL = SeleFieldSQL & ",ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN ISNULL(ISNULL(ISNULL(V2.acvMoney,V1.acvMoney),V.acvMoney),PV.acvMoney)" & vbCrLf &
                        "WHEN V2.acvNo2 IS NOT NULL THEN ISNULL(V1.acvMoney,V.acvMoney) ELSE V.acvMoney END),0) AS acvMoney_Prv" & vbCrLf &
                        ",ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 11 WHEN PV.acvSubNo IS NOT NULL THEN (CASE WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 WHEN V.acvNo IS NOT NULL THEN 1 ELSE 11 END)" & vbCrLf &
                        "WHEN V2.acvNo2 IS NOT NULL THEN (CASE WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) ELSE 1 END),0) AS acvMoney_Kind_Prv" & vbCrLf

                    If OtherFieldKind >= 4 Then
                        If SumResFlag \ 3 > 0 OrElse SumResFlag Mod 3 >= 2 Then
                            ' actMoney_V2Res uses the same condition as acvMoney_ResFlag. It is
                            ' V2's acvMoney minus V2.acvMoney_Out_PV, and it is NULL both when no
                            ' V2 row is present and when Out_PV is NULL.
                            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney - V2.acvMoney_Out_PV END) as actMoney_V2Res" & vbCrLf
                        Else
                            SeleFieldSQL = SeleFieldSQL & ",NULL as actMoney_V2Res" & vbCrLf
                        End If
                        ' NULLIF makes empty strings count as missing, so acmMemo checks P1, P, M2
                        ' and M1 for a non-empty value. M.acmMemo is returned unchanged, so '' can
                        ' still come out when every earlier memo is empty or NULL.
                        SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN NULLIF(P1.acpMemo,'') IS NOT NULL THEN P1.acpMemo WHEN NULLIF(P.acpMemo,'')  IS NOT NULL THEN P.acpMemo" & vbCrLf &
                            "WHEN NULLIF(M2.acmMemo,'') IS NOT NULL THEN M2.acmMemo WHEN NULLIF(M1.acmMemo,'') IS NOT NULL THEN NULLIF(M1.acmMemo,'') ELSE M.acmMemo END) as acmMemo" & vbCrLf
                        ' OffSetFlag is 1 only when PV1's plan code is present and differs from
                        ' PV's, with a NULL on PV treated as ''. PV1 NULL gives 0 whatever PV
                        ' holds. PV1 'A' with PV 'B' gives 1, PV1 'A' with PV NULL gives 1, and
                        ' both 'A' gives 0.
                        SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN ISNULL(PV1.acvPlanCode, ISNULL(PV.acvPlanCode,'')) <> ISNULL(PV.acvPlanCode, '') THEN 1 ELSE 0 END) as OffSetFlag" & vbCrLf
                        ' SumAdjustMoney needs SumResFlag \ 3 of 2 or more (for example 6, 7 or
                        ' 8), so the default 5 gives NULL. It adds the acvMoney_Adj_* columns
                        ' carried by the chosen alias, with NULL counting as 0. A V row with
                        ' Adj_V1 10, Adj_PV 5 and the rest NULL gives 15. A PV1 row gives 0, and a
                        ' row with no acmNo on any alias gives NULL because the CASE has no ELSE.
                        If SumResFlag \ 3 >= 2 Then
                            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 0" & vbCrLf &
                                " WHEN PV.acmNo IS NOT NULL THEN ISNULL(PV.acvMoney_Adj_PV1,0) " & vbCrLf &
                                " WHEN V2.acmNo IS NOT NULL THEN ISNULL(V2.acvMoney_Adj_PV,0)+ISNULL(V2.acvMoney_Adj_PV1,0)" & vbCrLf &
                                " WHEN V1.acmNo IS NOT NULL THEN ISNULL(V1.acvMoney_Adj_V2,0)+ISNULL(V1.acvMoney_Adj_PV,0)+ISNULL(V1.acvMoney_Adj_PV1,0)" & vbCrLf &
                                " WHEN  V.acmNo IS NOT NULL THEN ISNULL(V.acvMoney_Adj_V1,0)+ISNULL(V.acvMoney_Adj_V2,0)+ISNULL(V.acvMoney_Adj_PV,0)+ISNULL(V.acvMoney_Adj_PV1,0)" & vbCrLf &
                                " END) as SumAdjustMoney" & vbCrLf
                        Else
                            SeleFieldSQL = SeleFieldSQL & ",NULL as SumAdjustMoney" & vbCrLf
                        End If
                        ' The transfer columns, acvTranID through acvExchNo, take PV1 when its
                        ' acmNo is present and otherwise PV, with no further fallback. inspect
                        ' uses the per-column first-non-null order from PV1 down to V.
                        If OtherFieldKind >= 5 Then
                            ' The "--n--" pieces are SQL line comments inside the string. Each one
                            ' is closed only by its trailing vbCrLf, so dropping or moving that
                            ' vbCrLf would comment out the columns that follow. Unlike acvMoney,
                            ' acvPassMoney and acvPassAdjustMoney are NULL when the
                            ' pass flag is '0' or NULL, because these CASEs have no ELSE.
                            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P1.acpPassFlag,'0')<>'0' THEN ISNULL(PV1.acvPassMoney,PV1.acvMoney) END)" & vbCrLf &
                                "WHEN PV.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P.acpPassFlag,'0')<>'0' THEN ISNULL(PV.acvPassMoney,PV.acvMoney) END)" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(M2.acmPassFlag,'0')<>'0' THEN ISNULL(V2.acvPassMoney,V2.acvMoney) END)" & vbCrLf &
                                "WHEN V1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(M1.acmPassFlag,'0')<>'0' THEN ISNULL(V1.acvPassMoney,V1.acvMoney) END)" & vbCrLf &
                                "ELSE (CASE WHEN ISNULL(M.acmPassFlag,'0')<>'0' THEN ISNULL(V.acvPassMoney,V.acvMoney) END) END) as acvPassMoney" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvVisaMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvVisaMoney" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN V2.acvVisaMoney ELSE V1.acvVisaMoney END) as acvVisaMoney" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvFinalKind WHEN PV.acmNo IS NOT NULL THEN PV.acvFinalKind" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN V2.acvFinalKind ELSE V1.acvFinalKind END) as acvFinalKind" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvFinalDate WHEN PV.acmNo IS NOT NULL THEN PV.acvFinalDate" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN V2.acvFinalDate ELSE V1.acvFinalDate END) as acvFinalDate" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P1.acpPassFlag,'0')<>'0' THEN ISNULL(PV1.acvPassAdjustMoney,PV1.acvAdjustMoney) END)" & vbCrLf &
                                "WHEN PV.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P.acpPassFlag,'0')<>'0' THEN ISNULL(PV.acvPassAdjustMoney,PV.acvAdjustMoney) END)" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(M2.acmPassFlag,'0')<>'0' THEN ISNULL(V2.acvPassAdjustMoney,V2.acvAdjustMoney) END)" & vbCrLf &
                                "ELSE (CASE WHEN ISNULL(M1.acmPassFlag,'0')<>'0' THEN ISNULL(V1.acvPassAdjustMoney,V1.acvAdjustMoney) END) END) as acvPassAdjustMoney" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvTranID ELSE PV.acvTranID END) as acvTranID" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvTranBNo ELSE PV.acvTranBNo END) as acvTranBNo" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvTranDTime ELSE PV.acvTranDTime END) as acvTranDTime" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvTranUser ELSE PV.acvTranUser END) as acvTranUser" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvExchNo ELSE PV.acvExchNo END) as acvExchNo" & vbCrLf &
                                "--7--,(CASE WHEN PV.acmNo IS NULL THEN PV.FK_DetailNo END) as FK_DetailNo" & vbCrLf &
                                ",PV1.acvTranID1" & vbCrLf &
                                ",PV1.acvExchNo1" & vbCrLf &
                                "--8--,PV1.acpPayNoPrv,PV1.acvMemo1" & vbCrLf &
                                ",(CASE WHEN PV1.inspect  IS NOT NULL THEN PV1.inspect WHEN PV.inspect IS NOT NULL THEN PV.inspect" & vbCrLf &
                                "WHEN V2.inspect IS NOT NULL THEN V2.inspect WHEN V1.inspect IS NOT NULL THEN V1.inspect ELSE V.inspect END) as inspect" & vbCrLf &
                                ",V.acvNextYearFlag" & vbCrLf &
                                "--9--,V.acvBgtKindSet" & vbCrLf &
                                "--10--,V.acvBgtKind" & vbCrLf &
                                ",PV.acvDateMemo" & vbCrLf
                        End If
                        If OtherFieldKind >= 6 Then
                            ' Each column from acmMonth through acmPassMemo comes from the header
                            ' paired with the chosen alias by acmNo presence: P1 for PV1, P for
                            ' PV, M2 for V2, M1 for V1, and M otherwise. Month and day are read
                            ' from acpPayMonth and acpPayDay on the P side and from acmMonth and
                            ' acmDay on the M side. The closing acmDate lines are SQL comments and
                            ' add no column.
                            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPayMonth WHEN PV.acmNo IS NOT NULL THEN P.acpPayMonth" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmMonth WHEN V1.acmNo IS NOT NULL THEN M1.acmMonth ELSE M.acmMonth END) as acmMonth" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPayDay WHEN PV.acmNo IS NOT NULL THEN P.acpPayDay" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmDay WHEN V1.acmNo  IS NOT NULL THEN M1.acmDay ELSE M.acmDay END) as acmDay" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpMarkDate WHEN PV.acmNo IS NOT NULL THEN P.acpMarkDate" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmMarkDate WHEN V1.acmNo IS NOT NULL THEN M1.acmMarkDate ELSE M.acmMarkDate END) as acmMarkDate" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpMoney WHEN PV.acmNo IS NOT NULL THEN P.acpMoney" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmMoney WHEN V1.acmNo IS NOT NULL THEN M1.acmMoney ELSE M.acmMoney END) as acmMoney" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpCreateDTime WHEN PV.acmNo IS NOT NULL THEN P.acpCreateDTime" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmCreateDTime WHEN V1.acmNo IS NOT NULL THEN M1.acmCreateDTime ELSE M.acmCreateDTime END) as acmCreateDTime" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpCreateUser WHEN PV.acmNo IS NOT NULL THEN P.acpCreateUser" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmCreateUser WHEN V1.acmNo IS NOT NULL THEN M1.acmCreateUser ELSE M.acmCreateUser END) as acmCreateUser" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpModifyDTime WHEN PV.acmNo IS NOT NULL THEN P.acpModifyDTime" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmModifyDTime WHEN V1.acmNo IS NOT NULL THEN M1.acmModifyDTime ELSE M.acmModifyDTime END) as acmModifyDTime" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpModifyUser WHEN PV.acmNo IS NOT NULL THEN P.acpModifyUser" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmModifyUser WHEN V1.acmNo IS NOT NULL THEN M1.acmModifyUser ELSE M.acmModifyUser END) as acmModifyUser" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassFlag WHEN PV.acmNo IS NOT NULL THEN P.acpPassFlag" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassFlag WHEN V1.acmNo IS NOT NULL THEN M1.acmPassFlag ELSE M.acmPassFlag END) as acmPassFlag" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassDate WHEN PV.acmNo IS NOT NULL THEN P.acpPassDate" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassDate WHEN V1.acmNo IS NOT NULL THEN M1.acmPassDate ELSE M.acmPassDate END) as acmPassDate" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassDTime WHEN PV.acmNo IS NOT NULL THEN P.acpPassDTime" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassDTime WHEN V1.acmNo IS NOT NULL THEN M1.acmPassDTime ELSE M.acmPassDTime END) as acmPassDTime" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassUser WHEN PV.acmNo IS NOT NULL THEN P.acpPassUser" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassUser WHEN V1.acmNo IS NOT NULL THEN M1.acmPassUser ELSE M.acmPassUser END) as acmPassUser" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassMoney WHEN PV.acmNo IS NOT NULL THEN P.acpPassMoney" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassMoney WHEN V1.acmNo IS NOT NULL THEN M1.acmPassMoney ELSE M.acmPassMoney END) as acmPassMoney" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassMemo WHEN PV.acmNo IS NOT NULL THEN P.acpPassMemo" & vbCrLf &
                                "WHEN V2.acmNo IS NOT NULL THEN M2.acmPassMemo WHEN V1.acmNo IS NOT NULL THEN M1.acmPassMemo ELSE M.acmPassMemo END) as acmPassMemo" & vbCrLf &
                                "--1--,(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acmDate WHEN PV.acmNo IS NOT NULL THEN P.acmDate" & vbCrLf &
                                "--1--       WHEN V2.acmNo IS NOT NULL THEN M2.acmDate WHEN V1.acmNo IS NOT NULL THEN M1.acmDate ELSE M.acmDate END) as acmDate" & vbCrLf
                            ' acmBillCnt tests PV first (giving P.acpPayCnt), then M1 by its own
                            ' acmNo, then gives NULL if PV1 or V2 is present, and otherwise M.
                            ' acmDtlMoney gives NULL if PV1, V2 or V1 is present and PV is not.
                            ' acmTeaCode and the mark columns take the first non-null from P1, P,
                            ' M2, M1, M, while the work and product columns use only M1 then M. On
                            ' M, acmBgtUnitNo and acmWorkUnitNo fall back to each other.
                            ' acmWordNum prefers acmTopWordNum, then acmSourWordNum, then
                            ' acmWordNum, whose raw value stays available as acmWordNum_Sour.
                            SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpPayCnt  WHEN M1.acmNo IS NOT NULL THEN M1.acmBillCnt WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmBillCnt END) as acmBillCnt" & vbCrLf &
                                "--2--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassFlag WHEN M1.acmNo IS NOT NULL THEN M1.acmUnitPassFlag WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassFlag END) as acmUnitPassFlag" & vbCrLf &
                                "--2--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassDate WHEN M1.acmNo IS NOT NULL THEN M1.acmUnitPassDate WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassDate END) as acmUnitPassDate" & vbCrLf &
                                "--2--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassDTime WHEN M1.acmNo IS NOT NULL THEN M1.acmUnitPassDTime WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassDTime END) as acmUnitPassDTime" & vbCrLf &
                                "--2--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassUser WHEN M1.acmNo IS NOT NULL THEN M1.acmUnitPassUser WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassUser END) as acmUnitPassUser" & vbCrLf &
                                ",(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpDtlMoney WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL OR V1.acmNo IS NOT NULL THEN NULL ELSE M.acmDtlMoney END) as acmDtlMoney" & vbCrLf &
                                "--3--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassMoney WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL OR V1.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassMoney END) as acmUnitPassMoney" & vbCrLf &
                                "--3--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpUnitPassMemo WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL OR V1.acmNo IS NOT NULL THEN NULL ELSE M.acmUnitPassMemo END) as acmUnitPassMemo" & vbCrLf &
                                "--4--,(CASE WHEN PV.acmNo IS NOT NULL THEN P.FK_VisaNo WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL OR V1.acmNo IS NOT NULL THEN NULL ELSE M.FK_VisaNo END) as FK_VisaNo" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpGroupNo ELSE P.acpGroupNo END) as acpGroupNo" & vbCrLf &
                                ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPassBat ELSE P.acpPassBat END) as acpPassBat" & vbCrLf &
                                ",(CASE WHEN P1.acpTeaCode IS NOT NULL THEN P1.acpTeaCode WHEN P.acpTeaCode  IS NOT NULL THEN P.acpTeaCode" & vbCrLf &
                                "WHEN M2.acmTeaCode IS NOT NULL THEN M2.acmTeaCode WHEN M1.acmTeaCode IS NOT NULL THEN M1.acmTeaCode ELSE M.acmTeaCode END) as acmTeaCode" & vbCrLf &
                                ",(CASE WHEN P1.acpMarkUnitNo IS NOT NULL THEN P1.acpMarkUnitNo WHEN P.acpMarkUnitNo  IS NOT NULL THEN P.acpMarkUnitNo" & vbCrLf &
                                "WHEN M2.acmMarkUnitNo IS NOT NULL THEN M2.acmMarkUnitNo WHEN M1.acmMarkUnitNo IS NOT NULL THEN M1.acmMarkUnitNo ELSE M.acmMarkUnitNo END) as acmMarkUnitNo" & vbCrLf &
                                ",(CASE WHEN P1.acpMarkUnitSubNo IS NOT NULL THEN P1.acpMarkUnitSubNo WHEN P.acpMarkUnitSubNo  IS NOT NULL THEN P.acpMarkUnitSubNo" & vbCrLf &
                                "WHEN M2.acmMarkUnitSubNo IS NOT NULL THEN M2.acmMarkUnitSubNo WHEN M1.acmMarkUnitSubNo IS NOT NULL THEN M1.acmMarkUnitSubNo ELSE M.acmMarkUnitSubNo END) as acmMarkUnitSubNo" & vbCrLf &
                                ",(CASE WHEN P1.acpMarkUserNo IS NOT NULL THEN P1.acpMarkUserNo WHEN P.acpMarkUserNo  IS NOT NULL THEN P.acpMarkUserNo" & vbCrLf &
                                "WHEN M2.acmMarkUserNo IS NOT NULL THEN M2.acmMarkUserNo WHEN M1.acmMarkUserNo IS NOT NULL THEN M1.acmMarkUserNo ELSE M.acmMarkUserNo END) as acmMarkUserNo" & vbCrLf &
                                ",(CASE WHEN M2.acmAutoBidFlag IS NOT NULL THEN M2.acmAutoBidFlag WHEN M1.acmAutoBidFlag IS NOT NULL THEN M1.acmAutoBidFlag ELSE M.acmAutoBidFlag END) as acmAutoBidFlag" & vbCrLf &
                                ",(CASE WHEN P.acpBgtUnitNo  IS NOT NULL THEN P.acpBgtUnitNo WHEN M1.acmBgtUnitNo IS NOT NULL THEN M1.acmBgtUnitNo ELSE ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo) END) as acmBgtUnitNo" & vbCrLf &
                                ",(CASE WHEN P.acpProdVisaKind IS NOT NULL THEN P.acpProdVisaKind WHEN M1.acmProdVisaKind IS NOT NULL THEN M1.acmProdVisaKind ELSE M.acmProdVisaKind END) as acmProdVisaKind" & vbCrLf &
                                ",ISNULL(M1.acmKidNum,M.acmKidNum) as acmKidNum" & vbCrLf &
                                ",(CASE WHEN M1.acmBgtUnitSubNo IS NOT NULL THEN M1.acmBgtUnitSubNo ELSE M.acmBgtUnitSubNo END) as acmBgtUnitSubNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkUnitNo IS NOT NULL THEN M1.acmWorkUnitNo ELSE ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo) END) as acmWorkUnitNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkUnitSubNo IS NOT NULL THEN M1.acmWorkUnitSubNo ELSE M.acmWorkUnitSubNo END) as acmWorkUnitSubNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkLevelNo IS NOT NULL THEN M1.acmWorkLevelNo ELSE M.acmWorkLevelNo END) as acmWorkLevelNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkLevelName IS NOT NULL THEN M1.acmWorkLevelName ELSE M.acmWorkLevelName END) as acmWorkLevelName" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkRankKind IS NOT NULL THEN M1.acmWorkRankKind ELSE M.acmWorkRankKind END) as acmWorkRankKind" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkMapNo IS NOT NULL THEN M1.acmWorkMapNo ELSE M.acmWorkMapNo END) as acmWorkMapNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkUserNo IS NOT NULL THEN M1.acmWorkUserNo ELSE M.acmWorkUserNo END) as acmWorkUserNo" & vbCrLf &
                                ",(CASE WHEN M1.acmWorkRankNo IS NOT NULL THEN M1.acmWorkRankNo ELSE M.acmWorkRankNo END) as acmWorkRankNo" & vbCrLf &
                                ",(CASE WHEN M1.acmRepayKind IS NOT NULL THEN M1.acmRepayKind ELSE M.acmRepayKind END) as acmRepayKind" & vbCrLf &
                                ",(CASE WHEN M1.acmProdLevelKind IS NOT NULL THEN M1.acmProdLevelKind ELSE M.acmProdLevelKind END) as acmProdLevelKind" & vbCrLf &
                                ",(CASE WHEN M1.acmProdKind IS NOT NULL THEN M1.acmProdKind ELSE M.acmProdKind END) as acmProdKind" & vbCrLf &
                                "--5--,(CASE WHEN M1.inspect IS NOT NULL THEN M1.inspect ELSE M.inspect END) as inspect" & vbCrLf &
                                ",M.acmBgtKind,M.acmBgtYear,M.acmBgtMonth,M.acmBgtAcmNo" & vbCrLf &
                                ",M.acmWord,M.acmWordNum as acmWordNum_Sour,M.acmWordNumSubNo,M.acmSourWordNum,M.acmTopWordNum" & vbCrLf &
                                ",ISNULL(M.acmTopWordNum,ISNULL(M.acmSourWordNum,M.acmWordNum)) as acmWordNum" & vbCrLf &
                                ",M.acmSubMemo" & vbCrLf &
                                ",M.acmPayReMoney,M.acmPayReMemo,M.acmFinalKind,M.acmFinalDate" & vbCrLf &
                                "--6--,M.acmBgtKindSet" & vbCrLf &
                                ",M.acmEmpNo" & vbCrLf &
                                ",P.acpPayKind" & vbCrLf &
                                ",P.acpBasePrice" & vbCrLf

                            If OtherFieldKind >= 7 Then
                                ' The condition matches acvMoney_ResFlag's, so SumResFlag 3 or 4
                                ' also produces these columns. acvMoney_ResMoney is the remaining
                                ' amount from the acvMoney expression above, computed whatever
                                ' ResKind holds, and acvMoney_OutMoney is the amount subtracted.
                                ' With V acvMoney 100, Out_PV 30 and Out_V1 20, they give 50 and
                                ' 50. If all Out columns are NULL both are NULL, and both are NULL
                                ' for a PV1 row.
                                If SumResFlag \ 3 > 0 OrElse SumResFlag Mod 3 >= 2 Then
                                    SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN NULL WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney - PV.acvMoney_Out_PV1" & vbCrLf &
                                        "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney - V2.acvMoney_Out_PV" & vbCrLf &
                                        "WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney - (CASE WHEN V1.acvMoney_Out_PV IS NOT NULL OR V1.acvMoney_Out_V2 IS NOT NULL THEN ISNULL(V1.acvMoney_Out_PV,0)+ISNULL(V1.acvMoney_Out_V2,0) END)" & vbCrLf &
                                        "ELSE V.acvMoney - (CASE WHEN V.acvMoney_Out_PV IS NOT NULL OR V.acvMoney_Out_V2 IS NOT NULL OR V.acvMoney_Out_V1 IS NOT NULL THEN ISNULL(V.acvMoney_Out_PV,0)+ISNULL(V.acvMoney_Out_V2,0)+ISNULL(V.acvMoney_Out_V1,0) END)" & vbCrLf &
                                        "END) as acvMoney_ResMoney" & vbCrLf &
                                        ",(CASE WHEN PV1.acmNo IS NOT NULL THEN NULL WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney_Out_PV1" & vbCrLf &
                                        "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney_Out_PV" & vbCrLf &
                                        "WHEN V1.acmNo IS NOT NULL THEN (CASE WHEN V1.acvMoney_Out_PV IS NOT NULL OR V1.acvMoney_Out_V2 IS NOT NULL THEN ISNULL(V1.acvMoney_Out_PV,0)+ISNULL(V1.acvMoney_Out_V2,0) END)" & vbCrLf &
                                        "ELSE (CASE WHEN V.acvMoney_Out_PV IS NOT NULL OR V.acvMoney_Out_V2 IS NOT NULL OR V.acvMoney_Out_V1 IS NOT NULL THEN ISNULL(V.acvMoney_Out_PV,0)+ISNULL(V.acvMoney_Out_V2,0)+ISNULL(V.acvMoney_Out_V1,0) END)" & vbCrLf &
                                        "END) as acvMoney_OutMoney" & vbCrLf
                                Else
                                    ' Both column names stay in the output without reading any Out
                                    ' column, so callers see the same result shape either way.
                                    SeleFieldSQL = SeleFieldSQL & ",NULL as acvMoney_ResMoney,NULL as acvMoney_OutMoney" & vbCrLf
                                End If
                                ' ResKind is emitted when Mod 3 is 1 or 2, a wider test than the
                                ' one for acvMoney. With SumResFlag 1, 4 or 7, the RPV, RV2, RV1
                                ' and RV aliases are needed here even though acvMoney ignores
                                ' them. When none of them has a value the result is '', not NULL.
                                If (SumResFlag Mod 3) >= 1 Then
                                    SeleFieldSQL = SeleFieldSQL & ",ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,'')))) as ResKind" & vbCrLf
                                Else
                                    SeleFieldSQL = SeleFieldSQL & ",NULL as ResKind" & vbCrLf
                                End If
                                ' acvMoney_Sour always holds the raw money of the chosen alias,
                                ' the same value as the plain acvMoney form. It stays available
                                ' when acvMoney has been replaced by pass or remaining money.
                                SeleFieldSQL = SeleFieldSQL & ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney" & vbCrLf &
                                    "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END) as acvMoney_Sour" & vbCrLf

                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Whatever the options, the returned text ends with vbCrLf, so a caller can append a FROM
        ' clause or a SQL line comment directly without it merging into the last column.
        Return SeleFieldSQL

    End Function

End Class
