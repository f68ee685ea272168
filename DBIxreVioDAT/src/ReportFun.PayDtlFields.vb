' Builds the column list of a SQL Server SELECT that flattens a chain of payment-detail rows into
' one output row. The expressions read five detail aliases, PV1, PV, V2, V1 and V, and their
' header aliases P1, P, M2, M1 and M. Most columns take the value from the deepest level that has
' one, in the order PV1, PV, V2, V1, V. The caller supplies the FROM clause and must join every
' alias that the chosen options refer to. OtherFieldKind adds nested groups of extra columns, and
' SumResFlag turns on the residual, outflow, ResKind and adjustment columns.
Imports System.Data.SqlClient
Imports ToolsFun.ComFun
Imports DB.BasicData.DAT.BasicDataFun
Imports DB.BasicData.DAT
Imports DB.DbSum.DAT

Partial Public Class ReportFun
    ''' <summary>
    ''' Returns SQL text only and touches no database. The two integers choose which fixed fragments
    ''' are appended and are never written into the text. SumResFlag is read as 3*a+b, where a =
    ''' SumResFlag \ 3 and b = SumResFlag Mod 3. b &gt;= 1 adds ResKind, b &gt;= 2 turns acvMoney
    ''' into a residual amount, a &gt;= 1 or b &gt;= 2 fills the residual flag and the residual and
    ''' outflow columns, and a &gt;= 2 fills SumAdjustMoney. The default 5 gives a = 1 and b = 2,
    ''' while 6 gives a = 2 and b = 0. A negative value makes every test false, because VB's \ and
    ''' Mod keep the sign.
    ''' </summary>
    Public Shared Function GetPayDtlSeleFieldSQL(Optional ByVal OtherFieldKind As Integer = 0, Optional ByVal SumResFlag As Integer = 5) As String
        ' Each attribute is its own CASE, so one output row can mix levels. For example, if PV1
        ' and PV have no acvPlanCode but V1 has one, acvPlanCode comes from V1 even when
        ' acvOutlayCode comes from PV. Only acvOutlayYear has an extra fallback: V.acmYear, used
        ' when V's own value is null.
        Dim strSQL As String = " (CASE WHEN PV1.acvPlanCode IS NOT NULL THEN PV1.acvPlanCode WHEN PV.acvPlanCode IS NOT NULL THEN PV.acvPlanCode" & vbCrLf &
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
        ' Runs when b = 2, as with the default 5. The amount then depends on whether any of RPV,
        ' RV2, RV1 or RV carries a non-empty ResKind, so callers passing such flags must join
        ' those aliases.
        If SumResFlag Mod 3 >= 2 Then
            ' With no ResKind, the amount comes from the deepest present level, judged by acmNo.
            ' It is the approved acvPassMoney, falling back to acvMoney, when that level's header
            ' pass flag is not '0'; a null flag counts as '0'. With a ResKind, the amount is what
            ' the level kept after its outflow to deeper levels, and PV1, which has nothing below
            ' it, yields NULL. The outflow sum is NULL when all its parts are null, so the
            ' subtraction gives NULL rather than the full amount. For example, V = 100 with Out_V1
            ' = 30, Out_PV = 20 and Out_V2 null gives 50, but all three null gives NULL.
            strSQL &= ",(CASE WHEN ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,''))))='' THEN" & vbCrLf &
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
            ' Whole amount of the deepest present level, with no pass or residual adjustment.
            ' acvMoney_Sour at the last OtherFieldKind level repeats this expression.
            strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney" & vbCrLf &
                 "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END) as acvMoney" & vbCrLf
        End If
        ' acvAdjustMoney has no V branch, so when only V is present it takes V1's value, which is
        ' then NULL. acvMoney_Kind records which level supplied the row's detail: 12 for PV1, 11
        ' for PV, 3 for V2, 2 for V1 and 1 for V. The same codes appear in acvMoney_ResFlag and
        ' acvMoney_Kind_Prv.
        strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf &
            "WHEN V2.acmNo IS NOT NULL THEN V2.acvAdjustMoney ELSE V1.acvAdjustMoney END) as acvAdjustMoney" & vbCrLf &
            ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 12 WHEN PV.acmNo IS NOT NULL THEN 11" & vbCrLf &
            "WHEN  V2.acmNo IS NOT NULL THEN 3 WHEN V1.acmNo IS NOT NULL THEN 2 ELSE 1 END) as acvMoney_Kind" & vbCrLf

        ' Header budget units are interleaved with the detail codes. P.acpBgtUnitNo is tried right
        ' after PV, and M1.acmBgtUnitNo right after V1. The last fallback runs from
        ' V.acvBgtDepCode to M.acmBgtUnitNo and then M.acmWorkUnitNo.
        strSQL &= ",(CASE WHEN PV1.acvBgtDepCode IS NOT NULL THEN PV1.acvBgtDepCode WHEN PV.acvBgtDepCode IS NOT NULL THEN PV.acvBgtDepCode" & vbCrLf &
            "  WHEN P.acpBgtUnitNo  IS NOT NULL THEN P.acpBgtUnitNo " & vbCrLf &
            "  WHEN V2.acvBgtDepCode IS NOT NULL THEN V2.acvBgtDepCode WHEN V1.acvBgtDepCode IS NOT NULL THEN V1.acvBgtDepCode " & vbCrLf &
            "  WHEN M1.acmBgtUnitNo IS NOT NULL THEN M1.acmBgtUnitNo " & vbCrLf &
            "  ELSE ISNULL(V.acvBgtDepCode,ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)) END) as acvBgtDepCode" & vbCrLf
        ' acvMoney_ResFlag names the deepest level that has drawn from the row's level, using the
        ' acvMoney_Kind codes, or 1 when none has. Outflow columns are checked deepest first: V
        ' with Out_V1 = 30 and Out_PV = 20 gives 11, and V with only Out_V2 set gives 3. PV1 gives
        ' 1. The acvMoney_Out columns are read only under this condition, in the residual branch
        ' above, or in the residual columns further down.
        If SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2 Then
            strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 1" & vbCrLf &
                "WHEN PV.acmNo IS NOT NULL THEN (CASE WHEN PV.acvMoney_Out_PV1 IS NOT NULL THEN 12 ELSE 1 END)" & vbCrLf &
                "WHEN V2.acmNo IS NOT NULL THEN (CASE WHEN V2.acvMoney_Out_PV IS NOT NULL THEN 11 ELSE 1 END)" & vbCrLf &
                "WHEN V1.acmNo IS NOT NULL THEN (CASE WHEN V1.acvMoney_Out_PV IS NOT NULL THEN 11 WHEN V1.acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 1 END)" & vbCrLf &
                "ELSE (CASE WHEN V.acvMoney_Out_PV IS NOT NULL THEN 11 WHEN V.acvMoney_Out_V2 IS NOT NULL THEN 3 WHEN V.acvMoney_Out_V1 IS NOT NULL THEN 2 ELSE 1 END)" & vbCrLf &
                "END) as acvMoney_ResFlag" & vbCrLf
        Else
            ' Emits a constant so the column stays in the result and the column set does not
            ' change with SumResFlag.
            strSQL &= ",1 as acvMoney_ResFlag" & vbCrLf
        End If
        ' acmYear and acmNo come from V, or from PV when the row has no V, so PV-only rows still
        ' carry a key. acmNoPrv walks the same level order and ends at V.acmNo. acpPayYear1
        ' prefers P1's own first-year field over its acpPayYear.
        strSQL &= ",ISNULL(V.acmYear,PV.acmYear) AS acmYear" & vbCrLf &
            ",ISNULL(V.acmNo,PV.acmNo) as acmNo" & vbCrLf &
            ",(CASE WHEN PV1.acvMemo  IS NOT NULL THEN PV1.acvMemo WHEN PV.acvMemo IS NOT NULL THEN PV.acvMemo" & vbCrLf &
             "WHEN V2.acvMemo IS NOT NULL THEN V2.acvMemo WHEN V1.acvMemo IS NOT NULL THEN V1.acvMemo  ELSE ISNULL(V.acvMemo,M.acmMemo) END) as acvMemo" & vbCrLf &
            ",ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf &
            ",ISNULL(V2.acvNo2,PV.acvNo2) AS acvNo2" & vbCrLf &
            ",PV.acpPayYear" & vbCrLf &
            ",ISNULL(P1.acpPayYear1,P1.acpPayYear) as acpPayYear1" & vbCrLf

        ' NULLIF makes an empty memo count as missing, so a blank P1 memo falls through to P, M2
        ' and M1. Only the last fallback, M.acmMemo, is returned even when empty.
        strSQL &= ",(CASE WHEN NULLIF(P1.acpMemo,'') IS NOT NULL THEN P1.acpMemo WHEN NULLIF(P.acpMemo,'')  IS NOT NULL THEN P.acpMemo" & vbCrLf &
                  "WHEN NULLIF(M2.acmMemo,'') IS NOT NULL THEN M2.acmMemo WHEN NULLIF(M1.acmMemo,'') IS NOT NULL THEN NULLIF(M1.acmMemo,'') ELSE M.acmMemo END) as acmMemo" & vbCrLf


        ' Each OtherFieldKind level nests inside the previous one. A value of n adds every group
        ' up to n, any value of 7 or more adds all of them, and 0 or less adds none. This group
        ' keeps per-level values side by side, such as mark dates and each level's raw acvMoney,
        ' instead of choosing one. Its budget year and month cascades skip the PV levels, and
        ' acvBgtMonth tries M1.acmMonth before V's own month.
        If OtherFieldKind >= 1 Then
            strSQL &= ",(CASE WHEN P.acpPayName  IS NOT NULL THEN P.acpPayName" & vbCrLf &
                "WHEN M2.acmPayName IS NOT NULL THEN M2.acmPayName WHEN M1.acmPayName IS NOT NULL THEN M1.acmPayName ELSE M.acmPayName END) as acmPayName" & vbCrLf &
                ",(CASE WHEN M2.acmSubsidyCode IS NOT NULL THEN M2.acmSubsidyCode WHEN M1.acmSubsidyCode IS NOT NULL THEN M1.acmSubsidyCode ELSE M.acmSubsidyCode END) as acmSubsidyCode" & vbCrLf &
                ",ISNULL(V.acvNo,PV.acvNo) AS acvNo" & vbCrLf &
                ",PV.acvSubNo" & vbCrLf &
                ",M1.acmMarkDate As acmMarkDateM1,M2.acmMarkDate AS acmMarkDateM2,P.acpMarkDate AS acpMarkDateP,P1.acpMarkDate AS acpMarkDateP1" & vbCrLf &
                ",V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money,PV.acvMoney as PVMoney,PV1.acvMoney as PV1Money" & vbCrLf &
                ",(CASE WHEN V2.acvBgtYear IS NOT NULL THEN V2.acvBgtYear WHEN V1.acvBgtYear IS NOT NULL THEN V1.acvBgtYear WHEN V.acvBgtYear IS NOT NULL THEN V.acvBgtYear ELSE V.acmYear END) as acvBgtYear" & vbCrLf &
                ",(CASE WHEN V2.acvBgtMonth IS NOT NULL THEN V2.acvBgtMonth WHEN V1.acvBgtMonth IS NOT NULL THEN V1.acvBgtMonth WHEN M1.acmMonth IS NOT NULL THEN M1.acmMonth WHEN V.acvBgtMonth IS NOT NULL THEN V.acvBgtMonth ELSE M.acmMonth END) as acvBgtMonth" & vbCrLf
            ' Approval dates of every header level, each in its own column, mirroring the mark
            ' dates above.
            strSQL &= " , M.acmPassDate As acmPassDateM, M1.acmPassDate As acmPassDateM1, M2.acmPassDate AS acmPassDateM2, P.acpPassDate AS acpPassDateP, P1.acpPassDate AS acpPassDateP1 " & vbCrLf
            If OtherFieldKind >= 2 Then
                ' Level 2 adds the link numbers between levels, taken from V1 or V2 first and
                ' otherwise from PV. It also adds M2's product-case fields, the exchange numbers
                ' of PV and PV1, and an audit flag that prefers P over P1.
                strSQL &= ",ISNULL(V1.acmNo1,PV.acmNo1) AS acmNo1,ISNULL(V1.acvNo1,PV.acvNo1) AS acvNo1" & vbCrLf &
                    ",ISNULL(V2.acmNo2,PV.acmNo2) AS acmNo2" & vbCrLf &
                    ",PV.acpPayNo,PV1.acpPayNo1,PV1.acvSubNo1" & vbCrLf &
                    ",M2.acmProdCaseNum, M2.acmProdCaseName, M2.acmProdCaseDate, M2.acmProdCaseVDate, M2.acmProdCaseSDate, M2.acmProdCaseEDate, M2.acmProdCaseKind" & vbCrLf &
                    ",PV1.acvRePayNo" & vbCrLf &
                    ",PV.acvExchNo As acvExchNoPV , PV1.acvExchNo As acvExchNoPV1 , PV1.acvExchNo1 As acvExchNo1PV1" & vbCrLf &
                    ", ISNULL(P.acpIsAudit, P1.acpIsAudit) AS acpIsAudit" & vbCrLf
                If OtherFieldKind >= 3 Then
                    ' acvMoney_Prv is the amount of the level above the deepest linked one. With
                    ' PV1.acvSubNo1 set it is PV's amount; with PV.acvSubNo set it is the first
                    ' non-null of V2, V1, V and PV; with V2.acvNo2 set it is V1's or else V's;
                    ' otherwise it is V's. A missing amount becomes 0. acvMoney_Kind_Prv gives a
                    ' level code by similar tests on the link numbers: 11 when PV1.acvSubNo1 is
                    ' set, and under PV either 3, 2 or 1, depending on which of V2.acvNo2,
                    ' V1.acvNo1 and V.acvNo is set first.
                    strSQL &= ",ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN ISNULL(ISNULL(ISNULL(V2.acvMoney,V1.acvMoney),V.acvMoney),PV.acvMoney)" & vbCrLf &
                        "WHEN V2.acvNo2 IS NOT NULL THEN ISNULL(V1.acvMoney,V.acvMoney) ELSE V.acvMoney END),0) AS acvMoney_Prv" & vbCrLf &
                        ",ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 11 WHEN PV.acvSubNo IS NOT NULL THEN (CASE WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 WHEN V.acvNo IS NOT NULL THEN 1 ELSE 11 END)" & vbCrLf &
                        "WHEN V2.acvNo2 IS NOT NULL THEN (CASE WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) ELSE 1 END),0) AS acvMoney_Kind_Prv" & vbCrLf
                    ' Level 4 adds columns that also depend on SumResFlag. Each has a NULL
                    ' placeholder so the column exists either way.
                    If OtherFieldKind >= 4 Then
                        If SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2 Then
                            ' What V2 kept after its outflow to PV. It is NULL when the row has no
                            ' V2 or when Out_PV is null.
                            strSQL &= ",(CASE WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney - V2.acvMoney_Out_PV END) as actMoney_V2Res" & vbCrLf
                        Else
                            strSQL &= ",NULL as actMoney_V2Res" & vbCrLf
                        End If
                        ' OffSetFlag is 1 when PV1's plan code differs from PV's, with nulls
                        ' compared as empty strings. PV1 'A' with PV 'B' gives 1, and PV1 'A' with
                        ' PV null also gives 1. A null PV1 code falls back to PV's own code, so it
                        ' gives 0.
                        strSQL &= ",(CASE WHEN ISNULL(PV1.acvPlanCode, ISNULL(PV.acvPlanCode,'')) <> ISNULL(PV.acvPlanCode, '') THEN 1 ELSE 0 END) as OffSetFlag" & vbCrLf
                        ' SumAdjustMoney needs a = SumResFlag \ 3 >= 2, as with 6 or 8, and is the
                        ' only place the acvMoney_Adj columns are read. It adds the adjust amounts
                        ' passed from the row's level to every deeper level, counting nulls as 0:
                        ' V with Adj_V1 = 5 and Adj_PV = 3 gives 8. PV1 gives 0, and a row with no
                        ' level present gives NULL.
                        If SumResFlag \ 3 >= 2 Then
                            strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN 0" & vbCrLf &
                        " WHEN PV.acmNo IS NOT NULL THEN ISNULL(PV.acvMoney_Adj_PV1,0) " & vbCrLf &
                        " WHEN V2.acmNo IS NOT NULL THEN ISNULL(V2.acvMoney_Adj_PV,0)+ISNULL(V2.acvMoney_Adj_PV1,0)" & vbCrLf &
                        " WHEN V1.acmNo IS NOT NULL THEN ISNULL(V1.acvMoney_Adj_V2,0)+ISNULL(V1.acvMoney_Adj_PV,0)+ISNULL(V1.acvMoney_Adj_PV1,0)" & vbCrLf &
                        " WHEN  V.acmNo IS NOT NULL THEN ISNULL(V.acvMoney_Adj_V1,0)+ISNULL(V.acvMoney_Adj_V2,0)+ISNULL(V.acvMoney_Adj_PV,0)+ISNULL(V.acvMoney_Adj_PV1,0)" & vbCrLf &
                        " END) as SumAdjustMoney" & vbCrLf
                        Else
                            ' Placeholder for a < 2, so the column exists either way.
                            strSQL &= ",NULL as SumAdjustMoney" & vbCrLf
                        End If
                        ' Level 5 adds approved amounts, which are NULL when the level's pass flag
                        ' is '0' or null, instead of falling back to the raw amount as acvMoney
                        ' does. Visa money, final kind, final date and pass adjust money have no V
                        ' branch, like acvAdjustMoney. Transfer and exchange fields take PV1 when
                        ' it is present, otherwise PV.
                        If OtherFieldKind >= 5 Then
                            ' Lines starting with -- are SQL line comments inside the string, and
                            ' each ends at the vbCrLf after it. Every fragment must keep that line
                            ' break, or the columns that follow would be commented out too.
                            strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN (CASE WHEN ISNULL(P1.acpPassFlag,'0')<>'0' THEN ISNULL(PV1.acvPassMoney,PV1.acvMoney) END)" & vbCrLf &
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
                            "ELSE (CASE WHEN ISNULL(M1.acmPassFlag,'0')<>'0' THEN ISNULL(V1.acvPassAdjustMoney,V1.acvAdjustMoney) END) END) as acvPassAdjustMoney " & vbCrLf &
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
                            ",(CASE WHEN PV1.acvBgtKindSet  IS NOT NULL THEN PV1.acvBgtKindSet WHEN PV.acvBgtKindSet IS NOT NULL THEN PV.acvBgtKindSet" & vbCrLf &
                            "WHEN V2.acvBgtKindSet IS NOT NULL THEN V2.acvBgtKindSet WHEN V1.acvBgtKindSet IS NOT NULL THEN V1.acvBgtKindSet ELSE V.acvBgtKindSet END) as acvBgtKindSet" & vbCrLf &
                            "--9--,V.acvBgtKindSet" & vbCrLf &
                            "--10--,V.acvBgtKind" & vbCrLf &
                            ",PV.acvDateMemo" & vbCrLf
                        End If
                        ' Level 6 adds header fields from the header of the deepest present detail
                        ' level: P1 for PV1, P for PV, M2 for V2, M1 for V1, and otherwise M. Some
                        ' columns break that pattern. acmBillCnt checks, in order, PV (using P),
                        ' M1, then PV1 or V2 (giving NULL), and otherwise uses M. acmDtlMoney is
                        ' filled only for PV or for a chain with no deeper level. Unit and work
                        ' fields prefer M1 over M. acmWordNum prefers the top word number, then
                        ' the source one, and keeps M's own as acmWordNum_Sour.
                        If OtherFieldKind >= 6 Then
                            strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN P1.acpPayMonth WHEN PV.acmNo IS NOT NULL THEN P.acpPayMonth" & vbCrLf &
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
                             "--1--       WHEN V2.acmNo IS NOT NULL THEN M2.acmDate WHEN V1.acmNo IS NOT NULL THEN M1.acmDate ELSE M.acmDate END) as acmDate" & vbCrLf &
                            ",(CASE WHEN PV.acmNo IS NOT NULL THEN P.acpPayCnt  WHEN M1.acmNo IS NOT NULL THEN M1.acmBillCnt WHEN PV1.acmNo IS NOT NULL OR V2.acmNo IS NOT NULL THEN NULL ELSE M.acmBillCnt END) as acmBillCnt" & vbCrLf &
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
                            ' Level 7 exposes the residual and outflow amounts as their own
                            ' columns. They use the same formulas as the residual branch of
                            ' acvMoney but skip the ResKind test, so they are filled whenever the
                            ' SumResFlag condition holds.
                            If OtherFieldKind >= 7 Then
                                If SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2 Then
                                    ' acvMoney_OutMoney is the outflow that was subtracted. For V
                                    ' with Out_V1 = 30 and Out_PV = 20 it is 50, and
                                    ' acvMoney_ResMoney is acvMoney minus 50. Both are NULL for
                                    ' PV1.
                                    strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN NULL WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney - PV.acvMoney_Out_PV1" & vbCrLf &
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
                                    ' Placeholder pair that keeps both columns when the flag
                                    ' condition fails.
                                    strSQL &= ",NULL as acvMoney_ResMoney,NULL as acvMoney_OutMoney" & vbCrLf
                                End If
                                ' ResKind needs only b >= 1, as with 4 or 7, a lower threshold
                                ' than the residual acvMoney branch. It is the first non-null
                                ' ResKind from RPV, RV2, RV1 or RV, or an empty string when none
                                ' has one.
                                If SumResFlag Mod 3 >= 1 Then
                                    strSQL &= ",ISNULL(RPV.ResKind,ISNULL(RV2.ResKind,ISNULL(RV1.ResKind,ISNULL(RV.ResKind,'')))) as ResKind" & vbCrLf
                                Else
                                    ' Placeholder used when b = 0; in that case the RPV, RV2, RV1
                                    ' and RV aliases are not referenced anywhere.
                                    strSQL &= ",NULL as ResKind" & vbCrLf
                                End If
                                ' acvMoney_Sour is the raw deepest-level amount, so callers whose
                                ' acvMoney is residual or approved can still read the original
                                ' figure.
                                strSQL &= ",(CASE WHEN PV1.acmNo IS NOT NULL THEN PV1.acvMoney WHEN PV.acmNo IS NOT NULL THEN PV.acvMoney" & vbCrLf &
                                    "WHEN V2.acmNo IS NOT NULL THEN V2.acvMoney WHEN V1.acmNo IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END) as acvMoney_Sour" & vbCrLf
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' The fragment starts with a space and has no SELECT keyword, and the last appended piece
        ' always ends in a line break. The caller can therefore place it straight after SELECT and
        ' append a FROM clause that defines the aliases used.
        Return strSQL
    End Function
End Class
